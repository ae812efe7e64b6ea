''' <summary>
''' A window that checks a chosen folder for updates and then applies them. Loading fills in the
''' title, the folder box from UpdaterDir and the button captions, and the title is marked when the
''' process runs as administrator. Once shown, the window clicks its own check button, so every
''' start begins with a check. The check copies the folder text, runs CheckUpdates on a pool thread,
''' and every 100 ms until it ends copies the shared ValueofProgress into the progress bar. When the
''' check finishes, the status box gets STRUpdateStatus and the update button is enabled from
''' NewOne. The update runs DoUpdate on the UI thread and may restart the programs named by Prosoft
''' and NenSoft, ignoring failures to start them. It then resets the restart settings and leaves the
''' update button disabled until the next check.
''' </summary>
Public Class MainWindow
    Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "IdeaAI" & VersionNendo & " " & ConSTRUpdate
        If New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(
            System.Security.Principal.WindowsBuiltInRole.Administrator) Then Text &= " (" & ConSTRAdmin & ")"
        TextBoxFolder.Text = UpdaterDir
        ButtonFolder.Text = ConSTRFolder
        ButtonUpdate.Text = ConSTRUpdate
    End Sub

    Private Sub MainWindow_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ButtonCheck.PerformClick()
    End Sub

    Private Sub ButtonFolder_Click(sender As Object, e As EventArgs) Handles ButtonFolder.Click
        Using dialog As New FolderBrowserDialog With {.SelectedPath = TextBoxFolder.Text}
            If dialog.ShowDialog(Me) = DialogResult.OK Then TextBoxFolder.Text = dialog.SelectedPath
        End Using
    End Sub

    Private Async Sub ButtonCheck_Click(sender As Object, e As EventArgs) Handles ButtonCheck.Click
        Dim NewOne As Boolean = False
        Dim folder As String = TextBoxFolder.Text
        ButtonCheck.Enabled = False
        ButtonUpdate.Enabled = False
        ValueofProgress = 0
        Dim checking As Task(Of Integer) = Task.Run(Function() CheckUpdates(folder, NewOne, STRUpdateStatus))
        Do Until checking.IsCompleted
            ProgressBar1.Value = ValueofProgress
            Await Task.Delay(100)
        Loop
        ProgressBar1.Value = ValueofProgress
        TextBoxStatus.Text = STRUpdateStatus
        ButtonUpdate.Enabled = NewOne
        ButtonCheck.Enabled = True
    End Sub

    Private Sub ButtonUpdate_Click(sender As Object, e As EventArgs) Handles ButtonUpdate.Click
        Dim NewOne As Boolean = False
        Dim SuccessStr As String = ""
        If DoUpdate(TextBoxFolder.Text, NewOne, SuccessStr) Then
            TextBoxStatus.Text = SuccessStr
            If BolRebootApps Then
                Try
                    If BolRebootPro Then Process.Start(IO.Path.Combine(TextBoxFolder.Text, Prosoft))
                    If BolRebootNen Then Process.Start(IO.Path.Combine(TextBoxFolder.Text, NenSoft))
                Catch ex As Exception

                End Try
                ResetSettingsReboot()
            End If
        Else
            TextBoxStatus.Text = SuccessStr & LogTexts
        End If
        ButtonUpdate.Enabled = False
    End Sub
End Class
