''' <summary>
''' Calls the jobs of PCDConnect and prints what comes back. Start the host program (or its stand-in)
''' first; a message box that a job shows is printed and closed.
''' </summary>
Module Example
    Sub Main()
        Dim LocBoxes As New MessageBoxCloser
        Console.WriteLine("IsPCDProcessRunning: " & PCDConnect.PCDConnect.IsPCDProcessRunning())
        Console.WriteLine("IsPCDProcessAccessibleFromAutomation: " & PCDConnect.PCDConnect.IsPCDProcessAccessibleFromAutomation())
        Dim LocApp As PCDLRN.Application = PCDConnect.PCDConnect.GetPCDApplication()
        Console.WriteLine("GetPCDApplication: " & If(LocApp Is Nothing, "Nothing", LocApp.ToString()))
        If LocApp IsNot Nothing AndAlso LocApp.ActivePartProgram Is Nothing Then
            ' Opens a part program in the stand-in host, as a user would in the host.
            LocApp.ActivePartProgram = New PCDLRN.PartProgram With {.Path = Environment.CurrentDirectory}
        End If
        Console.WriteLine("IsPPProcessAccessibleFromAutomation: " & PCDConnect.PCDConnect.IsPPProcessAccessibleFromAutomation())
        Dim LocPP As PCDLRN.PartProgram = PCDConnect.PCDConnect.GetActivePP()
        Console.WriteLine("GetActivePP: " & If(LocPP Is Nothing, "Nothing", LocPP.ToString() & " in " & LocPP.Path))
        Console.WriteLine("GetPCDOwner: " & PCDConnect.PCDConnect.GetPCDOwner())
        Dim LocStrings As New PCDConnect.PCDConnectRessources.StringRes
        Console.WriteLine("de msgPCDMISIsNotRunning: " & LocStrings.Read_ResX("de", "msgPCDMISIsNotRunning"))
        Console.WriteLine("en msgPCDMISIsNotRunning: " & LocStrings.Read_ResX("en", "msgPCDMISIsNotRunning"))
    End Sub
End Module
