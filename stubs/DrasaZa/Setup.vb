' Stand-in for DrasaZa and its setup. Run with /silent it installs as qv6_setup.exe does: a copy of
' itself as qv60.exe in an install folder, dir_install under HKLM\SOFTWARE\DrasaZa\6 and
' "DrasaZa 6.lnk" on the desktop. Run as qv60.exe it only tells its version.
Imports System.IO

Module Setup

    Function Main(ByVal args As String()) As Integer
        Dim self As String = GetType(Setup).Assembly.Location
        If args.Length = 0 OrElse args(0) <> "/silent" Then
            Console.WriteLine("DrasaZa " + FileVersionInfo.GetVersionInfo(self).FileVersion)
            Return 0
        End If
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DrasaZa 6")
        Directory.CreateDirectory(dir)
        File.Copy(self, Path.Combine(dir, "qv60.exe"), True)
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\DrasaZa\6")
            key.SetValue("dir_install", dir)
        End Using
        File.WriteAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "DrasaZa 6.lnk"), Path.Combine(dir, "qv60.exe"))
        Return 0
    End Function

End Module
