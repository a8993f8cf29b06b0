Imports System
Imports System.Collections
Imports System.IO
Imports System.Resources
Imports System.Windows.Forms

Namespace PCDConnectRessources
''' <summary>
''' Writes the German and English message tables as .resx files next to the executable, then looks
''' up messages by key from those files.
''' </summary>
Public Class StringRes
    Private MakeRESX_de As String
    Private MakeRESX_gb As String
    Private ReadRESX_de As String
    Private ReadRESX_gb As String

    Sub New()

        Try
            'Read strings from resources
            'With RESX files in resource files you have strings stored with key/value pairs
            'Windows culture (International Settings => Format) is used to read the correspondent 
            'RESX file to look for strings in appropriate language

            'RESX and not TXT files are used because contain useful meta data for the comprension, each file contains the code to read or write it
            Dim fi As FileInfo = New FileInfo(System.Windows.Forms.Application.ExecutablePath)
            MakeRESX_de = fi.DirectoryName & "\PCDConnect.de-DE.resx" 'GOOD to have the files in the project directory and in the pc directory
            MakeRESX_gb = fi.DirectoryName & "\PCDConnect.en-GB.resx" 'GOOD to have the files in the project directory and in the pc directory

            ' Save this path when you will use RESX as TXT
            ReadRESX_de = MakeRESX_de 'GOOD
            ReadRESX_gb = MakeRESX_gb 'GOOD

            ' Both files are overwritten each time an instance is created, so edits made to them
            ' on disk are lost. The strings in Make_ResX are what is actually read.
            Make_ResX("de")
            Make_ResX("gb")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "StringRes", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' The language code picks the file: "de" reads German, "gb" and "en" read English, and any
    ''' other code falls back to English. Returns "" when the key is absent. For example, culture
    ''' fr-FR gives "fr", which reads the English file.
    ''' </summary>
    Function Read_ResX(ByVal language As String, ByVal key As String) As String
        Dim Reader As ResXResourceReader = Nothing
        Dim en As IDictionaryEnumerator
        Dim dicEnt As DictionaryEntry
        Dim langToRead As String

        'This is different depending if we work in TXT or in RESX FILES
        'TXT/RESX
        langToRead = language

        If (langToRead = "de") Then
            Reader = New ResXResourceReader(ReadRESX_de)
        ElseIf (langToRead = "gb" OrElse langToRead = "en") Then
            Reader = New ResXResourceReader(ReadRESX_gb)
        Else
            Reader = New ResXResourceReader(ReadRESX_gb)
        End If
        en = Reader.GetEnumerator()
        ' Linear scan over all entries. The first entry whose key matches is returned.
        While (en.MoveNext())
            dicEnt = CType(en.Current, DictionaryEntry)
            If (dicEnt.Key.ToString() = key) Then
                Reader.Close()
                Return dicEnt.Value.ToString() 'return immediatly if you find the key
            End If
        End While
        Reader.Close()

        Return ""
    End Function

    ''' <summary>
    ''' Only "de" and "gb" produce a file, and any other code writes nothing. Each call replaces the
    ''' whole file with the keys below, so both languages must keep the same key set for a message
    ''' to be found in either.
    ''' </summary>
    Sub Make_ResX(ByVal language As String)
        Dim Writer As ResXResourceWriter

        'RESX
        Dim langToMake As String
        langToMake = language
        Select Case langToMake
            Case "de"
                Writer = New ResXResourceWriter(MakeRESX_de) 'create once and update many times, giving also the same read reference for future use
                Writer.AddResource("msgPCDMISCaption", "PCD-Connect: FEHLER")
                Writer.AddResource("msgPCDMISIsNotRunning", "PC-DMIS läuft nicht auf diesem Rechner." & vbCrLf & vbCrLf & "Diese Anwendung benutzt die PC-DMIS Automation" & vbCrLf & "und kann nicht ausgeführt werden ohne das PC-DMIS läuft." & vbCrLf & vbCrLf & "Bitte starten Sie PC-DMIS.")
                Writer.AddResource("msgPCDMISIsRunningButHandleNotAccessible", "PC-DMIS läuft zwar auf diesem Rechner," & vbCrLf & vbCrLf & "aber die Prozess-Handle ist nicht zugänglich." & vbCrLf & "Bitte Starten Sie PC-DMIS und diese Anwendung unter dem gleichen Benutzer.")
                Writer.AddResource("msgPCDMISNoActivePP", "Kein aktives Messprogramm geöffnet." & vbCrLf & vbCrLf & "Diese Anwendung benutzt die PC-DMIS Automation" & vbCrLf & "und setzt voraus, dass ein Messprogramm geöffnet ist in das" & vbCrLf & "geschrieben werden kann" & vbCrLf & vbCrLf & "Öffnen Sie ein Messprogramm.")
                Writer.AddResource("msgOwnerMismatch", "Benutzer sind nicht gleich." & vbCrLf & vbCrLf & "Die Benutzter von PC-DMIS und der Anwendung" & vbCrLf & "die die Automation herstellt sind veschieden." & vbCrLf & vbCrLf & "Bitte starten sie beide Anwendungen vom gleichen Benutzter.")
                Writer.AddResource("msgPCDMISCannotConnect", "Fehler bei Verbinden." & vbCrLf & vbCrLf & "Die Verbindung zu PC-DMIS kann nicht hergestellt werden.")
                ' Close writes the collected resources to the file. Without it nothing reaches the
                ' disk.
                Writer.Close()
            Case "gb"
                Writer = New ResXResourceWriter(MakeRESX_gb) 'create once and update many times, giving also the same read reference for future use
                Writer.AddResource("msgPCDMISCaption", "PCD-Connect: ERROR")
                Writer.AddResource("msgPCDMISIsNotRunning", "PC-DMIS is not running on this machine." & vbCrLf & vbCrLf & "This application is using PC-DMIS automation" & vbCrLf & "and can not execute without having PC-DMIS running." & vbCrLf & vbCrLf & "Start PC-DMIS first and try again.")
                Writer.AddResource("msgPCDMISIsRunningButHandleNotAccessible", "PC-DMIS is running on this machine," & vbCrLf & vbCrLf & "but its process handle is not accessible." & vbCrLf & "Please start PC-DMIS and this application from the same user.")
                Writer.AddResource("msgPCDMISNoActivePP", "No active part program found." & vbCrLf & vbCrLf & "This application is using PC-DMIS automation" & vbCrLf & "and expects that a part program is active to write to." & vbCrLf & vbCrLf & "Open a part program and try again")
                Writer.AddResource("msgOwnerMismatch", "Different users." & vbCrLf & vbCrLf & "The users of PC-DMIS and of the application" & vbCrLf & "that makes the automation are different." & vbCrLf & vbCrLf & "Please start both applications from the same user.")
                Writer.AddResource("msgPCDMISCannotConnect", "Cannot connect." & vbCrLf & vbCrLf & "Cannot get the connection to PC-DMIS.")
                Writer.Close()
        End Select

    End Sub
End Class
End Namespace
