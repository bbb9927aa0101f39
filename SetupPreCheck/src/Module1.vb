''' <summary>
''' Runs as a check before an installer goes on: it reads a mode, a version string and a language
''' code from the command line, finds the installed main program through the registry, picks a
''' status for the chosen mode, and turns that status into the exit code, where 0 lets the installer
''' continue and 1 stops it. GetQvExe must fill mQv before the mode checks read it, and GetMessage
''' reads mLang, so both shared fields are set early in Main. For the missing-prerequisite status,
''' Main can download a full setup to the desktop, run it silently through RunExternal and delete
''' leftovers with SureKill.
''' </summary>
Module Module1

    ''' <summary>
    ''' Language code from the third argument; GetMessage gives German only for "de", and English
    ''' for any other value, including Nothing when argument parsing failed first.
    ''' </summary>
    Private mLang As String
    ''' <summary>
    ''' Version data of the installed qv60.exe, or Nothing when GetQvExe could not find it; the mode
    ''' checks read it as "is installed".
    ''' </summary>
    Private mQv As FileVersionInfo

    ''' <summary>
    ''' Outcome of the mode checks, mapped to the exit code and the dialog shown in the Finally
    ''' block of Main.
    ''' </summary>
    Private Enum eStatus
        ok = 0
        ask
        cant_continue
        need_download_setup
    End Enum

    Public Function Main(ByVal CmdArgs As String()) As Integer
        If CmdArgs.Length = 0 Then
            CmdArgs = New String() {"qv6_setup", "6.0.5.0", "de"}
            CmdArgs = New String() {"easyroutes21", "2.1.0.0", "de"}
        End If
        Try
            ' Overwrites (append False) a log of the raw arguments in the current directory; a
            ' write failure is ignored so it cannot block the check.
            My.Computer.FileSystem.WriteAllText("setupprecheck.txt", Join(CmdArgs), False)
        Catch ex As Exception
        End Try

        Dim msg As String = ""
        Dim status As eStatus = eStatus.ok
        Dim ret As Integer = 0

        Dim mode As String = ""
        Try
            ' Fewer than three arguments throws here, which ends in the Catch below as
            ' cant_continue with message 1 in English, since mLang is still unset.
            mode = CmdArgs(0)
            Dim param As String = CmdArgs(1)
            mLang = CmdArgs(2)

            ' Must run before the Select, because each mode branch decides on mQv.
            GetQvExe()

            Select Case mode
                Case "qv6_setup"
                    ' Install-Mode für komplette DrasaZa-Installation
                    If mQv Is Nothing Then
                        ' ok, noch kein DrasaZa installliert
                    Else
                        ' es ist schon eine Version vorhanden
                        Dim done2hours As Integer = 7200000 ' = 1000 * 60 * 60 * 2
                        ' TickCount is a signed 32-bit value that turns negative after about 24.9
                        ' days of uptime; masking with a Long makes it an unsigned count, so long
                        ' uptimes still exceed 7200000 ms and lead to the restart question.
                        If (Environment.TickCount And &HFFFFFFFFL) > done2hours Then
                            ' Rechner läuft schon länger als 2 Stunden
                            msg = String.Format(GetMessage(3), mQv.ProductVersion)
                            status = eStatus.ask
                        End If
                    End If

                Case "qv6_update"
                    ' Update von DrasaZa für Update-Installation
                    If mQv Is Nothing Then
                        msg = GetMessage(2)
                        status = eStatus.cant_continue
                    Else
                        ' Prüfen ob nur Updates von der aktuellen Version möglich sind
                        Dim updateversion() As String = Split(param, ".")
                        If updateversion.Length = 4 Then
                            ' wenn major.minor.build die gleiche Nummer hat,
                            ' dann kann nur ein gleiches oder höheres patch-level aufgespielt werden.
                            ' also z.B.: 6.0.5.xx -> 6.0.5.yy, wenn yy >= xx
                            ' Update von 6.0.5.xx auf 6.0.6.0 ist nicht erlaubt.
                            If _
                                mQv.ProductMajorPart = Val(updateversion(0)) AndAlso _
                                mQv.ProductMinorPart = Val(updateversion(1)) AndAlso _
                                mQv.ProductBuildPart = Val(updateversion(2)) AndAlso _
                                mQv.ProductPrivatePart <= Val(updateversion(3)) _
                            Then
                                ' passt zueinander, hier also keine fehlermeldung nötig
                            Else
                                msg = String.Format(GetMessage(4), mQv.ProductVersion, param)
                                status = eStatus.cant_continue
                            End If
                        End If
                    End If

                Case "easyroutes21"
                    ' Prüfen, dass DrasaZa Version 6.0.7 oder neuer ist
                    If mQv Is Nothing OrElse mQv.ProductBuildPart < 7 Then
                        msg = GetMessage(5)
                        status = eStatus.need_download_setup
                    End If

                Case Else
            End Select

        Catch ex As Exception
            ' Any exception from the checks is shown with its message and stops the installer.
            msg = GetMessage(1) + vbNewLine + ex.Message
            status = eStatus.cant_continue
        Finally
            ' Runs after both the normal path and the Catch, so every status, including one set by
            ' an exception, becomes an exit code here.
            Select Case status
                Case eStatus.ask
                    If MsgBox(msg, MsgBoxStyle.Information Or MsgBoxStyle.OkCancel, "DrasaZa Setup-check") = MsgBoxResult.Cancel Then
                        ret = 1
                    End If
                Case eStatus.need_download_setup
                    If MsgBox(msg, MsgBoxStyle.Information Or MsgBoxStyle.OkCancel, "DrasaZa Setup-check") = MsgBoxResult.Cancel Then
                        ret = 1
                    Else
                        ' Download und Install vom Desktop aus noch (auch still)

                        Dim fn As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\qv6_setup.exe"
                        ' Address comes from application settings, not from code.
                        Dim url As String = My.Settings.SetupDownloadUrl
                        Dim downloaded As Boolean = False
                        Try
                            ' Shows a progress dialog, waits at most 10000 ms for the connection
                            ' and overwrites an older file. With UICancelOption.DoNothing a user
                            ' cancel returns without an exception, which is why the file's
                            ' existence is checked again below.
                            My.Computer.Network.DownloadFile(url, fn, "", "", True, 10000, True, FileIO.UICancelOption.DoNothing)
                            downloaded = True
                        Catch ex As Exception
                        End Try

                        ' Wurde die Datei runtergeladen?
                        If downloaded AndAlso System.IO.File.Exists(fn) Then

                            ' Setup aufrufen - silent (/silent)
                            ' und warten, bis es fertig ist

                            Dim wr As Integer = RunExternal(fn, "/silent", True)
                            If wr = 0 Then
                                ' OK, fertig
                                ret = 0

                                If mode = "easyroutes21" Then
                                    ' remove the downloaded setup and the new desktop shortcut
                                    SureKill(fn)
                                    ' Deletes the shortcut the silent setup places on the desktop;
                                    ' SureKill ignores a missing file.
                                    SureKill(System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop) + "\DrasaZa 6.lnk")
                                End If
                            Else
                                ' Setup ist fehlgeschlagen
                                ret = 1
                            End If

                        Else

                            ' Download failed or cancelled, so the installer is stopped.
                            ret = 1
                        End If
                    End If

                Case eStatus.cant_continue
                    MsgBox(msg, MsgBoxStyle.Exclamation, "DrasaZa Setup-check")
                    ret = 1

                Case eStatus.ok
                    ret = 0
            End Select
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Resets mQv first so any failure leaves it Nothing. It reads dir_install from the product's
    ''' key under HKEY_LOCAL_MACHINE and accepts qv60.exe only if the folder and file both exist.
    ''' Every exception is swallowed, so a missing key or access error just means "not installed".
    ''' </summary>
    Private Sub GetQvExe()
        Try
            mQv = Nothing
            Dim reg As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\DrasaZa\6")
            If reg IsNot Nothing Then
                Dim dir As String = CStr(reg.GetValue("dir_install"))
                reg.Close()
                Dim qvexe As String = dir + "\qv60.exe"

                If System.IO.Directory.Exists(dir) AndAlso System.IO.File.Exists(qvexe) Then
                    mQv = FileVersionInfo.GetVersionInfo(qvexe)
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the dialog text for index 1 to 5; an unknown index returns Nothing. Texts 3 and 4
    ''' contain {0}/{1} placeholders that Main fills with the installed version and the update
    ''' param.
    ''' </summary>
    Private Function GetMessage(ByVal i As Integer) As String
        If mLang = "de" Then
            Select Case i
                Case 1
                    Return "Es ist ein Fehler aufgetreten in SetupPreCheck"

                Case 2
                    Return "DrasaZa wurde nicht gefunden. Bitte installlieren Sie DrasaZa zuerst."

                Case 3
                    Return _
                        "Auf diesem Rechner ist bereits eine Version von DrasaZa installiert." + vbNewLine _
                        + vbNewLine + "Wir empfehlen, daß Sie den Rechner vor der Installation der neuen Version neu starten." + vbNewLine _
                        + "Klicken Sie dazu auf [Abbrechen], starten Sie den Rechner neu und anschliessend diese Installation nochmals." + vbNewLine _
                        + vbNewLine _
                        + "Wenn Sie den Rechner nicht neu starten möchten, können Sie mit [OK] jetzt fortfahren mit der Installation"

                Case 4
                    Return _
                        "Kann die vorhandene Version {0} nicht mit dem Update {1} aktualisieren." + vbNewLine _
                        + vbNewLine + "Sie müssen zuerst das aktuelle Komplett-Setup installieren," + vbNewLine _
                        + "welches Sie bei www.vendor.example runter laden können"

                Case 5
                    Return _
                        "EasyRoutes ist eine Erweiterung von DrasaZa mindestens in der Version 6.0.7, welches auf diesem Rechner nicht gefunden wurde." + vbNewLine _
                        + vbNewLine _
                        + "Möchten Sie DrasaZa jetzt von www.vendor.example runter laden und installieren?" + vbNewLine _
                        + vbNewLine _
                        + "   [OK]                   Ja, Drasaza jetzt runterladen und installieren" + vbNewLine _
                        + "   [Abbrechen]      Nein, Installation von EasyRoutes abbrechen."
                Case Else
            End Select
        Else
            Select Case i
                Case 1
                    Return "There was an error in SetupPreCheck"

                Case 2
                    Return "DrasaZa not found. Please install DrasaZa first."

                Case 3
                    Return _
                        "There is already a version of DrasaZa installed." + vbNewLine _
                        + vbNewLine + "We recommend to restart this computer before continuing with the setup of the new version." + vbNewLine _
                        + "So select [Cancel], restart your computetr and restart this setup again." + vbNewLine _
                        + vbNewLine _
                        + "If you don't want to restart you computer, just select [OK] to continue with the installation now."

                Case 4
                    Return _
                        "Can't upgrade the current version {0} with this update {1}." + vbNewLine _
                        + vbNewLine + "Please install the current complete-setup first," + vbNewLine _
                        + "which you can always download at www.vendor.example."

                Case 5
                    Return _
                        "EasyRoutes is an extension to DrasaZa at least version 6.0.7, which was not found on this computer." + vbNewLine _
                        + vbNewLine _
                        + "Would you like to download DrasaZa now from www.vendor.example?" + vbNewLine _
                        + vbNewLine _
                        + "   [OK]                   Yes, download and install Drasaza now" + vbNewLine _
                        + "   [Cancel]      No, abort installation of EasyRoutes."
                Case Else
            End Select
        End If
    End Function

    ''' <summary>
    ''' Starts exe with params. When waiting, returns the process exit code; otherwise returns 0 at
    ''' once, without knowing the outcome. Any exception, such as a missing file, returns -1, and
    ''' Using disposes the Process object either way.
    ''' </summary>
    Public Function RunExternal(ByVal exe As String, ByVal params As String, ByVal wait_until_done As Boolean) As Integer
        Try
            Using p As New System.Diagnostics.Process
                p.StartInfo.FileName = exe
                p.StartInfo.Arguments = params
                p.Start()
                If wait_until_done Then
                    p.WaitForExit()
                    Return p.ExitCode
                Else
                    Return 0
                End If
            End Using
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes a file, ignoring any error, so cleanup never changes the exit code.
    ''' </summary>
    Private Sub SureKill(ByVal fn As String)
        Try
            System.IO.File.Delete(fn)
        Catch ex As Exception

        End Try
    End Sub

End Module
