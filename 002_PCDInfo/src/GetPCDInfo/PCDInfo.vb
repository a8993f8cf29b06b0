' Collects facts about one installed copy of the program registered under the COM ProgID read in
' GetPCDExecutableFromRegistry: the executable path, its file version, a version label, a registry
' subkey name, per-machine and per-user data folders, the uninstall display name and the
' file-search options stored for the current user. Each constructor first sets the executable path
' and then calls GetAllInfoAboutThisPCDVersion, which fills the private fields in an order later
' steps depend on; the read-only properties only hand those fields back. Public helpers also list
' installed copies from the Windows uninstall registry and filter them by version. Errors are
' shown in message boxes and not rethrown, so callers see Nothing or empty strings instead of
' exceptions.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace GetPCDInfo

Public Class PCDInfo

    ''' <summary>
    ''' Shell folder IDs passed to SHGetSpecialFolderPath through GetSpecialFolderLocation; they
    ''' pick the per-user local app-data, all-users app-data and all-users documents folders that
    ''' GetTheFolderName builds on.
    ''' </summary>
    Private Const CSIDL_LOCAL_APPDATA As Integer = &H1C
    Private Const CSIDL_COMMON_APPDATA As Integer = &H23
    Private Const CSIDL_COMMON_DOCUMENTS As Integer = &H2E
    Private _PCDRegistrySubkey As String
    Private _PCDSetupFilesFolder As String
    Private _PCDUserFilesFolder As String
    Private _PCDDocumentFilesFolder As String
    Private _PCDInstallFolder As String
    Private _PCDExecutable As String
    Private _PCDDisplayName As String
    Private _PCDVersionString As String
    Private _PCDFileVersionInfo As FileVersionInfo
    Private _PCDRunsOn64BitOS As Boolean
    Private _PCDSearchOptions As SearchOptions
    ''' <summary>
    ''' Raw special-folder paths resolved once in GetAllInfoAboutThisPCDVersion; they stay empty
    ''' until that method runs, and GetTheFolderNameWithTheCustomizeFiles reuses
    ''' Folder_LOCAL_APPDATA later.
    ''' </summary>
    Private Folder_COMMON_APPDATA As String
    Private Folder_LOCAL_APPDATA As String
    Private Folder_COMMON_DOCUMENTS As String
    ''' <summary>
    ''' Each of these lists is cleared and refilled by its public method and then returned itself,
    ''' so a list a caller got earlier is emptied and changed by the next call to the same method.
    ''' </summary>
    Private _AllInstalledValidPCDVersionsWithTKSupport As New List(Of String)
    Private _AllInstalledValidPCDVersions As New List(Of String)

    ''' <summary>
    ''' Finds the executable through the COM registration and then gathers everything else; if no
    ''' registration exists the path stays Nothing and the later version lookup fails inside
    ''' GetAllInfoAboutThisPCDVersion, where it is reported and swallowed.
    ''' </summary>
    Public Sub New()
        Try
            Trace.WriteLine("New Entry - PCDInfo")
            _PCDExecutable = GetPCDExecutableFromRegistry()
            Trace.WriteLine("Me.PCDExecutabe - " & Me.PCDExecutable)
            Me.GetAllInfoAboutThisPCDVersion()
            Trace.WriteLine("New Exit")
            Trace.Flush()
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "Sub New()")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the given executable path as-is, skipping the registry lookup, so the same class can
    ''' describe any installed copy, for example one returned by AllInstalledValidPCDVersions.
    ''' </summary>
    Public Sub New(ByVal sExecutable As String)
        Try
            _PCDExecutable = sExecutable
            Me.GetAllInfoAboutThisPCDVersion()
            Trace.WriteLine("New Exit sExecutable:" & sExecutable)
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "Sub New(ByVal LocForm As Form, ByVal sExecutable As String)")
        End Try
    End Sub


#Region "Properties"

    Public ReadOnly Property PCDRegistrySubkey() As String
        Get
            Return _PCDRegistrySubkey
        End Get
    End Property

    Public ReadOnly Property PCDSetupFilesFolder() As String
        Get
            Return _PCDSetupFilesFolder
        End Get
    End Property

    Public ReadOnly Property PCDUserFilesFolder() As String
        Get
            Return _PCDUserFilesFolder
        End Get
    End Property

    Public ReadOnly Property PCDDocumentFilesFolder() As String
        Get
            Return _PCDDocumentFilesFolder
        End Get
    End Property

    Public ReadOnly Property PCDInstallFolder() As String
        Get
            Return _PCDInstallFolder
        End Get
    End Property

    Public ReadOnly Property PCDExecutable() As String
        Get
            Return _PCDExecutable
        End Get
    End Property

    Public ReadOnly Property PCDVersionString() As String
        Get
            Return _PCDVersionString
        End Get
    End Property

    Public ReadOnly Property PCDDisplayName() As String
        Get
            Return _PCDDisplayName
        End Get
    End Property

    Public ReadOnly Property PCDFileVersionInfo() As FileVersionInfo
        Get
            Return _PCDFileVersionInfo
        End Get
    End Property

    Public ReadOnly Property PCDRunsOn64BitOS() As Boolean
        Get
            Return _PCDRunsOn64BitOS
        End Get
    End Property

    Public ReadOnly Property PCDSearchOptions() As SearchOptions
        Get
            Return _PCDSearchOptions
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Order matters here: the file version is read first because the registry subkey, version
    ''' string and folder names all derive from it; the subkey must be set before GetSearchOptions
    ''' builds its registry path; the special folders must be resolved before GetTheFolderName
    ''' appends to them. An exception at any step stops the remaining steps, leaving later fields at
    ''' their defaults.
    ''' </summary>
    Private Sub GetAllInfoAboutThisPCDVersion()
        Try
            Trace.WriteLine("GetAllInfoAboutThisPCDVersion Entry - PCDInfo")
            Me._PCDFileVersionInfo = FileVersionInfo.GetVersionInfo(Me.PCDExecutable)
            Trace.WriteLine("FileVersionInfo.GetVersionInfo(Me.PCDExecutabe) - " & Me.PCDExecutable)
            Me._PCDRegistrySubkey = GetTheRegistryString()
            Trace.WriteLine("Me.PCDRegistrySubkey - " & Me.PCDRegistrySubkey)
            Me._PCDVersionString = GetThePCDVersionString()
            Trace.WriteLine("Me.PCDVersionString - " & Me.PCDVersionString)
            Me.Folder_COMMON_APPDATA = GetSpecialFolderLocation(CSIDL_COMMON_APPDATA)
            Trace.WriteLine("Me.Folder_COMMON_APPDATA - " & Me.Folder_COMMON_APPDATA)
            Me.Folder_LOCAL_APPDATA = GetSpecialFolderLocation(CSIDL_LOCAL_APPDATA)
            Trace.WriteLine("Me.Folder_LOCAL_APPDATA - " & Me.Folder_LOCAL_APPDATA)
            Me.Folder_COMMON_DOCUMENTS = GetSpecialFolderLocation(CSIDL_COMMON_DOCUMENTS)
            Trace.WriteLine("Me.Folder_COMMON_DOCUMENTS - " & Me.Folder_COMMON_DOCUMENTS)
            Me._PCDSetupFilesFolder = GetTheFolderName(Me.Folder_COMMON_APPDATA, Me.PCDExecutable, EnumFolder.SETUPFILESFOLDER)
            Trace.WriteLine("Me.PCDSetupFilesFolder - " & Me.PCDSetupFilesFolder)
            Me._PCDUserFilesFolder = GetTheFolderName(Me.Folder_LOCAL_APPDATA, Me.PCDExecutable, EnumFolder.CUSTOMIZEFOLDER)
            Trace.WriteLine("Me.PCDUserFilesFolder - " & Me.PCDUserFilesFolder)
            Me._PCDDocumentFilesFolder = GetTheFolderName(Me.Folder_COMMON_DOCUMENTS, Me.PCDExecutable, EnumFolder.DEFAULTFOLDERPROBESALIGNMENTPP)
            Trace.WriteLine("Me.PCDDocumentFilesFolder - " & Me.PCDDocumentFilesFolder)
            Me._PCDDisplayName = GetPCDDisplayNameFromRegistry()
            Trace.WriteLine("Me.PCDDisplayName - " & Me.PCDDisplayName)
            ' The install folder is only set when the executable file actually exists, so it stays
            ' Nothing for a stale registry path.
            Dim LocFile As New System.IO.FileInfo(Me.PCDExecutable)
            If LocFile IsNot Nothing Then
                If LocFile.Exists = True Then
                    Me._PCDInstallFolder = LocFile.DirectoryName
                End If
            End If
            Me._PCDRunsOn64BitOS = Is64BitOS()
            Trace.WriteLine("Me.PCDRunsOn64BitOS: " & Me.PCDRunsOn64BitOS)
            Me._PCDSearchOptions = GetSearchOptions()
            Trace.WriteLine("GetAllInfoAboutThisPCDVersion Exit")
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "GetAllInfoAuboutThisPCDVersion")
        Finally
            Trace.Flush()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the ProgID to a CLSID through the default value of its CLSID subkey, then reads the
    ''' default value of that CLSID's LocalServer32 key, which holds the server's executable path.
    ''' Returns Nothing if either key is missing.
    ''' </summary>
    Private Function GetPCDExecutableFromRegistry() As String
        Dim sLocExecutable As String = Nothing
        Try
            Trace.WriteLine("Function GetPCDExecutableFromRegistry() ---------------------------------------------------------")

            Dim locRegistrySubKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.ClassesRoot.OpenSubKey("PCDLRN.Application\CLSID\")
            If locRegistrySubKey IsNot Nothing Then
                Dim sGUID As String = locRegistrySubKey.GetValue("").ToString
                Trace.WriteLine("sGUID - " & sGUID)
                Dim sRegistrySubKey As String = "CLSID\" & sGUID & "\LocalServer32"
                ' Is64BitOS reports 8-byte pointers, meaning a 64-bit process; in that case the
                ' lookup goes through the Wow6432Node view, where 32-bit COM servers are
                ' registered.
                If Is64BitOS() Then
                    sRegistrySubKey = "Wow6432Node\" & sRegistrySubKey
                End If
                Trace.WriteLine("sRegistrySubKey - " & sRegistrySubKey)
                Dim locCLSID_LocalServer32 As Microsoft.Win32.RegistryKey = My.Computer.Registry.ClassesRoot.OpenSubKey(sRegistrySubKey)
                If locCLSID_LocalServer32 IsNot Nothing Then
                    sLocExecutable = locCLSID_LocalServer32.GetValue("").ToString
                    locCLSID_LocalServer32.Close()
                End If
                Trace.WriteLine("GetPCDExecutableFromRegistry - " & sLocExecutable)
                locRegistrySubKey.Close()
            End If
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "GetPCDExecutableFromRegistry")
        Finally
            Trace.Flush()
        End Try
        Return sLocExecutable
    End Function

    ''' <summary>
    ''' Builds a label from the file version: the major part, a maintenance-release suffix chosen
    ''' from the minor part, and "_Build" plus the private part when that is non-zero. For example
    ''' 2011.2.0.45 gives "2011MR2_Build45". For 2010 the minor part is grouped in threes, so
    ''' 2010.7.0.0 gives "2010MR2". A major part of 0 gives an empty string.
    ''' </summary>
    Private Function GetThePCDVersionString() As String
        Dim sLocString As String = String.Empty
        Try
            If Me.PCDFileVersionInfo Is Nothing Then
                Me._PCDFileVersionInfo = FileVersionInfo.GetVersionInfo(Me.PCDExecutable)
            End If
            If Me.PCDFileVersionInfo.FileMajorPart <> 0 Then
                sLocString = Me.PCDFileVersionInfo.FileMajorPart.ToString
                If Me.PCDFileVersionInfo.FileMajorPart = 2010 Then
                    ' Minor parts 0 to 2 (and, for 2011 and later, 0) add no suffix, and minor
                    ' parts outside the listed ranges add none either, for example 2012.5 gives
                    ' just "2012".
                    Select Case Me.PCDFileVersionInfo.FileMinorPart
                        Case 0 To 2
                        Case 3 To 5
                            sLocString = sLocString & "MR1"
                        Case 6 To 8
                            sLocString = sLocString & "MR2"
                        Case 9 To 11
                            sLocString = sLocString & "MR3"
                    End Select
                ElseIf Me.PCDFileVersionInfo.FileMajorPart >= 2011 Then
                    Select Case Me.PCDFileVersionInfo.FileMinorPart
                        Case 0
                        Case 1
                            sLocString = sLocString & "MR1"
                        Case 2
                            sLocString = sLocString & "MR2"
                        Case 3
                            sLocString = sLocString & "MR3"
                    End Select
                End If
                If Me.PCDFileVersionInfo.FilePrivatePart <> 0 Then
                    sLocString = sLocString & "_Build" & Me.PCDFileVersionInfo.FilePrivatePart
                End If
            End If
        Catch LocException As Exception
            Me.GenericExeptionMessage(LocException, "GetThePCDVersionString")
        End Try
        Return sLocString
    End Function

    ''' <summary>
    ''' Builds the name of the registry subkey the settings live under, with a space before the
    ''' suffix, for example 2011.1 gives "2011 MR1". For 2010 only minor parts 9 to 11 produce a
    ''' name ("2010 MR3"); every other 2010 build, and any major part below 2010, yields an empty
    ''' string, which GetSearchOptions has to cope with.
    ''' </summary>
    Private Function GetTheRegistryString() As String
        Dim sLocString As String = String.Empty
        If Me.PCDFileVersionInfo Is Nothing Then
            Me._PCDFileVersionInfo = FileVersionInfo.GetVersionInfo(Me.PCDExecutable)
        End If
        If Me.PCDFileVersionInfo.FileMajorPart <> 0 Then
            Select Case Me.PCDFileVersionInfo.FileMajorPart
                Case 2010
                    Select Case Me.PCDFileVersionInfo.FileMinorPart
                        Case 9 To 11
                            sLocString = Me.PCDFileVersionInfo.FileMajorPart.ToString
                            sLocString = sLocString & " MR3"
                    End Select
                Case Is >= 2011
                    sLocString = Me.PCDFileVersionInfo.FileMajorPart.ToString
                    Select Case Me.PCDFileVersionInfo.FileMinorPart
                        Case 0
                        Case 1
                            sLocString = sLocString & " MR1"
                        Case 2
                            sLocString = sLocString & " MR2"
                        Case 3
                            sLocString = sLocString & " MR3"
                    End Select
            End Select
        End If
        Return sLocString
    End Function

    ''' <summary>
    ''' Fills a 260-character buffer (the classic Windows path limit) through the ANSI shell call
    ''' and cuts it at the first null character the call wrote. A zero return from the call means
    ''' the folder could not be resolved and gives an empty string.
    ''' </summary>
    Private Function GetSpecialFolderLocation(ByRef CSIDL As Integer) As String
        Dim sLocPath As String = String.Empty
        Try
            Dim sPath As String = Space$(260)
            If SHGetSpecialFolderPath(0, sPath, CSIDL, 0) = 0 Then
                sLocPath = ""
            Else
                sLocPath = Left$(sPath, InStr(sPath, Chr(0)) - 1)
            End If
            ' sPath is logged as the whole padded buffer, not the trimmed result.
            Trace.WriteLine("GetSpecialFolderLocation - CSIDL: " & CSIDL & " sPath=" & sPath)
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "GetSpecialFolderLocation")
        End Try
        Return sLocPath
    End Function

    ''' <summary>
    ''' ANSI entry point with VBByRefStr marshalling, so the API writes straight into the
    ''' preallocated String passed by reference; the buffer must already be long enough before the
    ''' call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("shell32.dll", EntryPoint:="SHGetSpecialFolderPathA", ExactSpelling:=True, _
CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
   Public Shared Function SHGetSpecialFolderPath( _
        ByVal hwndowner As IntPtr, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> _
          ByRef lpszPath As String, _
        ByVal nFolder As Integer, _
        ByVal fCreate As Integer) As Integer
    End Function

    ''' <summary>
    ''' Chooses what GetTheFolderName returns for versions older than the per-version data folders:
    ''' the install folder plus the user name, or the install folder itself.
    ''' </summary>
    Public Enum EnumFolder
        CUSTOMIZEFOLDER
        SETUPFILESFOLDER
        DEFAULTFOLDERPROBESALIGNMENTPP
    End Enum

    ''' <summary>
    ''' For 2010 with minor part 6 or more, and for 2011 and later, returns the given special folder
    ''' plus a fixed vendor subpath and a version name such as "2011 MR2". These branches use this
    ''' instance's version info, not sPCDExecutable. Older versions instead fall back to the folder
    ''' of sPCDExecutable, where FolderType decides whether the user name is appended.
    ''' </summary>
    Private Function GetTheFolderName(ByVal sDefaultDataPath As String, ByVal sPCDExecutable As String, ByVal FolderType As EnumFolder) As String
        Dim sLocString As String = String.Empty
        If Me.PCDFileVersionInfo Is Nothing Then
            Me._PCDFileVersionInfo = FileVersionInfo.GetVersionInfo(Me.PCDExecutable)
        End If
        Dim sVersion As String = String.Empty
        ' A 2010 minor part above 11, or a 2011+ minor part above 3, leaves sVersion empty, so the
        ' path ends with the vendor subpath and a trailing backslash.
        If Me.PCDFileVersionInfo.FileMajorPart = 2010 And Me.PCDFileVersionInfo.FileMinorPart >= 6 Then
            Select Case Me.PCDFileVersionInfo.FileMinorPart
                Case 6 To 8
                    sVersion = Me.PCDFileVersionInfo.FileMajorPart & " MR2"
                Case 9 To 11
                    sVersion = Me.PCDFileVersionInfo.FileMajorPart & " MR3"
            End Select
            sLocString = sDefaultDataPath & "\WAI\PC-DMIS\" & sVersion
        ElseIf Me.PCDFileVersionInfo.FileMajorPart >= 2011 Then
            Select Case Me.PCDFileVersionInfo.FileMinorPart
                Case 0
                    sVersion = Me.PCDFileVersionInfo.FileMajorPart.ToString()
                Case 1
                    sVersion = Me.PCDFileVersionInfo.FileMajorPart.ToString & " MR1"
                Case 2
                    sVersion = Me.PCDFileVersionInfo.FileMajorPart.ToString & " MR2"
                Case 3
                    sVersion = Me.PCDFileVersionInfo.FileMajorPart.ToString & " MR3"
            End Select
            sLocString = sDefaultDataPath & "\WAI\PC-DMIS\" & sVersion
        Else
            Dim locFile As New System.IO.FileInfo(sPCDExecutable)
            If locFile IsNot Nothing Then
                Select Case FolderType
                    Case EnumFolder.CUSTOMIZEFOLDER
                        Dim sUser As String = Environment.UserName
                        sLocString = locFile.DirectoryName & "\" & sUser
                    Case EnumFolder.SETUPFILESFOLDER, EnumFolder.DEFAULTFOLDERPROBESALIGNMENTPP
                        sLocString = locFile.DirectoryName
                End Select
            End If
        End If
        Return sLocString
    End Function

    ''' <summary>
    ''' Reads the SearchOrder value under the current user's Option key for this version, turns it
    ''' into a binary digit string through Dec2Bin, reverses the digits and maps each position to
    ''' one search flag. If the value is missing a default of "146" is used. On any exception the
    ''' message is shown and the function returns Nothing, which GetTheAlignmentFolderName then
    ''' meets as an error.
    ''' </summary>
    Private Function GetSearchOptions() As SearchOptions
        Dim MySearchOptions As SearchOptions = Nothing
        Try
            Trace.WriteLine("GetSearchOptions Entry")
            Dim sFolder As String = "HKEY_CURRENT_USER\Software\WAI\PC-DMIS\" & Me.PCDRegistrySubkey & "\Option"
            ' When the registry subkey is empty the path would contain "\\" before "Option";
            ' collapsing it keeps the key path valid and points at the Option key directly under
            ' the vendor key.
            sFolder = sFolder.Replace("\\", "\")
            Dim sSearchOption As String = My.Computer.Registry.GetValue(sFolder, "SearchOrder", Nothing)
            If sSearchOption Is Nothing Then
                sSearchOption = "146"
            End If
            Trace.WriteLine("sReadFrom: " & sFolder)
            Trace.WriteLine("sSearchOption: " & sSearchOption)
            Dim sBitString As String = Dec2Bin(sSearchOption)
            Dim locArray() As Char = sBitString.ToCharArray
            Dim OutputArray() As Char = Nothing
            Dim iCount As Integer = 0
            ' Copies the digits in reverse so index 0 holds the last character of the Dec2Bin
            ' result; for example "1010" becomes '0','1','0','1'. The array grows by one element
            ' per digit through ReDim Preserve.
            For I As Integer = locArray.Length - 1 To 0 Step -1
                iCount += 1
                ReDim Preserve OutputArray(iCount - 1)
                OutputArray(OutputArray.Length - 1) = locArray(I)
            Next
            MySearchOptions = New SearchOptions
            ' Positions 0 to 6 are read without a length check, while positions 7 and 8 are only
            ' read when the digit string is long enough.
            If OutputArray(0) = "1" Then
                MySearchOptions.RecallAlignment_SearchesInCurrentDirectory = True
            End If
            If OutputArray(1) = "1" Then
                MySearchOptions.RecallAlignment_SearchesInUserDirectory = True
            End If
            If OutputArray(2) = "1" Then
                MySearchOptions.RecallAlignment_SearchesInCurrentDirectoryFirst = True
            End If
            If OutputArray(3) = "1" Then
                MySearchOptions.LoadProbe_SearchesInCurrentDirectory = True
            End If
            If OutputArray(4) = "1" Then
                MySearchOptions.LoadProbe_SearchesInUserDirectory = True
            End If
            If OutputArray(5) = "1" Then
                MySearchOptions.LoadProbe_SearchesInCurrentDirectoryFirst = True
            End If
            If OutputArray(6) = "1" Then
                MySearchOptions.Subroutine_SearchesInCurrentDirectory = True
            End If
            If OutputArray.Length > 7 Then
                If OutputArray(7) = "1" Then
                    MySearchOptions.Subroutine_SearchesInUserDirectory = True
                End If
            End If
            If OutputArray.Length > 8 Then
                If OutputArray(8) = "1" Then
                    MySearchOptions.Subroutine_SearchesInCurrentDirectoryFirst = True
                End If
            End If
            With MySearchOptions
                Trace.WriteLine("RecallAlignment_SearchesInCurrentDirectory: " & .RecallAlignment_SearchesInCurrentDirectory)
                Trace.WriteLine("RecallAlignment_SearchesInUserDirectory: " & .RecallAlignment_SearchesInUserDirectory)
                Trace.WriteLine("RecallAlignment_SearchesInCurrentDirectoryFirst: " & .RecallAlignment_SearchesInCurrentDirectoryFirst)
                Trace.WriteLine("LoadProbe_SearchesInCurrentDirectory: " & .LoadProbe_SearchesInCurrentDirectory)
                Trace.WriteLine("LoadProbe_SearchesInUserDirectory: " & .LoadProbe_SearchesInUserDirectory)
                Trace.WriteLine("LoadProbe_SearchesInCurrentDirectoryFirst: " & .LoadProbe_SearchesInCurrentDirectoryFirst)
                Trace.WriteLine("Subroutine_SearchesInCurrentDirectory: " & .Subroutine_SearchesInCurrentDirectory)
                Trace.WriteLine("Subroutine_SearchesInUserDirectory: " & .Subroutine_SearchesInUserDirectory)
                Trace.WriteLine("Subroutine_SearchesInCurrentDirectoryFirst: " & .Subroutine_SearchesInCurrentDirectoryFirst)
            End With
            Trace.WriteLine("GetSearchOptions Exit")
            Return MySearchOptions
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "GetSearchOptions")
        End Try
    End Function

    ''' <summary>
    ''' The folder an alignment of the part program is recalled from first: the part program's own
    ''' folder when recall searches there and either searches it first or does not search the user
    ''' directory, else the default folder of probes, alignments and part programs when recall
    ''' searches the user directory, else an empty string.
    ''' </summary>
    Public Function GetTheAlignmentFolderName(ByVal PP As PCDLRN.PartProgram) As String
        ' If PCDSearchOptions is Nothing the With block throws, the error is shown, and the empty
        ' string is returned.
        Dim sLocFolder As String = String.Empty
        Try
            With Me.PCDSearchOptions
                ' Example: flags current directory on, user directory on, current first off: the
                ' first test fails and the document folder is returned; with current first on,
                ' PP.Path is returned instead.
                If .RecallAlignment_SearchesInCurrentDirectory And (.RecallAlignment_SearchesInCurrentDirectoryFirst Or Not .RecallAlignment_SearchesInUserDirectory) Then
                    sLocFolder = PP.Path
                ElseIf .RecallAlignment_SearchesInUserDirectory Then
                    sLocFolder = Me.PCDDocumentFilesFolder
                End If
            End With
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "GetTheAlignmentFolderName")
        End Try
        Return sLocFolder
    End Function

    ''' <summary>
    ''' Scans the uninstall entries whose key name starts with the prefix, normalises each
    ''' DisplayIcon by removing quotes and collapsing doubled backslashes, and takes DisplayName
    ''' from an entry whose icon path equals this executable path exactly, with case counting. If
    ''' several entries match, the last one scanned wins; with no match the result is Nothing.
    ''' </summary>
    Private Function GetPCDDisplayNameFromRegistry() As String
        Dim sLocDisplayName As String = Nothing
        Try
            Trace.WriteLine("Function GetPCDDisplayNameFromRegistry() ---------------------------------------------------------")
            Dim sFolder As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
            ' Uses the 32-bit uninstall view when the process is 64-bit, as in
            ' GetPCDExecutableFromRegistry, so both lookups read the same registry view.
            If Is64BitOS() Then
                sFolder = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
            End If
            Dim locRegistryKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(sFolder)
            Dim sArray() As String = locRegistryKey.GetSubKeyNames()
            For I As Integer = 0 To sArray.Length - 1
                Dim sKey As String = sArray(I)
                If sKey.StartsWith("PC-DMIS ", StringComparison.OrdinalIgnoreCase) Then
                    Dim SLocRegistryKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(sFolder & "\" & sKey)
                    For Each Str As String In SLocRegistryKey.GetValueNames
                        If Str = "DisplayIcon" Then
                            Dim sLocString As String = SLocRegistryKey.GetValue("DisplayIcon").ToString
                            sLocString = sLocString.Replace("""", "")
                            sLocString = sLocString.Replace("\\", "\")
                            If sLocString = Me.PCDExecutable Then
                                sLocDisplayName = SLocRegistryKey.GetValue("DisplayName").ToString
                            End If
                        End If
                    Next
                    SLocRegistryKey.Close()
                End If
            Next
            locRegistryKey.Close()

        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "GetPCDDisplayNameFromRegistry")
        Finally
            Trace.Flush()
        End Try
        Return sLocDisplayName
    End Function

#Region "Methods"

    ''' <summary>
    ''' Lists full paths of executables named in the DisplayIcon of uninstall entries whose key
    ''' starts with the prefix, keeping only paths that contain the executable file name with case
    ''' counting and that exist on disk. The optional progress bar advances once per uninstall entry
    ''' and the label shows a fixed status text; both are reset in Finally even when the scan fails,
    ''' and any error is shown as a message box.
    ''' </summary>
    Public Function AllInstalledValidPCDVersions(Optional ByVal PGB As System.Windows.Forms.ProgressBar = Nothing, _
                                                 Optional ByVal Lbl As System.Windows.Forms.ToolStripStatusLabel = Nothing) As List(Of String)
        Me._AllInstalledValidPCDVersions.Clear()
        Try
            Dim sFolder As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
            If Is64BitOS() Then
                sFolder = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
            End If
            Dim locRegistryKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(sFolder)
            Dim sArray() As String = locRegistryKey.GetSubKeyNames()
            If PGB IsNot Nothing Then
                With PGB
                    .Style = ProgressBarStyle.Continuous
                    ' Math.Max keeps Maximum at 0 or more when the uninstall key has no subkeys;
                    ' with one step per subkey and Maximum at count minus 1, the bar reaches its
                    ' end one step early and PerformStep then stops at Maximum.
                    .Maximum = Math.Max(sArray.Length - 1, 0)
                    .Minimum = 0
                    .Visible = True
                    .Step = 1
                    .Value = 0
                    .Parent.Refresh()
                End With
            End If
            For I As Integer = 0 To sArray.Length - 1
                If Lbl IsNot Nothing Then
                    Lbl.Text = "Browsing Registry for PC-DMIS versions..."
                End If
                If PGB IsNot Nothing Then
                    PGB.PerformStep()
                    PGB.Parent.Refresh()
                End If
                Dim sKey As String = sArray(I)
                If sKey.StartsWith("PC-DMIS ", StringComparison.OrdinalIgnoreCase) Then
                    Dim SLocRegistryKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(sFolder & "\" & sKey)
                    For Each Str As String In SLocRegistryKey.GetValueNames
                        If Str = "DisplayIcon" Then
                            Dim sLocString As String = SLocRegistryKey.GetValue("DisplayIcon").ToString
                            sLocString = sLocString.Replace("""", "")
                            sLocString = sLocString.Replace("\\", "\")
                            If sLocString.Contains("pcdlrn.exe") Then
                                Dim Locfile As New IO.FileInfo(sLocString)
                                If Locfile IsNot Nothing Then
                                    If Locfile.Exists = True Then
                                        Me._AllInstalledValidPCDVersions.Add(Locfile.FullName)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    SLocRegistryKey.Close()
                End If
            Next
            locRegistryKey.Close()
        Catch LocEx As Exception
            MessageBox.Show(LocEx.Message, "Public Class PCDInfo - AllInstalledValidPCDVersions", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            If Lbl IsNot Nothing Then
                Lbl.Text = ""
            End If
            If PGB IsNot Nothing Then
                PGB.Visible = False
                PGB.Parent.Refresh()
            End If
        End Try
        Return Me._AllInstalledValidPCDVersions
    End Function

    ''' <summary>
    ''' Keeps the executables whose file version is 2011 or later, or 2010 with minor part 3 or
    ''' more; for example 2010.4 is kept and 2010.2 or 2009.x is not. Input is normally the list
    ''' from AllInstalledValidPCDVersions; a path whose version cannot be read throws and ends the
    ''' whole loop through the message box in Catch, returning only what was gathered so far.
    ''' </summary>
    Public Function AllInstalledValidPCDVersionsWithTKSupport(ByVal sValidPCDInstallFolders As List(Of String), _
                                                              Optional ByVal PGB As System.Windows.Forms.ProgressBar = Nothing, _
                                                              Optional ByVal Lbl As System.Windows.Forms.ToolStripStatusLabel = Nothing) As List(Of String)
        Me._AllInstalledValidPCDVersionsWithTKSupport.Clear()
        Try
            If PGB IsNot Nothing Then
                With PGB
                    ' The bar starts at 1 with Maximum at count minus 1, so for three paths it
                    ' runs 1 to 2 and later steps stay capped at Maximum.
                    .Maximum = Math.Max(sValidPCDInstallFolders.Count - 1, 0)
                    .Minimum = 1
                    .Value = 1
                    .Step = 1
                    .Visible = True
                    .Parent.Refresh()
                End With
            End If
            For Each sExecutable As String In sValidPCDInstallFolders
                If Lbl IsNot Nothing Then
                    Lbl.Text = "Analyzing " & sExecutable
                End If
                If PGB IsNot Nothing Then
                    PGB.PerformStep()
                    PGB.Parent.Refresh()
                End If
                Dim LocPCDFileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(sExecutable)
                If Lbl IsNot Nothing Then
                    Lbl.Text = "Analyzing " & sExecutable & ", " & LocPCDFileVersion.FileMajorPart & ", " & LocPCDFileVersion.FileMinorPart
                End If
                Select Case LocPCDFileVersion.FileMajorPart
                    Case Is >= 2011
                        Me._AllInstalledValidPCDVersionsWithTKSupport.Add(sExecutable)
                    Case 2010
                        If LocPCDFileVersion.FileMinorPart >= 3 Then
                            Me._AllInstalledValidPCDVersionsWithTKSupport.Add(sExecutable)
                        End If
                End Select
            Next
        Catch LocEx As Exception
            MessageBox.Show(LocEx.Message, "Public Class PCDInfo - AllInstalledValidPCDVersionsWithTKSupport", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            If Lbl IsNot Nothing Then
                Lbl.Text = ""
            End If
            If PGB IsNot Nothing Then
                PGB.Visible = False
                PGB.Parent.Refresh()
            End If
        End Try
        Return Me._AllInstalledValidPCDVersionsWithTKSupport
    End Function


    ''' <summary>
    ''' Returns the customisation folder for the given executable using this instance's local
    ''' app-data folder; because GetTheFolderName branches on this instance's version, the given
    ''' path only affects the result for versions older than the per-version data folders.
    ''' </summary>
    Public Function GetTheFolderNameWithTheCustomizeFiles(ByVal sExecutable As String) As String
        Dim sReturn As String = Nothing
        Try
            sReturn = GetTheFolderName(Me.Folder_LOCAL_APPDATA, sExecutable, EnumFolder.CUSTOMIZEFOLDER)
        Catch LocExeption As Exception
            GenericExeptionMessage(LocExeption, "GetTheFolderNameWithTheCustomizeFiles")
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns the file version text stored in the executable's version resource, or Nothing after
    ''' showing a message when it cannot be read.
    ''' </summary>
    Public Function GetTheFileVersion(ByVal sExecutable As String) As String
        Dim sReturn As String = Nothing
        Try
            sReturn = FileVersionInfo.GetVersionInfo(sExecutable).FileVersion
        Catch LocExeption As Exception
            Me.GenericExeptionMessage(LocExeption, "GetTheFileVersion")
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Every non-list method reports errors here and then carries on, so callers never see the
    ''' exception; the inner Catch makes sure a failure while showing the first box is reported too
    ''' instead of escaping.
    ''' </summary>
    Private Sub GenericExeptionMessage(ByVal locEx As Exception, ByVal sSubOrFunctionName As String)
        Try
            MessageBox.Show(locEx.Message & vbCrLf & vbCrLf & sSubOrFunctionName, My.Application.Info.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch LocEx1 As Exception
            MessageBox.Show(LocEx1.Message & vbCrLf & vbCrLf & "GenericExeptionMessage", My.Application.Info.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Shared so it can be called before any instance exists. It checks the pointer size of the
    ''' running process: 8 bytes means a 64-bit process, and a 32-bit process on a 64-bit Windows
    ''' gives False.
    ''' </summary>
    Public Shared Function Is64BitOS() As Boolean
        Dim LocRes As Boolean
        Try
            Trace.WriteLine("Is64BitOS Entry")
            Trace.Flush()
            LocRes = Marshal.SizeOf(GetType(IntPtr)) = 8
        Catch LocEx As Exception
            MessageBox.Show(LocEx.Message, "Is64BitOS", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return LocRes
    End Function

#End Region

End Class

End Namespace
