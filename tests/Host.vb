Imports System.IO
Imports Xunit

''' <summary>
''' Starts and ends the stand-in host program beside the tests, as a process named PCDLRN (Mono
''' names a process after its binary, so it runs through a copy of mono of that name). Starting it
''' once registers it in the tests' own registry.
''' </summary>
Public Class Host
    Implements IDisposable
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Executable As String = Path.Combine(Folder, "pcdlrn.exe")
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Throw New InvalidOperationException("Run the tests with tests/test.runsettings.")
        End If
        File.Delete(Path.Combine(Folder, "PCDLRN"))
        File.Copy("/proc/self/exe", Path.Combine(Folder, "PCDLRN"))
        Start()
        StopAll()
    End Sub

    Public Sub Start()
        Dim LocStart As New ProcessStartInfo(Path.Combine(Folder, "PCDLRN"), Executable) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim LocProcess As Process = Process.Start(LocStart)
        Started.Add(LocProcess)
        ' The host prints its first line once its registration is written.
        LocProcess.StandardOutput.ReadLine()
    End Sub

    Public Sub StopAll()
        For Each LocProcess As Process In Started
            LocProcess.Kill()
            LocProcess.WaitForExit()
        Next
        Started.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll()
    End Sub
End Class

''' <summary>
''' Base of the test classes: the host, and the message boxes that a test shows on its thread,
''' closed and kept.
''' </summary>
Public MustInherit Class HostTests
    Implements IDisposable
    Protected ReadOnly LocHost As Host
    Protected ReadOnly LocBoxes As New MessageBoxCloser

    Protected Sub New(ByVal LocHost As Host)
        Me.LocHost = LocHost
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LocBoxes.Dispose()
    End Sub
End Class

<CollectionDefinition("Host")>
Public Class HostCollection
    Implements ICollectionFixture(Of Host)
End Class
