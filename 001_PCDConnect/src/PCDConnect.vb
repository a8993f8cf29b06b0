Imports System.Diagnostics
Imports System.Management
Imports System.Resources
Imports System.Globalization
Imports System.Threading.Thread
Imports System.Windows.Forms

''' <summary>
''' Static helpers that locate the measuring-software process, check that this user can open its
''' handle, and obtain its COM automation object and active part program. Errors are reported by
''' message box, and a default value is returned instead of an exception.
''' </summary>
Public Class PCDConnect

    'Microsoft ref.
    'http://support.microsoft.com/kb/150777/en-us (I and II)
    Const WindowClassName As String = "WilcoxAssociatesIncPC-DMISWndClass"
    ' Use of FindWindow to handle the above.
    Private Declare Auto Function FindWindow Lib "user32" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr

    'Global variables
    Shared IsProcessPresentButHandleNotAccessible As Boolean = False


    ''' <summary>
    ''' Is PC-DMIS process running in the system? It does not consider if the Handle 
    ''' can be accessed from the current Windows user
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsPCDProcessRunning() As Boolean
        Dim tmp As Boolean = False

        Try
            ' Is there any PC-DMIS instance running in the system?
            Dim pcdProcesses() As Process = Process.GetProcessesByName("PCDLRN")
            ' One or more processes count as running here, unlike the automation check, which
            ' needs exactly one.
            If pcdProcesses.Length >= 1 Then
                tmp = True
            End If
        Catch ex As Exception
            ' Catch all exceptions and display error message
            MessageBox.Show(ex.Message, "IsPCDProcessRunning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return tmp
    End Function

    Public Shared Function IsPCDProcessAccessibleFromAutomation() As Boolean
        Dim tmp As Boolean = False
        Try
            ' Reset on each call so the flag describes only this check. GetPCDApplication reads it
            ' right after calling here to choose its message.
            IsProcessPresentButHandleNotAccessible = False

            System.Diagnostics.Trace.WriteLine("------------------------------------IsPCDProcessAccessibleFromAutomation()----------------------------------")
            System.Diagnostics.Trace.Flush()
            Dim pcdProcesses() As Process = Process.GetProcessesByName("PCDLRN")
            ' Exactly one process is required. With none or several, the result is False and the
            ' handle flag stays False.
            If pcdProcesses.Length = 1 Then
                Dim pcdProcess As Process = pcdProcesses(0) 'reference

                System.Diagnostics.Trace.WriteLine("PCDProcess.ID:" & CStr(pcdProcess.Id))
                System.Diagnostics.Trace.Flush()
                Try
                    ' if you get the process handle you can write with automation
                    ' if PC-DMIS is run from a user and this program from another one
                    ' you can not access the handle and so you can not write
                    Dim pHandle As IntPtr = pcdProcess.Handle
                    System.Diagnostics.Trace.WriteLine("PCDProcess.Handle:" & pHandle.ToString)
                    System.Diagnostics.Trace.Flush()
                    pcdProcess.Dispose()

                    tmp = True
                Catch ex As Exception
                    ' Process is present but the handle can not be accessed becouse belong to another user
                    IsProcessPresentButHandleNotAccessible = True
                End Try
            End If

            System.Diagnostics.Trace.WriteLine("IsPCDProcessAccessibleFromAutomation:" & tmp.ToString)
            System.Diagnostics.Trace.WriteLine("IsProcessPresentButHandleNotAccessible:" & IsProcessPresentButHandleNotAccessible.ToString)
            System.Diagnostics.Trace.Flush()

        Catch ex As Exception
            ' Catch all exceptions and display error message
            MessageBox.Show(ex.Message, "IsPCDProcessAccessibleFromAutomation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return tmp
    End Function

    Public Shared Function IsPPProcessAccessibleFromAutomation() As Boolean
        Dim tmp As Boolean = False
        Try

            System.Diagnostics.Trace.WriteLine("------------------------------------IsPPProcessAccessibleFromAutomation()----------------------------------")
            System.Diagnostics.Trace.Flush()

            tmp = False
            If IsPCDProcessAccessibleFromAutomation() Then
                ' ActivePartProgram is Nothing when no part program is open, and so is actPP when
                ' GetPCDApplication cannot connect; both give False.
                Dim actPP As PCDLRN.PartProgram = GetPCDApplication()?.ActivePartProgram
                If actPP IsNot Nothing Then
                    tmp = True
                End If
            End If

            System.Diagnostics.Trace.WriteLine("IsPPProcessAccessibleFromAutomation:" & tmp.ToString)
            System.Diagnostics.Trace.Flush()

        Catch ex As Exception
            ' Catch all exceptions and display error message
            MessageBox.Show(ex.Message, "IsPPProcessAccessibleFromAutomation", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return tmp
    End Function


    ''' <summary>
    ''' Get the Windows login account associated to the PCDLRN.exe process
    ''' The credentials (login account and password) must be provided
    ''' The routine finds out if the current process has the same credentials, so it can write to PC-DMIS application
    ''' This routine is not used. Another routine named GetProcessOwner
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPCDOwner() As String

        Dim tmp As String = Nothing
        Try

            tmp = GetProcessOwner("PCDLRN")

        Catch ex As Exception
            ' Catch all exceptions and display error message
            MessageBox.Show(ex.Message, "GetPCDOwner", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        Return tmp
    End Function


    ''' <summary>
    ''' Get the Windows login account associated to the named process (its name without ".exe")
    ''' The credentials (login account and password) must be provided
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetProcessOwner(ByVal sProcess As String) As String

        Dim tmp As String = Nothing
        Try
            Dim oProcessSearcher As New ManagementObjectSearcher("Select * from Win32_Process")
            Dim oProcesses As ManagementObjectCollection = oProcessSearcher.Get()

            For Each oProcess As ManagementObject In oProcesses
                ' Only the named process counts. WMI's Name is its executable's file name.
                If Not String.Equals(CStr(oProcess("Name")), sProcess & ".exe", StringComparison.OrdinalIgnoreCase) Then Continue For
                ' the process owner is returned as the first & second arguments (User & Domain) of the InvokeMethod()
                Dim ownerInfo(2) As Object
                ' GetOwner writes the user into slot 0 and the domain into slot 1. Processes whose
                ' owner cannot be read leave slot 0 as Nothing and are skipped.
                oProcess.InvokeMethod("GetOwner", ownerInfo)


                If Not (ownerInfo(0) Is Nothing) Then 'exists the user?
                    Dim processUser As String = ownerInfo(0).ToString()
                    If (Not ownerInfo(1) Is Nothing) Then
                        Dim processDomain As String = ownerInfo(1).ToString()
                    End If
                    tmp = processUser
                End If
            Next
        Catch ex As Exception
            ' Catch all exceptions and display error message
            MessageBox.Show(ex.Message, "GetProcessOwner", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        Return tmp
    End Function

    ''' <summary>
    ''' Get the reference to the PC-DMIS Application object
    ''' Take care to open the app if is not opened previously
    ''' </summary>
    ''' <returns>The Application reference to PC-DMIS. Is null in case app is not found in the system</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPCDApplication() As PCDLRN.Application
        Dim tmp As PCDLRN.Application = Nothing
        Try
            ' Get the language from Windows Culture (International Settings => Format menu)
            Dim culture As CultureInfo = CultureInfo.CurrentCulture ' System.Threading.Thread.CurrentThread.CurrentCulture

            ' Get appropriate string resource
            Dim sr As New Global.PCDConnect.PCDConnectRessources.StringRes
            ' The handle check also sets IsProcessPresentButHandleNotAccessible, which picks the
            ' message: process present but handle denied, or no single process found.
            If Not IsPCDProcessAccessibleFromAutomation() Then
                ' Is PC-DMIS process running?
                If IsProcessPresentButHandleNotAccessible Then
                    ' The two-letter code of the current format culture picks the file. For
                    ' example, de-CH gives "de" and German text, while en-US gives "en" and
                    ' English.
                    MessageBox.Show(sr.Read_ResX(culture.TwoLetterISOLanguageName, "msgPCDMISIsRunningButHandleNotAccessible"), "GetPCDApplication", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    MessageBox.Show(sr.Read_ResX(culture.TwoLetterISOLanguageName, "msgPCDMISIsNotRunning"), "GetPCDApplication", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                ' Exit Try skips the connection attempt and returns Nothing.
                Exit Try
            End If

            ' http://support.microsoft.com/kb/150777/en-us (I)
            ' http://support.microsoft.com/kb/150777/en-us (II)
            Try
                ' GetObject with an empty path asks COM for an object of this ProgID. Any failure,
                ' including the cast, shows the connect message and leaves Nothing.
                tmp = CType(GetObject("", "PCDLRN.Application"), PCDLRN.Application)
            Catch ex As Exception
                MessageBox.Show(sr.Read_ResX(culture.TwoLetterISOLanguageName, "msgPCDMISCannotConnect"), "GetPCDApplication", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Try
            End Try

        Catch ex As Exception
            ' Catch all exceptions and display error message
            MessageBox.Show(ex.Message, "GetPCDApplication", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return tmp
    End Function

    ''' <summary>
    ''' Returns the active part program, or Nothing when the application cannot be reached or no
    ''' program is open. In the second case the no-active-program message is shown.
    ''' </summary>
    Public Shared Function GetActivePP() As PCDLRN.PartProgram
        Dim tmp As PCDLRN.PartProgram = Nothing
        Try

            ' Get the language from Windows Culture (International Settings => Format menu)
            Dim culture As CultureInfo = CultureInfo.CurrentCulture ' System.Threading.Thread.CurrentThread.CurrentCulture
            ' Get appropriate string resource
            Dim sr As New Global.PCDConnect.PCDConnectRessources.StringRes
            Dim myApp As PCDLRN.Application = GetPCDApplication()
            If (myApp IsNot Nothing) Then
                tmp = myApp.ActivePartProgram
                If (tmp Is Nothing) Then
                    MessageBox.Show(sr.Read_ResX(culture.TwoLetterISOLanguageName, "msgPCDMISNoActivePP"), "GetActivePP", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

        Catch ex As Exception
            ' Catch all exceptions and display error message
            MessageBox.Show(ex.Message, "GetActivePP", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return tmp
    End Function


End Class
