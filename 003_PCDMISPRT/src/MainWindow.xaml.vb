''' <summary>
''' A window class that adds no code of its own.
''' </summary>
Class MainWindow

End Class
