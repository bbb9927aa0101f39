Imports System.IO
Imports System.Net
Imports Xunit

' Runs SetupPreCheck.exe under mono as an installer would, each test in a new HOME (with Desktop),
' registry folder and working folder. Message boxes are copied (Ctrl+C) and answered with xdotool.
Public Class SetupPreCheckTests

    ''' <summary>
    ''' Each xUnit test gets a new class instance, so every test has its own empty folder, which
    ''' serves as HOME, working folder and registry parent.
    ''' </summary>
    Private ReadOnly mDir As String = Directory.CreateTempSubdirectory("precheck").FullName

    Public Sub New()
        ' The stub setup writes "DrasaZa 6.lnk" into this Desktop folder, and InstallDrasaZa and
        ' the download test look there.
        Directory.CreateDirectory(Path.Combine(mDir, "Desktop"))
        ' SetupPreCheck runs from the temp folder so the config beside it can be rewritten per
        ' test without touching the build output.
        File.Copy("SetupPreCheck.exe", Path.Combine(mDir, "SetupPreCheck.exe"))
        File.Copy("SetupPreCheck.exe.config", Path.Combine(mDir, "SetupPreCheck.exe.config"))
    End Sub

    Private Function Start(ByVal exe As String, ByVal args As String) As Process
        ' The program path is quoted so a path with spaces stays one argument, while args stays
        ' unquoted so mono splits it into separate arguments.
        Dim info As New ProcessStartInfo("mono", """" + exe + """ " + args) With {.WorkingDirectory = mDir}
        info.Environment("HOME") = mDir
        ' Mono's emulated registry is kept inside the temp folder, so the HKLM key written by the
        ' stub exists only for this test; MONO_IOMAP=all lets Windows-style paths resolve.
        info.Environment("MONO_REGISTRY_PATH") = Path.Combine(mDir, "registry")
        info.Environment("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Returns trimmed standard output, which is "" when the tool prints nothing, such as xdotool
    ''' search finding no window.
    ''' </summary>
    Private Shared Function Tool(ByVal exe As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(exe, args) With {.RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            ' Output is read to the end before waiting, so a full pipe can't block the child while
            ' we wait for it.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    Private Sub InstallDrasaZa()
        Dim setup As String = Path.Combine(AppContext.BaseDirectory, "qv6_setup.exe")
        Start(setup, "/silent").WaitForExit()
        File.Delete(Path.Combine(mDir, "Desktop", "DrasaZa 6.lnk"))
    End Sub

    ' Runs SetupPreCheck; a message box is answered with key. Gives the exit code and the box's text, or Nothing.
    Private Function Check(ByVal key As String, ByVal args As String) As (Code As Integer, Box As String)
        Dim box As String = Nothing
        Using p As Process = Start(Path.Combine(mDir, "SetupPreCheck.exe"), args)
            ' This polls every 200 ms, for up to 60 seconds, until the process exits or a window
            ' with the check's title appears.
            Dim deadline As Date = Date.Now.AddSeconds(60)
            Do Until p.WaitForExit(200) OrElse Date.Now > deadline
                Dim win As String = Tool("xdotool", "search --name ""DrasaZa Setup-check""")
                If win <> "" Then
                    Do
                        ' Ctrl+C is retried until the clipboard holds text, because the box may
                        ' not be drawn or focused yet.
                        Threading.Thread.Sleep(300)
                        Tool("xdotool", "windowfocus --sync " + win + " key ctrl+c")
                        box = Tool("xclip", "-o -selection clipboard")
                    Loop While box = "" AndAlso Date.Now < deadline
                    Tool("xdotool", "windowfocus --sync " + win + " key " + key)
                    ' If the process is still running and another box appears, the loop answers it
                    ' too, and box ends with the last box's text.
                    p.WaitForExit(60000)
                End If
            Loop
            ' box stays Nothing when no window appeared; if the deadline passed with the process
            ' still running, ExitCode throws.
            Return (p.ExitCode, box)
        End Using
    End Function

    <Fact>
    Public Sub FullSetupAdvisesRestartOnlyWhenDrasaZaIsThere()
        Assert.Equal((0, CType(Nothing, String)), Check("Return", "qv6_setup 6.0.8.0 en"))
        InstallDrasaZa()
        ' The first field of /proc/uptime is in seconds, and Val reads that leading number.
        Dim uptime As Double = Val(File.ReadAllText("/proc/uptime"))
        Dim result = Check("Escape", "qv6_setup 6.0.8.0 en")
        ' Uptime in milliseconds is wrapped to 32 bits and compared with two hours; 10000 s gives
        ' 10,000,000 > 7,200,000, so the restart box is expected, while 3600 s expects no box.
        If (uptime * 1000) Mod 4294967296.0 > 7200000 Then
            Assert.Equal(1, result.Code)
            Assert.Contains("We recommend to restart this computer", result.Box)
        Else
            Assert.Equal((0, CType(Nothing, String)), result)
        End If
    End Sub

    <Fact>
    Public Sub UpdateNeedsSameBuildAndNoLowerPatch()
        Dim missing = Check("Return", "qv6_update 6.0.7.3 en")
        Assert.Equal(1, missing.Code)
        Assert.Contains("DrasaZa not found", missing.Box)
        InstallDrasaZa()
        Assert.Equal((0, CType(Nothing, String)), Check("Return", "qv6_update 6.0.7.3 en"))
        Dim otherBuild = Check("Return", "qv6_update 6.0.8.0 en")
        Assert.Equal(1, otherBuild.Code)
        Assert.Contains("Can't upgrade the current version 6.0.7.2 with this update 6.0.8.0.", otherBuild.Box)
        Assert.Equal(1, Check("Return", "qv6_update 6.0.7.1 en").Code)
    End Sub

    <Fact>
    Public Sub EasyRoutesNeedsDrasaZa607()
        Dim cancelled = Check("Escape", "easyroutes21 2.1.0.0 en")
        Assert.Equal(1, cancelled.Code)
        Assert.Contains("Would you like to download DrasaZa now", cancelled.Box)
        InstallDrasaZa()
        Assert.Equal((0, CType(Nothing, String)), Check("Return", "easyroutes21 2.1.0.0 en"))
    End Sub

    <Fact>
    Public Sub EasyRoutesDownloadsAndRunsTheSetup()
        ' Port 0 lets the system choose a free port, and the listener is stopped so HttpListener
        ' can bind it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim url As String = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/qv6_setup.exe"
        listener.Stop()
        Dim config As String = Path.Combine(mDir, "SetupPreCheck.exe.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("https://files.vendor.example/software/qv6/qv6_setup.exe", url))
        Using server As New HttpListener()
            server.Prefixes.Add(url.Replace("qv6_setup.exe", ""))
            server.Start()
            ' The server answers exactly one request with the stub setup's bytes.
            Dim serving = Threading.Tasks.Task.Run(
                Sub()
                    Dim context As HttpListenerContext = server.GetContext()
                    Dim setup As Byte() = File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "qv6_setup.exe"))
                    context.Response.OutputStream.Write(setup, 0, setup.Length)
                    context.Response.Close()
                End Sub)
            Dim result = Check("Return", "easyroutes21 2.1.0.0 en")
            Assert.Equal(0, result.Code)
            Assert.NotNull(result.Box)
            ' This is true only if SetupPreCheck actually fetched the setup from the local server.
            Assert.True(serving.IsCompletedSuccessfully)
        End Using
        ' The downloaded stub installs under LocalApplicationData, which here lies under the temp
        ' HOME.
        Assert.True(File.Exists(Path.Combine(mDir, ".local", "share", "DrasaZa 6", "qv60.exe")))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(mDir, "Desktop")))
    End Sub

    <Fact>
    Public Sub GermanGivesGermanTexts()
        Assert.Contains("DrasaZa wurde nicht gefunden", Check("Return", "qv6_update 6.0.7.3 de").Box)
    End Sub

    <Fact>
    Public Sub NoArgumentsCheckEasyRoutesInGermanAndAreLogged()
        Dim result = Check("Escape", "")
        Assert.Equal(1, result.Code)
        Assert.Contains("EasyRoutes ist eine Erweiterung von DrasaZa", result.Box)
        ' With no arguments, the defaults SetupPreCheck used are written to setupprecheck.txt in
        ' the working folder.
        Assert.Equal("easyroutes21 2.1.0.0 de", File.ReadAllText(Path.Combine(mDir, "setupprecheck.txt")))
    End Sub

    <Fact>
    Public Sub TooFewArgumentsGiveTheErrorBox()
        Dim result = Check("Return", "qv6_update 6.0.7.3")
        Assert.Equal(1, result.Code)
        ' The pattern requires the heading, then an LF or CRLF line break, then a non-space
        ' character, so some detail text must follow.
        Assert.Matches("There was an error in SetupPreCheck\r?\n\S", result.Box)
    End Sub

End Class
