' Stand-in for the running host program: it writes what the host's setup registers for the
' project's code, then runs until it is ended. Start it through a copy of the mono binary named
' PCDLRN (start.sh) so that Process.GetProcessesByName("PCDLRN") finds it.
Imports Microsoft.Win32

Module Host
    Sub Main()
        Dim sExecutable As String = Reflection.Assembly.GetExecutingAssembly().Location
        Dim sVersion As String = FileVersionInfo.GetVersionInfo(sExecutable).FileVersion
        Dim sCLSID As String = GetType(Application).GUID.ToString("B").ToUpper()
        ' A 64-bit process reads the 32-bit view, as the project's code does.
        Dim sNode As String = If(IntPtr.Size = 8, "Wow6432Node\", "")
        Using LocKey As RegistryKey = Registry.ClassesRoot.CreateSubKey("PCDLRN.Application\CLSID")
            LocKey.SetValue("", sCLSID)
        End Using
        Using LocKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(sNode & "CLSID\" & sCLSID & "\LocalServer32")
            LocKey.SetValue("", sExecutable)
        End Using
        Using LocKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\" & sNode & "Microsoft\Windows\CurrentVersion\Uninstall\PC-DMIS " & sVersion)
            LocKey.SetValue("DisplayIcon", sExecutable)
            LocKey.SetValue("DisplayName", "PC-DMIS " & sVersion)
        End Using
        Console.WriteLine("Registered " & sExecutable)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
