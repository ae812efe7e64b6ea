Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' One class, so that the tests take turns with Module1's shared fields and its temp package file.
Public Class UpdaterTests
    ''' <summary>
    ''' Fixed write time given to every package file. The check reports it as the version line that
    ''' CheckFindsNewerMainProgram asserts, and local files are dated relative to it to make them
    ''' older or newer.
    ''' </summary>
    Private ReadOnly PackageTime As New DateTime(2026, 12, 1, 10, 0, 0)

    Private Shared Function NewFolder() As String
        ' Each call makes a fresh randomly named folder under the temp path and returns its full
        ' path, so tests never share install folders.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Path.GetRandomFileName())).FullName
    End Function

    Private Shared Sub Put(folder As String, name As String, text As String, time As DateTime)
        File.WriteAllText(Path.Combine(folder, name), text)
        ' Set after writing, since writing stamps the current time. The tests depend on write
        ' times to make files newer or older than the package's.
        File.SetLastWriteTime(Path.Combine(folder, name), time)
    End Sub

    ' The stand-in server's package holds a newer Prosoft, NenSoft, readme.txt and help.txt; install holds an older Prosoft.
    Private Function Serve(install As String) As IDisposable
        Dim package As String = NewFolder()
        For Each name As String In {Prosoft, NenSoft, "readme.txt", "help.txt"}
            Put(package, name, "new", PackageTime)
        Next
        Put(install, Prosoft, "old", PackageTime.AddYears(-1))
        ' Every test serves on this one port through the shared UpdateURL field, so the tests must
        ' run one at a time. Disposing the returned listener stops it, and its worker thread then
        ' leaves its loop quietly.
        UpdateURL = "http://127.0.0.1:18452/ai2024/idea2024.dezip"
        Return UpdateServer.UpdateServer.Serve(package, "http://127.0.0.1:18452/")
    End Function

    ' The window as the updater started from install shows it: its first check, then a click on the update button.
    Private Shared Function CheckAndUpdateInWindow(install As String) As String()
        ' Must be set before the window is built, because Load copies UpdaterDir into the folder
        ' box.
        UpdaterDir = install
        ' Lets the Await in ButtonCheck_Click resume on this thread. With no message loop running,
        ' that happens only when DoEvents below pumps messages.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Using window As New MainWindow()
            window.Show()
            Dim deadline As DateTime = Now.AddSeconds(60)
            ' Both conditions hold only after the check started by Shown has finished. The
            ' deadline keeps a stalled check from hanging the test for more than 60 seconds.
            Do Until (window.TextBoxStatus.Text <> "" AndAlso window.ButtonCheck.Enabled) OrElse Now > deadline
                Application.DoEvents()
                Thread.Sleep(10)
            Loop
            Dim checkText As String = window.TextBoxStatus.Text
            ' DoUpdate runs synchronously inside the click, so the status text read next is
            ' already final.
            window.ButtonUpdate.PerformClick()
            Return {checkText, window.TextBoxStatus.Text}
        End Using
    End Function

    <Fact>
    Public Sub SilentRunUpdatesItsFolderAndEndsWithoutWindow()
        Dim install As String = NewFolder()
        Using Serve(install)
            ' The test assembly is copied in under UpdaterEXE and run under mono with the Silent
            ' argument.
            File.Copy(GetType(MainWindow).Assembly.Location, Path.Combine(install, UpdaterEXE))
            Dim start As New ProcessStartInfo("mono", """" & Path.Combine(install, UpdaterEXE) & """ Silent") With {.UseShellExecute = False}
            ' The child process cannot see this process's shared fields, so the URL reaches it
            ' through UPDATE_URL. Removing DISPLAY leaves it no screen to open a window on.
            start.EnvironmentVariables("UPDATE_URL") = UpdateURL
            start.EnvironmentVariables.Remove("DISPLAY")
            Using updater As Process = Process.Start(start)
                Assert.True(updater.WaitForExit(60000))
                Assert.Equal(0, updater.ExitCode)
            End Using
        End Using
        Assert.Equal("new", File.ReadAllText(Path.Combine(install, Prosoft)))
    End Sub

    <Fact>
    Public Sub CheckFallsBackToBundledPackageWhenServerIsDown()
        ' Nothing listens on this port, so the download fails.
        UpdateURL = "http://127.0.0.1:18453/ai2024/idea2024.dezip"
        ' A longer package file, as an update that failed leaves it in the temp folder.
        File.WriteAllBytes(Path.Combine(Path.GetTempPath, VersionOfSoft & ".dezip"), New Byte(99) {})
        Dim NewOne As Boolean = False
        Dim text As String = ""
        Assert.Equal(2, CheckUpdates(NewFolder(), NewOne, text))
        Assert.Contains("本体プログラムの更新は確認できませんでした。", text)
        Assert.Contains("年間実績プログラムの更新は確認できませんでした。", text)
    End Sub

    <Fact>
    Public Sub CheckFindsNewerMainProgram()
        Dim install As String = NewFolder()
        Using Serve(install)
            ' NenSoft carries the package's own time, so only Prosoft, a year older, counts as
            ' updatable. The result is 1, with a report that the year program is current.
            Put(install, NenSoft, "nen", PackageTime)
            ' Cleared first because the field is shared and an earlier test may have left it True.
            BolNewProAvailable = False
            Dim NewOne As Boolean = False
            Dim text As String = ""
            Assert.Equal(1, CheckUpdates(install, NewOne, text))
            Assert.True(NewOne AndAlso BolNewProAvailable)
            Assert.Contains("本体プログラムの更新が可能です。" & vbCrLf & "2026年12月01日版", text)
            Assert.Contains("年間実績プログラムは最新です。", text)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateWritesWhatIsNewerAndKeepsNewerLocalFiles()
        Dim install As String = NewFolder()
        Using Serve(install)
            ' One day newer than the package, so the update must keep the local text.
            Put(install, "readme.txt", "local", PackageTime.AddDays(1))
            Dim NewOne As Boolean = False
            Dim text As String = ""
            Assert.True(DoUpdate(install, NewOne, text, True))
            Assert.True(NewOne)
            Assert.Contains("本体プログラムの更新が完了しました。", text)
            Assert.Equal("new", File.ReadAllText(Path.Combine(install, Prosoft)))
            Assert.Equal("new", File.ReadAllText(Path.Combine(install, "help.txt")))
            Assert.Equal("local", File.ReadAllText(Path.Combine(install, "readme.txt")))
            Dim again As Boolean = False
            ' After the update nothing in the package is newer, so a second check still returns 1
            ' but leaves the flag False.
            Assert.Equal(1, CheckUpdates(install, again, text))
            Assert.False(again)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateRefusesEscapingEntriesBrokenDownloadsAndMissingFolders()
        Dim install As String = NewFolder()
        Dim NewOne As Boolean = False
        Dim text As String = ""
        ' Names a file beside the install folder, one level up. The later File.Exists checks the
        ' spot the entry would reach if extracted as written.
        Dim escaping As String = "../" & Path.GetFileName(install) & ".txt"
        Using zipped As New MemoryStream()
            Using zip As New ZipArchive(zipped, ZipArchiveMode.Create, True)
                Using writer As New StreamWriter(zip.CreateEntry(escaping).Open())
                    writer.Write("out")
                End Using
            End Using
            ' Encrypted the same way the served package is, so the update reads it as a real
            ' download.
            File.WriteAllBytes(Path.Combine(install, "package"), UpdateServer.UpdateServer.Encrypt(zipped.ToArray()))
        End Using
        ' A file URI lets the download read the package from disk, with no server needed.
        UpdateURL = New Uri(Path.Combine(install, "package")).AbsoluteUri
        Assert.True(DoUpdate(install, NewOne, text, True))
        Assert.False(File.Exists(Path.Combine(install, escaping)))

        ' Five bytes cannot be a whole cipher block, so the check fails with -1 and its failure
        ' text.
        File.WriteAllBytes(Path.Combine(install, "package"), {1, 2, 3, 4, 5})
        Assert.Equal(-1, CheckUpdates(install, NewOne, text))
        Assert.Equal("アップデートのチェックに失敗しました。", text)

        Assert.False(DoUpdate(Path.Combine(install, "missing"), NewOne, text, True))
    End Sub

    <Fact>
    Public Sub WindowChecksThenUpdates()
        Dim install As String = NewFolder()
        Using Serve(install)
            Dim texts As String() = CheckAndUpdateInWindow(install)
            Assert.Contains("本体プログラムの更新が可能です。", texts(0))
            Assert.Contains("本体プログラムの更新が完了しました。", texts(1))
        End Using
        Assert.Equal("new", File.ReadAllText(Path.Combine(install, Prosoft)))
    End Sub

    <Fact>
    Public Sub RebootUpdateFromWindowClearsRestartFlags()
        Dim install As String = NewFolder()
        ' The restart flag is saved before BolRebootApps is set, so the update must clear what was
        ' stored.
        BolRebootPro = True
        SaveSettingsReboot()
        BolRebootApps = True
        Using Serve(install)
            Assert.Contains("本体プログラムの更新が完了しました。", CheckAndUpdateInWindow(install)(1))
        End Using
        ' Cleared so that later tests do not try restarts. Reloading the settings then shows
        ' whether the update reset both saved flags.
        BolRebootApps = False
        GetSettingsReboot()
        Assert.False(BolRebootPro OrElse BolRebootNen)
    End Sub
End Class
