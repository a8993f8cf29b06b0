Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Closes each message box that is shown on this thread while it is up, and keeps its caption and
''' text (Mono's WinForms holds a box's text in its internal property UIAMessage).
''' </summary>
Public Class MessageBoxCloser
    Implements IDisposable
    Private WithEvents LocTimer As New Timer With {.Interval = 100, .Enabled = True}
    Public ReadOnly Shown As New List(Of String)

    Private Sub LocTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles LocTimer.Tick
        For Each LocForm As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim LocText As PropertyInfo = LocForm.GetType().GetProperty("UIAMessage", BindingFlags.NonPublic Or BindingFlags.Instance)
            If LocText Is Nothing Then Continue For
            Dim sShown As String = LocForm.Text & ": " & CStr(LocText.GetValue(LocForm))
            Shown.Add(sShown)
            Console.WriteLine("Message box " & sShown)
            LocForm.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LocTimer.Dispose()
    End Sub
End Class
