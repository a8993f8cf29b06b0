Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports PCDConnect
Imports Xunit

''' <summary>
''' Every class in collection "Host" shares one Host fixture, so xUnit runs these classes one after
''' another and never in parallel.
''' </summary>
<Collection("Host")>
Public Class PCDConnectTests
    Inherits HostTests

    Public Sub New(ByVal LocHost As Host)
        MyBase.New(LocHost)
        LocHost.StopAll()
        Dim LocApp As New PCDLRN.Application
        LocApp.ActivePartProgram = Nothing
    End Sub

    <Fact>
    Public Sub ProcessChecksFollowTheNumberOfHostProcesses()
        ' With zero hosts both checks are false and with one both are true. With two hosts a
        ' process is still found, but the automation check is expected to be false.
        Assert.False(PCDConnect.PCDConnect.IsPCDProcessRunning())
        Assert.False(PCDConnect.PCDConnect.IsPCDProcessAccessibleFromAutomation())
        LocHost.Start()
        Assert.True(PCDConnect.PCDConnect.IsPCDProcessRunning())
        Assert.True(PCDConnect.PCDConnect.IsPCDProcessAccessibleFromAutomation())
        LocHost.Start()
        Assert.True(PCDConnect.PCDConnect.IsPCDProcessRunning())
        Assert.False(PCDConnect.PCDConnect.IsPCDProcessAccessibleFromAutomation())
    End Sub

    <Fact>
    Public Sub ApplicationAndPartProgramFollowTheHost()
        LocHost.Start()
        Using LocCulture As New CultureScope("en-US")
            Dim LocApp As PCDLRN.Application = PCDConnect.PCDConnect.GetPCDApplication()
            Assert.NotNull(LocApp)
            Assert.False(PCDConnect.PCDConnect.IsPPProcessAccessibleFromAutomation())
            ' No box yet: IsPPProcessAccessibleFromAutomation is expected to report false
            ' silently, while GetActivePP shows exactly one English box.
            Assert.Empty(LocBoxes.Shown)
            Assert.Null(PCDConnect.PCDConnect.GetActivePP())
            Assert.StartsWith("GetActivePP: No active part program found.", LocBoxes.Shown.Single())

            Dim LocPP As New PCDLRN.PartProgram With {.Path = LocHost.Folder}
            LocApp.ActivePartProgram = LocPP
            Assert.True(PCDConnect.PCDConnect.IsPPProcessAccessibleFromAutomation())
            Assert.Same(LocPP, PCDConnect.PCDConnect.GetActivePP())
            ' Still one box: the GetActivePP call that finds the part program adds nothing to the
            ' earlier one.
            Assert.Single(LocBoxes.Shown)
        End Using
    End Sub

    ''' <summary>
    ''' No host is started here, so GetPCDApplication is expected to return Nothing and show one
    ''' box. Its text follows the current culture: German for de-CH, English for en-US.
    ''' </summary>
    <Theory>
    <InlineData("de-CH", "GetPCDApplication: PC-DMIS läuft nicht auf diesem Rechner.")>
    <InlineData("en-US", "GetPCDApplication: PC-DMIS is not running on this machine.")>
    Public Sub WithoutHostTheNotRunningMessageIsShownInTheCulturesLanguage(ByVal sCulture As String, ByVal sMessage As String)
        Using LocCulture As New CultureScope(sCulture)
            Assert.Null(PCDConnect.PCDConnect.GetPCDApplication())
            Assert.StartsWith(sMessage, LocBoxes.Shown.Single())
        End Using
    End Sub

    <Fact>
    Public Sub OwnerIsThatOfTheNamedProcess()
        LocHost.Start()
        Assert.Equal(Environment.UserName, PCDConnect.PCDConnect.GetPCDOwner())
        Assert.Null(PCDConnect.PCDConnect.GetProcessOwner("NoSuchProcess"))
    End Sub

    <Fact>
    Public Sub StringResWritesBothFilesAndReadsByLanguage()
        ' Creating StringRes is expected to write both resx files beside the executable.
        Dim LocStrings As New PCDConnectRessources.StringRes
        Dim sFolder As String = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
        Assert.True(File.Exists(Path.Combine(sFolder, "PCDConnect.de-DE.resx")))
        Assert.True(File.Exists(Path.Combine(sFolder, "PCDConnect.en-GB.resx")))
        ' "de" reads the German text, while "gb" and "fr" both get the English one. An unknown key
        ' gives an empty string, not Nothing.
        Assert.StartsWith("Fehler bei Verbinden.", LocStrings.Read_ResX("de", "msgPCDMISCannotConnect"))
        Assert.StartsWith("Cannot connect.", LocStrings.Read_ResX("gb", "msgPCDMISCannotConnect"))
        Assert.StartsWith("Cannot connect.", LocStrings.Read_ResX("fr", "msgPCDMISCannotConnect"))
        Assert.StartsWith("Different users.", LocStrings.Read_ResX("en", "msgOwnerMismatch"))
        Assert.Equal("", LocStrings.Read_ResX("de", "msgNoSuchKey"))
    End Sub

    ''' <summary>
    ''' Sets the current culture until it is disposed.
    ''' </summary>
    Private Class CultureScope
        Implements IDisposable
        ''' <summary>
        ''' VB runs field initializers before the constructor body, so this captures the culture
        ''' before it is replaced, and Dispose restores it.
        ''' </summary>
        Private ReadOnly LocBefore As CultureInfo = Thread.CurrentThread.CurrentCulture

        Public Sub New(ByVal sCulture As String)
            Thread.CurrentThread.CurrentCulture = New CultureInfo(sCulture)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Thread.CurrentThread.CurrentCulture = LocBefore
        End Sub
    End Class
End Class
