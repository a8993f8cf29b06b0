Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports PCDInfo
Imports Xunit

<Collection("Host")>
Public Class PCDInfoTests
    Inherits HostTests

    ''' <summary>
    ''' Unlike PCDConnectTests, the constructor leaves any running host alone. The tests rely on the
    ''' registration the fixture wrote when it first started the host.
    ''' </summary>
    Public Sub New(ByVal LocHost As Host)
        MyBase.New(LocHost)
    End Sub

    ''' <summary>
    ''' Writes an executable pcdlrn.exe with the given file version into a folder of its own.
    ''' </summary>
    Private Function MakeExecutable(ByVal sVersion As String) As String
        ' Each version gets its own folder under versions, so several files named pcdlrn.exe can
        ' exist side by side. The same version always maps to the same folder.
        Dim sFolder As String = Path.Combine(LocHost.Folder, "versions", sVersion)
        Directory.CreateDirectory(sFolder)
        Dim LocAssembly As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("pcdlrn"), AssemblyBuilderAccess.Save, sFolder)
        ' DefineVersionInfoResource builds the file's version resource from this attribute, which
        ' is what FileVersionInfo reads. For example, "2010.7.0.0" comes back as FileVersion
        ' 2010.7.0.0.
        LocAssembly.SetCustomAttribute(New CustomAttributeBuilder(GetType(AssemblyFileVersionAttribute).GetConstructor({GetType(String)}), {sVersion}))
        LocAssembly.DefineDynamicModule("pcdlrn.exe", "pcdlrn.exe")
        LocAssembly.DefineVersionInfoResource()
        LocAssembly.Save("pcdlrn.exe")
        Return Path.Combine(sFolder, "pcdlrn.exe")
    End Function

    <Fact>
    Public Sub NewFindsTheRegisteredExecutable()
        Assert.Equal(LocHost.Executable, New PCDInfo.GetPCDInfo.PCDInfo().PCDExecutable)
        Assert.Empty(LocBoxes.Shown)
    End Sub

    <Fact>
    Public Sub NewWithExecutableFillsEveryProperty()
        Dim LocInfo As New PCDInfo.GetPCDInfo.PCDInfo(LocHost.Executable)
        ' The host's file version 2011.1.0.123 is expected to read as label 2011MR1_Build123 and
        ' subkey 2011 MR1.
        Assert.Equal("2011MR1_Build123", LocInfo.PCDVersionString)
        Assert.Equal("2011 MR1", LocInfo.PCDRegistrySubkey)
        Assert.Equal(Environment.GetEnvironmentVariable("ProgramData") & "\WAI\PC-DMIS\2011 MR1", LocInfo.PCDSetupFilesFolder)
        Assert.Equal(Environment.GetEnvironmentVariable("LOCALAPPDATA") & "\WAI\PC-DMIS\2011 MR1", LocInfo.PCDUserFilesFolder)
        Assert.Equal(Environment.GetEnvironmentVariable("PUBLIC") & "/Documents\WAI\PC-DMIS\2011 MR1", LocInfo.PCDDocumentFilesFolder)
        Assert.Equal("PC-DMIS 2011.1.0.123", LocInfo.PCDDisplayName)
        ' BaseDirectory ends in a slash, and the install folder is expected without one.
        Assert.Equal(LocHost.Folder.TrimEnd("/"c), LocInfo.PCDInstallFolder)
        Assert.Equal("2011.1.0.123", LocInfo.PCDFileVersionInfo.FileVersion)
        ' PCDRunsOn64BitOS is expected to follow the pointer size of the test process.
        Assert.Equal(IntPtr.Size = 8, LocInfo.PCDRunsOn64BitOS)
        ' SearchOrder 146 when the registry holds none: 10010010, read from its last digit.
        With LocInfo.PCDSearchOptions
            ' The groups are alignment, probe and subroutine, each read as current directory, user
            ' directory, current first. With 146 only the three user-directory flags come out
            ' true.
            Assert.Equal({False, True, False, False, True, False, False, True, False},
                         {.RecallAlignment_SearchesInCurrentDirectory, .RecallAlignment_SearchesInUserDirectory, .RecallAlignment_SearchesInCurrentDirectoryFirst,
                          .LoadProbe_SearchesInCurrentDirectory, .LoadProbe_SearchesInUserDirectory, .LoadProbe_SearchesInCurrentDirectoryFirst,
                          .Subroutine_SearchesInCurrentDirectory, .Subroutine_SearchesInUserDirectory, .Subroutine_SearchesInCurrentDirectoryFirst})
        End With
        Assert.Empty(LocBoxes.Shown)
    End Sub

    ''' <summary>
    ''' Minor 2 gives no MR label, no subkey and the old folders. Minor 7 gives MR2 with folders
    ''' named for it but an empty subkey. Minor 10 gives MR3 and its subkey. A build of 0 is left
    ''' out of the label, as in "2010MR2".
    ''' </summary>
    <Theory>
    <InlineData("2010.2.0.5", "2010_Build5", "", Nothing)>
    <InlineData("2010.7.0.0", "2010MR2", "", "2010 MR2")>
    <InlineData("2010.10.0.3", "2010MR3_Build3", "2010 MR3", "2010 MR3")>
    Public Sub VersionLabelSubkeyAndFoldersFollowTheFileVersion(ByVal sVersion As String, ByVal sVersionString As String, ByVal sSubkey As String, ByVal sFolderVersion As String)
        Dim sExecutable As String = MakeExecutable(sVersion)
        Dim sFolder As String = Path.GetDirectoryName(sExecutable)
        Dim LocInfo As New PCDInfo.GetPCDInfo.PCDInfo(sExecutable)
        Assert.Equal(sVersionString, LocInfo.PCDVersionString)
        Assert.Equal(sSubkey, LocInfo.PCDRegistrySubkey)
        If sFolderVersion Is Nothing Then
            ' Before 2010 minor 6 the folders are the install folder and the user's folder in it.
            Assert.Equal(sFolder, LocInfo.PCDSetupFilesFolder)
            ' The user name is joined with a backslash even on this platform, so the expected
            ' value is built the same way.
            Assert.Equal(sFolder & "\" & Environment.UserName, LocInfo.PCDUserFilesFolder)
            Assert.Equal(sFolder, LocInfo.PCDDocumentFilesFolder)
        Else
            Assert.Equal(Environment.GetEnvironmentVariable("LOCALAPPDATA") & "\WAI\PC-DMIS\" & sFolderVersion, LocInfo.PCDUserFilesFolder)
        End If
        Assert.Empty(LocBoxes.Shown)
    End Sub

    <Fact>
    Public Sub AllInstalledVersionsListsExistingExecutablesWithAndWithoutProgressBar()
        ' The extra entry sits under the same Wow6432Node choice the host makes. Its DisplayIcon
        ' is quoted, yet the bare path is expected back, so the quotes must be stripped.
        Dim sOther As String = MakeExecutable("2010.7.0.0")
        Dim sNode As String = If(IntPtr.Size = 8, "Wow6432Node\", "")
        Dim sUninstall As String = "HKEY_LOCAL_MACHINE\SOFTWARE\" & sNode & "Microsoft\Windows\CurrentVersion\Uninstall\"
        Registry.SetValue(sUninstall & "PC-DMIS 2010 MR2", "DisplayName", "PC-DMIS 2010 MR2")
        Registry.SetValue(sUninstall & "PC-DMIS 2010 MR2", "DisplayIcon", """" & sOther & """")
        ' Two entries are expected to be left out: a PC-DMIS key whose executable does not exist,
        ' and a key not named for PC-DMIS even though its icon points at a real executable.
        Registry.SetValue(sUninstall & "PC-DMIS 2009", "DisplayIcon", Path.Combine(LocHost.Folder, "missing", "pcdlrn.exe"))
        Registry.SetValue(sUninstall & "Other 1.0", "DisplayIcon", Path.Combine(LocHost.Folder, "pcdlrn.exe"))
        Dim LocInfo As New PCDInfo.GetPCDInfo.PCDInfo(LocHost.Executable)
        Dim LocExpected As New List(Of String) From {LocHost.Executable, sOther}
        ' Both sides are sorted because the order of the list is not checked.
        Assert.Equal(LocExpected.OrderBy(Function(s) s), LocInfo.AllInstalledValidPCDVersions().OrderBy(Function(s) s))

        ' The form is shown because WinForms reports a control as not Visible while its parent is
        ' hidden. Only then does the check that the bar ends up hidden mean anything.
        Using LocForm As New Form, LocBar As New ProgressBar, LocStrip As New StatusStrip, LocLabel As New ToolStripStatusLabel("…")
            LocStrip.Items.Add(LocLabel)
            LocForm.Controls.AddRange({LocBar, LocStrip})
            LocForm.Show()
            Assert.Equal(LocExpected.OrderBy(Function(s) s), LocInfo.AllInstalledValidPCDVersions(LocBar, LocLabel).OrderBy(Function(s) s))
            Assert.False(LocBar.Visible)
            Assert.Equal("", LocLabel.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ToolkitSupportStartsAt2010Minor3()
        Dim LocInfo As New PCDInfo.GetPCDInfo.PCDInfo(LocHost.Executable)
        Dim sVersions As New List(Of String) From {MakeExecutable("2010.2.0.0"), MakeExecutable("2010.3.0.0"), LocHost.Executable}
        ' Skip(1) drops 2010.2, so 2010.3 and the host's 2011.1 are expected back in input order.
        ' Toolkit support starts at 2010 minor 3.
        Assert.Equal(sVersions.Skip(1), LocInfo.AllInstalledValidPCDVersionsWithTKSupport(sVersions))
    End Sub

    <Fact>
    Public Sub FileVersionAndCustomizeFolderTakeTheGivenExecutable()
        ' The object is built on one executable but asked about another. Both methods are expected
        ' to work from the path they are given, not from PCDExecutable.
        Dim LocInfo As New PCDInfo.GetPCDInfo.PCDInfo(MakeExecutable("2010.2.0.0"))
        Dim sOther As String = MakeExecutable("2010.4.0.0")
        Assert.Equal("2010.4.0.0", LocInfo.GetTheFileVersion(sOther))
        ' 2010 minor 4 lies before minor 6, so the customize folder is the install folder plus the
        ' user name.
        Assert.Equal(Path.GetDirectoryName(sOther) & "\" & Environment.UserName, LocInfo.GetTheFolderNameWithTheCustomizeFiles(sOther))
    End Sub

    <Theory>
    <InlineData(133, "part program")>
    <InlineData(147, "documents")>
    <InlineData(144, "")>
    Public Sub AlignmentFolderFollowsTheRecallSearchOptions(ByVal iSearchOrder As Integer, ByVal sExpected As String)
        ' SearchOrder is written under the 2012 key before PCDInfo is built, because the
        ' constructor reads it. Read from the last digit: 133 is 10000101 (current directory,
        ' current first), giving the part program's folder; 147 is 10010011 (current and user,
        ' user first), giving documents; 144 is 10010000 (neither), giving an empty string.
        Dim sExecutable As String = MakeExecutable("2012.0.0.1")
        Registry.SetValue("HKEY_CURRENT_USER\Software\WAI\PC-DMIS\2012\Option", "SearchOrder", iSearchOrder)
        Dim LocInfo As New PCDInfo.GetPCDInfo.PCDInfo(sExecutable)
        Dim LocPP As New PCDLRN.PartProgram With {.Path = LocHost.Folder}
        ' Each case label maps to its expected folder, and the empty label expects an empty
        ' string.
        Dim LocFolders As New Dictionary(Of String, String) From {{"part program", LocPP.Path}, {"documents", LocInfo.PCDDocumentFilesFolder}, {"", ""}}
        Assert.Equal(LocFolders(sExpected), LocInfo.GetTheAlignmentFolderName(LocPP))
        Assert.Empty(LocBoxes.Shown)
    End Sub

    <Fact>
    Public Sub TypeConversionConvertsNumbersAndStrings()
        ' 146 is 128+16+2, so 10010010. Zero is expected to give Nothing rather than "0".
        Assert.Equal("10010010", TypeConversion.Dec2Bin(146))
        Assert.Null(TypeConversion.Dec2Bin(0))
        ' StringToByteArray is expected to use Encoding.Default. The ü tests a character outside
        ' ASCII.
        Assert.Equal(Text.Encoding.Default.GetBytes("Zürich"), New TypeConversion().StringToByteArray("Zürich"))
    End Sub
End Class
