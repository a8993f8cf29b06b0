Imports PCDInfo

''' <summary>
''' Reads what is installed of the host program (or its stand-in, started once so that it has
''' registered) and prints it. A message box that a job shows is printed and closed.
''' </summary>
Module Example
    ''' <summary>
    ''' The MessageBoxCloser is created before the first job runs. Its timer ticks every 100 ms and
    ''' prints and closes any box a job shows, so a job never waits for a click.
    ''' </summary>
    Sub Main()
        Dim LocBoxes As New MessageBoxCloser
        Dim LocRegistered As New GetPCDInfo.PCDInfo()
        PrintInfo("New PCDInfo()", LocRegistered)
        Dim LocInfo As New GetPCDInfo.PCDInfo(LocRegistered.PCDExecutable)
        PrintInfo("New PCDInfo(" & LocRegistered.PCDExecutable & ")", LocInfo)
        ' The list is kept so that the toolkit filter below gets the same list.
        Dim LocAll As List(Of String) = LocInfo.AllInstalledValidPCDVersions()
        Console.WriteLine("AllInstalledValidPCDVersions: " & String.Join(", ", LocAll))
        Console.WriteLine("AllInstalledValidPCDVersionsWithTKSupport: " & String.Join(", ", LocInfo.AllInstalledValidPCDVersionsWithTKSupport(LocAll)))
        Console.WriteLine("GetTheFolderNameWithTheCustomizeFiles: " & LocInfo.GetTheFolderNameWithTheCustomizeFiles(LocInfo.PCDExecutable))
        Console.WriteLine("GetTheFileVersion: " & LocInfo.GetTheFileVersion(LocInfo.PCDExecutable))
        ' A part program whose folder is the current directory plays the part of one opened in the
        ' host.
        Dim LocPP As New PCDLRN.PartProgram With {.Path = Environment.CurrentDirectory}
        Console.WriteLine("GetTheAlignmentFolderName: " & LocInfo.GetTheAlignmentFolderName(LocPP))
    End Sub

    Private Sub PrintInfo(ByVal sTitle As String, ByVal LocInfo As GetPCDInfo.PCDInfo)
        Console.WriteLine(sTitle)
        ' Every public property is printed through reflection, so a new property shows up without
        ' changing this method. The ?. turns a Nothing value into an empty entry instead of
        ' throwing.
        For Each LocProperty As Reflection.PropertyInfo In LocInfo.GetType().GetProperties()
            Console.WriteLine("  " & LocProperty.Name & ": " & CStr(LocProperty.GetValue(LocInfo)?.ToString()))
        Next
        ' PCDSearchOptions may be Nothing, so its own properties are printed, one level deeper,
        ' only when it is set.
        If LocInfo.PCDSearchOptions IsNot Nothing Then
            For Each LocProperty As Reflection.PropertyInfo In LocInfo.PCDSearchOptions.GetType().GetProperties()
                Console.WriteLine("    " & LocProperty.Name & ": " & CStr(LocProperty.GetValue(LocInfo.PCDSearchOptions)))
            Next
        End If
    End Sub
End Module
