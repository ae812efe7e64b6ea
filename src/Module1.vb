Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' Checks and applies updates to installed program files from an encrypted zip package, which is
''' either downloaded or taken from an embedded resource. Main picks one of three modes from the
''' command line: a silent update of the updater's own folder, a restart after elevation, or a
''' normal windowed run. CheckUpdates and DoUpdate share one pipeline. DownloadFileSync writes the
''' package to a temp path, SAVEFILE_DECRYPT decrypts it in place using a key from
''' GenerateKeyFromPassword, and each zip entry's timestamp is then compared with the installed
''' file's last write time. Module-level state carries results between calls: availability flags,
''' NetBFailed from the download, ValueofProgress, and reboot flags that SaveSettingsReboot and
''' GetSettingsReboot persist in registry settings across RunasAd's elevated restart.
''' </summary>
Module Module1
    Friend Const VersionNendo As String = "2024"
    Const YearsofNendo As String = "24"

    ''' <summary>
    ''' Application name under which SaveSetting and GetSetting store the "Boot" section that holds
    ''' the reboot flags.
    ''' </summary>
    Friend Const ConRegName As String = "IdeaUpdater2024"
    Friend Const ConSTRUpdate As String = "アップデート"
    Friend Const ConSTRFolder As String = "フォルダ"
    Friend Const ConSTRAdmin As String = "管理者権限"
    Friend Const ConSTRFailed As String = "に失敗しました。"

    Friend STRUpdateStatus As String
    Friend VersionOfSoft As String = "ideaai" & VersionNendo
    Friend NenSoft As String = "ideanen" & VersionNendo & ".exe"
    Friend Prosoft As String = "IdeaAI" & VersionNendo & ".exe"
    Friend ViewSoft As String = "IdeaAIRViewer.exe"
    ''' <summary>
    ''' UpdaterPath and UpdaterDir let both update paths copy this running updater into the install
    ''' folder when it is newer and that folder is a different one.
    ''' </summary>
    Friend UpdaterPath As String = Application.ExecutablePath
    Friend UpdaterEXE As String = "ideaAI" & VersionNendo & "up.exe"
    Friend UpdaterDir As String = IO.Path.GetDirectoryName(Application.ExecutablePath)
    ''' <summary>
    ''' Failure text is appended here by DoUpdate, alongside the Log file entry.
    ''' </summary>
    Friend LogTexts As String = ""
    ''' <summary>
    ''' These three flags are only ever set to True, by CheckUpdates, and nothing here resets them,
    ''' so they stay True for the rest of the process once set.
    ''' </summary>
    Friend BolNewProAvailable As Boolean = False
    Friend BolNewNenAvailable As Boolean = False
    Friend BolNewOthersAvailable As Boolean = False
    Friend BolLicensed As Boolean = False
    ''' <summary>
    ''' Set when the process was started with the "Reboot" argument; RunasAd then passes "Reboot"
    ''' again so the elevated instance takes the same path.
    ''' </summary>
    Friend BolRebootApps As Boolean = False
    ''' <summary>
    ''' BolRebootPro and BolRebootNen survive an elevated restart by being written to settings in
    ''' SaveSettingsReboot and read back in GetSettingsReboot.
    ''' </summary>
    Friend BolRebootNen As Boolean = False
    Friend BolRebootPro As Boolean = False
    ''' <summary>
    ''' Shared download-failure flag. DownloadFileSync clears it only on a successful download and
    ''' sets it on errors, and the catch blocks around its calls also set it.
    ''' </summary>
    Dim NetBFailed As Boolean = False
    ''' <summary>
    ''' The UPDATE_URL environment variable overrides the package address; the two-argument If falls
    ''' back to the built-in address only when the variable is Nothing.
    ''' </summary>
    Friend UpdateURL As String = If(Environment.GetEnvironmentVariable("UPDATE_URL"), "https://updates.vendor.example/ai" & VersionNendo & "/idea" & VersionNendo & ".dezip")

    ''' <summary>
    ''' Progress value from 0 to 100 set at fixed steps by CheckUpdates: 10 after reading dates, 30
    ''' before download, 70 before decryption, 90 before scanning the zip, and 100 on completion or
    ''' on a package failure.
    ''' </summary>
    Friend ValueofProgress As Integer = 0
    Sub Main()
        'ユーザーが管理者権限があしているかをチェック
        Dim bolAdmin As Boolean
        ' The admin result matters only when another instance is already running; it decides
        ' whether this instance carries on.
        Dim winID As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
        'ユーザーの所属するロールを示すWindowsPrincipalオブジェクトを取得する
        Dim winPrincipal As System.Security.Principal.WindowsPrincipal _
            = New System.Security.Principal.WindowsPrincipal(winID)
        '管理者かどうかを調べる
        bolAdmin = winPrincipal.IsInRole( _
            System.Security.Principal.WindowsBuiltInRole.Administrator)

        Dim app As String() = Environment.GetCommandLineArgs()


        ' Instances are matched by ProductName, so the list includes this process itself; a length
        ' above 1 means at least one other instance exists.
        Dim targetProcesses As Process() = System.Diagnostics.Process.GetProcessesByName(Application.ProductName)

        Dim BolAppStarted As Boolean = False
        'すでにアップデーターが起動しているかどうかを確認
        If Not targetProcesses Is Nothing AndAlso targetProcesses.Length > 1 Then
            Try
                For Each targetProcess In targetProcesses
                    Try
                        If targetProcess.Id <> Process.GetCurrentProcess.Id Then
                            ' Brings the other instance to the front. Failures are ignored so that
                            ' the loop still reaches the admin check for every process.
                            AppActivate(targetProcess.Id)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Because the current process is always in the list, an elevated instance
                    ' always sets BolAppStarted. A non-elevated duplicate never does, whatever the
                    ' other window's title is.
                    If (targetProcess.MainWindowTitle.Contains(ConSTRAdmin) OrElse targetProcess.Id = Process.GetCurrentProcess.Id) AndAlso bolAdmin Then
                        BolAppStarted = True
                    End If
                Next

            Catch ex As Exception

            End Try

            ' Example: a second non-elevated start with no arguments gives app.Length = 1, so it
            ' returns here. Started with "Silent" or "Reboot", it continues despite the running
            ' instance.
            If Not BolAppStarted Then
                If app Is Nothing OrElse
                        app.Length <> 2 OrElse
                        app(1) <> "Silent" Then
                    If app Is Nothing OrElse
                        app.Length <> 2 OrElse
                        app(1) <> "Reboot" Then
                        Return
                    End If
                End If
            End If
        End If

        ' app(0) is the executable path, so exactly one extra argument is expected.
        If Not app Is Nothing AndAlso
            app.Length = 2 AndAlso
            app(1) = "Silent" Then
            Dim Templog As String = ""
            Dim TC As Boolean
            ' Silent mode updates the folder containing this executable, with all message boxes
            ' suppressed and no window; the result and status text are discarded.
            DoUpdate(IO.Path.GetDirectoryName(app(0)), TC, Templog, True)

        ElseIf Not app Is Nothing AndAlso
            app.Length = 2 AndAlso
            app(1) = "Reboot" Then
            ' Restores the flags saved before elevation, then marks that the apps should be
            ' restarted.
            GetSettingsReboot()
            BolRebootApps = True
            Application.EnableVisualStyles()
            Application.Run(MainWindow)
        Else
            Application.EnableVisualStyles()
            Application.Run(MainWindow)
        End If


    End Sub
    ''' <summary>
    ''' Returns True when the package was processed and fills SuccessStr with a summary. NewOne is
    ''' only ever set to True, when the main or Nen executable's write time changed, so the caller's
    ''' initial value otherwise stays.
    ''' </summary>
    Friend Function DoUpdate(InstalledFolderPath As String, ByRef NewOne As Boolean, ByRef SuccessStr As String, Optional supressMSG As Boolean = False) As Boolean

        Dim tmpInstalledFolderPath As String = ""
        Dim Prosoftdate As DateTime
        Dim Nendate As DateTime
        Dim NewFileStatus As Boolean = False
        Dim ProLastModified As Boolean = False
        Dim NenLastModified As Boolean = False
        Dim ProSoftWriteTime As DateTime
        Dim NenSoftWriteTime As DateTime
        Dim ViewSoftWriteTime As DateTime
        Dim BolNetwork As Boolean = NetworkInformation.NetworkInterface.GetIsNetworkAvailable
        SuccessStr = ""
        Try
            ' A sibling folder named with an added "s" takes priority. Example: for C:\X, C:\Xs is
            ' used if it exists, otherwise C:\X itself.
            If Directory.Exists(InstalledFolderPath & "s") = True Then
                tmpInstalledFolderPath = InstalledFolderPath & "s"
            ElseIf Directory.Exists(InstalledFolderPath) = True Then
                tmpInstalledFolderPath = InstalledFolderPath
            Else
                tmpInstalledFolderPath = ""
                If supressMSG = False Then MsgBox("フォルダを発見できませんでした。", vbOKOnly, Title:="フォルダが存在しません")
            End If
        Catch ex As Exception
            tmpInstalledFolderPath = ""
        End Try
        If tmpInstalledFolderPath <> "" Then
            Try
                'ファイルの日付を確認
                Try
                    ' GetLastWriteTime does not throw for a missing file (it returns a fixed early
                    ' date), so the 2020 fallback applies only to exceptions such as an invalid
                    ' path.
                    ProSoftWriteTime = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, Prosoft))
                    ProLastModified = True
                Catch ex As Exception
                    ProSoftWriteTime = New DateTime(2020, 1, 1)
                    ProLastModified = False
                End Try
                Try
                    NenSoftWriteTime = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, NenSoft))
                    NenLastModified = True
                Catch ex As Exception
                    NenSoftWriteTime = New DateTime(2020, 1, 1)
                    NenLastModified = False
                End Try
                Try
                    If File.Exists(Path.Combine(tmpInstalledFolderPath, ViewSoft)) Then
                        ViewSoftWriteTime = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, ViewSoft))
                    End If

                Catch ex As Exception

                End Try

                Try
                    ' A fixed temp file name is reused on every run, so any leftover copy is
                    ' deleted first.
                    Dim wktempstr As String = Path.Combine(Path.GetTempPath, VersionOfSoft & ".dezip")
                    If File.Exists(wktempstr) Then File.Delete(wktempstr)
                    If BolNetwork Then
                        Try
                            ' DownloadFileSync handles its own errors and reports them through
                            ' NetBFailed; Wait blocks until it finishes.
                            DownloadFileSync(wktempstr).Wait()

                        Catch ex As Exception
                            NetBFailed = True
                        End Try
                    End If
                    ' With no network or a failed download, the embedded package is used instead.
                    ' In silent mode, Exit Try skips extraction entirely, and the method still
                    ' reports the current state and returns True.
                    If BolNetwork = False OrElse NetBFailed = True Then
                        If supressMSG Then Exit Try
                        Dim wktw As New BinaryWriter(File.Open(wktempstr, FileMode.OpenOrCreate))
                        wktw.Write(My.Resources.idea2024)
                        wktw.Close()
                    End If

                    ' Replaces the encrypted file at wktempstr with the decrypted zip bytes, so
                    ' the same path can then be opened as an archive.
                    SAVEFILE_DECRYPT(wktempstr, File.ReadAllBytes(wktempstr), "DECRYPT_PASSWORD_PLACEHOLDER", "DECRYPT_SALT_PLACEHOLDER").Wait()
                    GC.Collect()

                    ' For each entry, extraction happens when the installed file is missing or
                    ' older than the entry. ViewSoft is only replaced if it is already installed.
                    ' Other entries keep their relative path, and only they set NewFileStatus.
                    Using zip As ZipArchive = ZipFile.OpenRead(wktempstr)
                        For Each data As ZipArchiveEntry In zip.Entries
                            Dim IsOk As Boolean = False
                            If data.Name = Prosoft Then
                                If File.Exists(Path.Combine(tmpInstalledFolderPath, Prosoft)) Then
                                    ' Example: an entry dated 2024-05-01 over an installed file
                                    ' dated 2024-04-01 is extracted; an equal or older entry sets
                                    ' IsOk and is skipped.
                                    If data.LastWriteTime.DateTime > File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, Prosoft)) Then
                                    Else
                                        'ファイルが更新されていない。
                                        IsOk = True
                                    End If
                                End If
                                If IsOk = False Then data.ExtractToFile(Path.Combine(tmpInstalledFolderPath, Prosoft), True)
                            ElseIf data.Name = NenSoft Then
                                If File.Exists(Path.Combine(tmpInstalledFolderPath, NenSoft)) Then
                                    If data.LastWriteTime.DateTime > File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, NenSoft)) Then
                                    Else
                                        'ファイルが更新されていない。
                                        IsOk = True
                                    End If
                                End If
                                If IsOk = False Then data.ExtractToFile(Path.Combine(tmpInstalledFolderPath, NenSoft), True)
                            ElseIf data.Name = ViewSoft Then
                                If File.Exists(Path.Combine(tmpInstalledFolderPath, ViewSoft)) Then
                                    If data.LastWriteTime.DateTime > File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, ViewSoft)) Then
                                    Else
                                        'ファイルが更新されていない。
                                        IsOk = True
                                    End If
                                Else
                                    IsOk = True
                                End If
                                If IsOk = False Then data.ExtractToFile(Path.Combine(tmpInstalledFolderPath, ViewSoft), True)
                            Else
                                If File.Exists(Path.Combine(tmpInstalledFolderPath, data.FullName)) Then
                                    If data.LastWriteTime.DateTime > File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, data.FullName)) Then
                                    Else
                                        'ファイルが更新されていない。
                                        IsOk = True
                                    End If
                                End If
                                If IsOk = False Then
                                    ' The full path is resolved first so that entries containing
                                    ' ".." segments are judged by where they would actually land.
                                    Dim destPath As String = Path.GetFullPath(Path.Combine(tmpInstalledFolderPath, data.FullName))
                                    ' Entries that resolve outside the install folder are silently
                                    ' skipped.
                                    If IsInsideFolder(tmpInstalledFolderPath, destPath) Then
                                        ' Nested entries need their subfolders created before
                                        ' ExtractToFile can write them.
                                        Directory.CreateDirectory(Path.GetDirectoryName(destPath))
                                        data.ExtractToFile(destPath, True)
                                        NewFileStatus = True
                                    End If
                                End If
                            End If
                        Next
                    End Using
                    Try
                        File.Delete(wktempstr)
                    Catch ex As Exception

                    End Try

                    'CFG.SafeWriteの更新対策
                    If File.Exists(Path.Combine(tmpInstalledFolderPath, UpdaterEXE)) AndAlso
                        UpdaterDir <> tmpInstalledFolderPath Then
                        ' Copies this updater over the installed copy only when the running file
                        ' is newer. The folder test is an exact string comparison, so differently
                        ' written forms of the same path count as different.
                        If File.GetLastWriteTime(UpdaterPath) > File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, UpdaterEXE)) Then
                            File.Copy(UpdaterPath, Path.Combine(tmpInstalledFolderPath, UpdaterEXE), True)
                        End If
                    End If

                Catch ex As Exception
                    ' Access denied offers a restart with elevation. If that restart launches,
                    ' RunasAd exits this process; otherwise the method falls through to return
                    ' False.
                    If TypeOf ex Is UnauthorizedAccessException Then
                        Log("アップデートに失敗しました。" & vbCrLf & ex.Message)
                        LogTexts &= "アップデートに失敗しました。"
                        If supressMSG = False Then
                            If MsgBox("管理者権限が必要なフォルダです。" & vbCrLf &
                          "管理者権限で再起動しますか？", vbYesNo, "通知") = vbYes Then
                                Try
                                    RunasAd()
                                Catch ex2 As Exception

                                End Try
                            End If

                        End If

                    Else
                        If supressMSG = False Then MsgBox("アップデートに失敗しました。", vbOKOnly, "アップデートエラー")
                        Log("アップデートに失敗しました。" & vbCrLf & ex.Message)
                        LogTexts &= "アップデートに失敗しました。"
                    End If
                    Return False
                End Try
                'ファイルの日付を確認
                Try
                    ' Dates are read again after extraction. A later write time than the one
                    ' captured before extraction means the file was replaced.
                    Prosoftdate = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, Prosoft))
                Catch ex As Exception
                    Prosoftdate = New DateTime(2024, 1, 1)
                End Try
                Try
                    Nendate = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, NenSoft))
                Catch ex As Exception
                    Nendate = New DateTime(2024, 1, 1)
                End Try
                ' Example: a pre-update time of 2024-03-01 and a post-update time of 2024-06-01
                ' give the "updated" message and NewOne = True; equal times give "up to date".
                If ProSoftWriteTime < Prosoftdate Then
                    SuccessStr = "本体プログラムの更新が完了しました。" & vbCrLf
                    NewOne = True
                Else
                    SuccessStr &= "本体プログラムは最新です。" & vbCrLf
                End If
                If NenSoftWriteTime < Nendate Then
                    SuccessStr &= "年間実績プログラムの更新が完了しました。" & vbCrLf
                    NewOne = True
                Else
                    SuccessStr &= "年間実績プログラムは最新です。" & vbCrLf
                End If
                If NewFileStatus = True Then
                    SuccessStr &= "その他ファイルを更新しました。"
                End If

                Return True

            Catch ex As Exception
                If TypeOf ex Is UnauthorizedAccessException Then
                    If supressMSG = False Then MsgBox("アップデートに失敗しました。管理者権限が必要なフォルダです。" & vbCrLf &
                          "このアップデータを右クリックして管理者権限で再起動してください。", vbOKOnly, "アップデートエラー")

                Else
                    If supressMSG = False Then MsgBox("アップデートに失敗しました。", vbOKOnly, "アップデートエラー")
                End If

                Return False
            End Try
        End If
        ' Reached only when neither folder variant exists or checking for them threw.
        Return False
    End Function
    ''' <summary>
    ''' The base path gets exactly one trailing separator, so that C:\App does not accept
    ''' C:\AppData\x; the comparison ignores case, as Windows paths do.
    ''' </summary>
    Private Function IsInsideFolder(baseFolder As String, targetPath As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim targetFull As String = Path.GetFullPath(targetPath)
        Return targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Derives key and IV from one Rfc2898DeriveBytes stream. With keySize 256 and blockSize 128,
    ''' the first 32 bytes form the key and the next 16 the IV, so the call order fixes which bytes
    ''' go where. Salt, encoding and iteration count must match those used to encrypt the package.
    ''' </summary>
    Private Sub GenerateKeyFromPassword(ByVal password As String, saltstr As String,
                                               ByVal enc As System.Text.Encoding, keySize As Integer,
                                               ByRef key As Byte(), ByVal blockSize As Integer, ByRef iv As Byte())
        Dim salt As Byte() = enc.GetBytes(saltstr)
        'Initialize a Rfc2898DeriveBytes object for key derivation.
        Dim deriveBytes As System.Security.Cryptography.Rfc2898DeriveBytes =
            New System.Security.Cryptography.Rfc2898DeriveBytes(password, salt)
        'iteration回数を指定する。1000以上を推奨
        deriveBytes.IterationCount = 999

        'パスワードから共有鍵を生成する
        key = deriveBytes.GetBytes(keySize \ 8)
        'パスワードから初期化ベクタを生成する
        iv = deriveBytes.GetBytes(blockSize \ 8)
    End Sub
    ''' <summary>
    ''' Only compares timestamps and never extracts anything. Returns -1 if the installed dates or
    ''' the package cannot be read, 1 after an online check, 2 when the embedded package was used,
    ''' and the default 0 if an unexpected exception reaches the outer catch.
    ''' </summary>
    Friend Function CheckUpdates(InstalledFolderPath As String, ByRef NewOne As Boolean, ByRef SuccessStr As String) As Integer
        Dim tmpInstalledFolderPath As String = InstalledFolderPath
        Dim Prosoftdate As DateTime
        Dim Nendate As DateTime
        Dim Viewdate As DateTime
        Dim NewFileStatus As Boolean = False
        Dim ProSoftWriteTime As DateTime
        Dim NenSoftWriteTime As DateTime
        Dim ViewSoftWriteTime As DateTime
        Dim BolNetwork As Boolean = NetworkInformation.NetworkInterface.GetIsNetworkAvailable
        SuccessStr = ""
        Try
            'ファイルの日付を確認
            Try
                ' A missing file does not throw here, so -1 comes only from exceptions such as an
                ' invalid path.
                ProSoftWriteTime = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, Prosoft))
            Catch ex As Exception
                Return -1
            End Try
            Try
                NenSoftWriteTime = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, NenSoft))
            Catch ex As Exception
                Return -1
            End Try
            Try
                If File.Exists(Path.Combine(tmpInstalledFolderPath, ViewSoft)) Then
                    ViewSoftWriteTime = File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, ViewSoft))
                End If

            Catch ex As Exception

            End Try
            ValueofProgress = 10
            Try
                Dim wktempstr As String = Path.Combine(Path.GetTempPath, VersionOfSoft & ".dezip")
                If File.Exists(wktempstr) Then File.Delete(wktempstr)
                If BolNetwork Then
                    Try
                        ValueofProgress = 30
                        DownloadFileSync(wktempstr).Wait()
                    Catch ex As Exception
                        NetBFailed = True
                        ' Clearing BolNetwork makes the summary say that updates could not be
                        ' confirmed rather than report the files as current.
                        BolNetwork = False
                    End Try
                End If
                If BolNetwork = False OrElse NetBFailed = True Then
                    ' Unlike silent DoUpdate, the check always falls back to the embedded package,
                    ' so it still reports against that copy when offline.
                    Dim wktw As New BinaryWriter(File.Open(wktempstr, FileMode.OpenOrCreate))
                    wktw.Write(My.Resources.idea2024)
                    wktw.Close()
                End If
                ValueofProgress = 70
                SAVEFILE_DECRYPT(wktempstr, File.ReadAllBytes(wktempstr), "DECRYPT_PASSWORD_PLACEHOLDER", "DECRYPT_SALT_PLACEHOLDER").Wait()
                ValueofProgress = 90
                Using zip As ZipArchive = ZipFile.OpenRead(wktempstr)
                    For Each data As ZipArchiveEntry In zip.Entries
                        If data.Name = Prosoft Then
                            ' If an entry is absent, its date stays DateTime.MinValue, and the
                            ' later comparison against the installed time is then False.
                            Prosoftdate = data.LastWriteTime.DateTime
                        ElseIf data.Name = NenSoft Then
                            Nendate = data.LastWriteTime.DateTime
                        ElseIf data.Name = ViewSoft Then
                            Viewdate = data.LastWriteTime.DateTime
                        Else
                            If File.Exists(Path.Combine(tmpInstalledFolderPath, data.FullName)) Then
                                ' Other files are compared in UTC; a file missing from the install
                                ' folder counts as an available update.
                                If File.GetLastWriteTimeUtc(Path.Combine(tmpInstalledFolderPath, data.FullName)) < data.LastWriteTime.UtcDateTime Then
                                    NewFileStatus = True
                                Else
                                    'ファイルが更新されていない。
                                End If
                            Else
                                NewFileStatus = True
                            End If

                        End If
                    Next
                End Using
                Try
                    File.Delete(wktempstr)
                Catch ex As Exception

                End Try
                'CFG.SafeWriteの更新対策
                If File.Exists(Path.Combine(tmpInstalledFolderPath, UpdaterEXE)) AndAlso
                        UpdaterDir <> tmpInstalledFolderPath Then
                    ' A newer running updater than the installed copy is reported as an "other"
                    ' update.
                    If File.GetLastWriteTime(UpdaterPath) > File.GetLastWriteTime(Path.Combine(tmpInstalledFolderPath, UpdaterEXE)) Then
                        NewFileStatus = True
                    End If

                End If

            Catch ex As Exception
                ' Any failure in download, decryption or zip reading ends the check with -1 and a
                ' failure message.
                ValueofProgress = 100
                SuccessStr = "アップデートのチェック" & ConSTRFailed
                Return -1
            End Try

            ' Example: an entry dated 2024-06-01 against an installed time of 2024-04-01 reports
            ' an available update with the entry's date in Japanese year-month-day form, and sets
            ' BolNewProAvailable.
            If Prosoftdate > ProSoftWriteTime Then
                SuccessStr = "本体プログラムの更新が可能です。" & vbCrLf &
                                Prosoftdate.ToString("yyyy年MM月dd日版") & vbCrLf & vbCrLf
                BolNewProAvailable = True
                NewOne = True
            Else
                ' When only the embedded package was checked, an equal date is reported as
                ' unconfirmed instead of up to date.
                If BolNetwork = False OrElse NetBFailed = True Then
                    SuccessStr &= "本体プログラムの更新は確認できませんでした。" & vbCrLf & vbCrLf
                Else
                    SuccessStr &= "本体プログラムは最新です。" & vbCrLf & vbCrLf
                End If
            End If
            If Nendate > NenSoftWriteTime Then
                SuccessStr &= "年間実績プログラムの更新が可能です。" & vbCrLf &
                                Nendate.ToString("yyyy年MM月dd日版") & vbCrLf & vbCrLf
                BolNewNenAvailable = True
                NewOne = True
            Else
                If BolNetwork = False OrElse NetBFailed = True Then
                    SuccessStr &= "年間実績プログラムの更新は確認できませんでした。" & vbCrLf & vbCrLf
                Else
                    SuccessStr &= "年間実績プログラムは最新です。" & vbCrLf & vbCrLf
                End If
            End If
            ' ViewSoft counts only if it is already installed, matching DoUpdate, which never
            ' installs it fresh.
            If NewFileStatus = True OrElse
                (File.Exists(Path.Combine(tmpInstalledFolderPath, ViewSoft)) AndAlso Viewdate > ViewSoftWriteTime) Then
                SuccessStr &= "その他の更新が可能です。" & vbCrLf & vbCrLf
                BolNewOthersAvailable = True
                NewOne = True
            End If
            ValueofProgress = 100
            ' The return code tells the caller whether the result reflects the online package (1)
            ' or the embedded one (2).
            If BolNetwork = False OrElse NetBFailed = True Then
                Return 2
            Else
                Return 1
            End If

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Restarts this executable through the "runas" verb, which asks for elevation. If
    ''' Process.Start throws, for example because elevation is declined, the current process keeps
    ''' running.
    ''' </summary>
    Friend Sub RunasAd()
        '管理者権限で再起動
        Try
            Dim arg As New System.Diagnostics.ProcessStartInfo()
            arg.Verb = "runas"
            If BolRebootApps Then
                arg.Arguments = "Reboot"
            End If
            'runas で起動するプログラムのパス
            arg.FileName =
                 System.Reflection.Assembly.GetExecutingAssembly().Location
            ' Flags must be saved before the new process starts, because that process reads them
            ' at startup via GetSettingsReboot.
            SaveSettingsReboot()

            Process.Start(arg)
        Catch ex As Exception
            Return
        End Try

        ' Exits only after the elevated instance was launched, so the two instances do not both
        ' keep working.
        Application.Exit()

    End Sub
    Friend Sub SaveSettingsReboot()
        ' Only writes "1"; the stored flags stay set until ResetSettingsReboot writes "0".
        If BolRebootPro Then SaveSetting(ConRegName, "Boot", "ActionPro", "1")
        If BolRebootNen Then SaveSetting(ConRegName, "Boot", "ActionNen", "1")
    End Sub
    Friend Sub GetSettingsReboot()
        ' Missing values default to "0"; any stored value above zero restores the flag.
        BolRebootPro = CInt(GetSetting(ConRegName, "Boot", "ActionPro", "0")) > 0
        BolRebootNen = CInt(GetSetting(ConRegName, "Boot", "ActionNen", "0")) > 0
    End Sub
    Friend Sub ResetSettingsReboot()
        SaveSetting(ConRegName, "Boot", "ActionPro", "0")
        SaveSetting(ConRegName, "Boot", "ActionNen", "0")
    End Sub
    Friend Sub Log(message As String)
        ' Appends a time-stamped line to a log in the temp folder, replacing CRLF with a space so
        ' that each message stays on one line.
        File.AppendAllText(Path.Combine(Path.GetTempPath, VersionOfSoft & ".log"), Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & message.Replace(vbCrLf, " ") & vbCrLf)
    End Sub

    ''' <summary>
    ''' Contains no Await, so it runs to completion synchronously and the caller's Wait returns at
    ''' once. The input file is overwritten with the decrypted bytes.
    ''' </summary>
    Public Async Function SAVEFILE_DECRYPT(Filelocationpath As String, writebytes As Byte(), password_str As String, salt_str As String) As Task
        Dim key As Byte() = Nothing
        Dim iv As Byte() = Nothing
        GenerateKeyFromPassword(password_str, salt_str, System.Text.Encoding.UTF8, 256,
                         key, 128, iv)
        'AES暗号化サービスプロバイダSet the key and initialization vector.
        Dim aes As New System.Security.Cryptography.AesManaged()
        Using (aes)
            ' Padding, key size and block size must match the settings used to encrypt the
            ' package, or the final block cannot be unpadded.
            aes.Padding = PaddingMode.PKCS7
            aes.KeySize = 256
            aes.BlockSize = 128
            'Create a decrytor to perform the stream transform.
            Dim decryptor As System.Security.Cryptography.ICryptoTransform = aes.CreateDecryptor(key, iv)
            Using (decryptor)
                'Create the streams used for decryption.
                Using ms As System.IO.MemoryStream = New System.IO.MemoryStream
                    Using cs As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(ms, decryptor, System.Security.Cryptography.CryptoStreamMode.Write)
                        Try
                            ' Ciphertext is pushed through the decrypting stream into the memory
                            ' stream. Disposing cs at End Using flushes the final padded block,
                            ' which is why ToArray is called only afterwards.
                            cs.Write(writebytes, 0, writebytes.Length)

                        Catch ex As System.Exception
                        End Try
                    End Using
                    writebytes = ms.ToArray()
                End Using
            End Using
        End Using
        GC.Collect()
        If Not File.Exists(Filelocationpath) Then
            File.Create(Filelocationpath).Close()
        End If

        ' Overwrites the encrypted package with plaintext at the same path that the callers then
        ' open as a zip.
        File.WriteAllBytes(Filelocationpath, writebytes)
    End Function

    ''' <summary>
    ''' Makes up to five download attempts into wktempstr and reports the outcome only through
    ''' NetBFailed; every exception is caught here, so callers never see one.
    ''' </summary>
    Friend Async Function DownloadFileSync(wktempstr As String) As Task
        Try

            Dim wc As System.Net.WebClient = New System.Net.WebClient
            ' Setting Proxy to Nothing makes requests go directly, bypassing any configured system
            ' proxy.
            wc.Proxy = Nothing

            ' Changes the protocol for the whole process, not just this client.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim j As Integer = 0
            While j < 5
                Try


                    Using stream As New IO.FileStream(wktempstr, IO.FileMode.OpenOrCreate)
                        ' The whole package is downloaded into memory and then copied into the
                        ' file.
                        Dim wktemp As IO.MemoryStream = New IO.MemoryStream(wc.DownloadData(New Uri(UpdateURL)))
                        wktemp.CopyTo(stream)
                        wktemp.Flush()
                        stream.Close()
                    End Using
                    NetBFailed = False
                    Exit While
                Catch ex As Exception

                    ' Trace: the first failure with this HResult switches to TLS 1.1 and sets j to
                    ' 1; a second failure with it stops retrying. Other errors wait a random 0–1 s
                    ' and retry, until j reaches 5.
                    If j < 1 AndAlso ex.HResult = -2146233079 Then
                        'エラー時はTLS1.1で再挑戦
                        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11
                        j += 1
                    ElseIf ex.HResult = -2146233079 Then
                        NetBFailed = True
                        Exit While
                    Else
                        ' Rnd() lies in [0, 1), so the pause is under one second.
                        Threading.Thread.Sleep(Rnd() * 1000)
                        j += 1
                        NetBFailed = True

                    End If

                End Try

            End While
            wc.Dispose()

        Catch exbase As Exception
            ' Covers failures around the retry loop itself, such as creating the client.
            NetBFailed = True

        End Try

    End Function


End Module
