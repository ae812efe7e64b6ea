<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MainWindow
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TextBoxFolder = New System.Windows.Forms.TextBox()
        Me.ButtonFolder = New System.Windows.Forms.Button()
        Me.TextBoxStatus = New System.Windows.Forms.TextBox()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.ButtonCheck = New System.Windows.Forms.Button()
        Me.ButtonUpdate = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TextBoxFolder
        '
        Me.TextBoxFolder.Location = New System.Drawing.Point(12, 12)
        Me.TextBoxFolder.Name = "TextBoxFolder"
        Me.TextBoxFolder.Size = New System.Drawing.Size(360, 23)
        Me.TextBoxFolder.TabIndex = 0
        '
        'ButtonFolder
        '
        Me.ButtonFolder.Location = New System.Drawing.Point(378, 11)
        Me.ButtonFolder.Name = "ButtonFolder"
        Me.ButtonFolder.Size = New System.Drawing.Size(90, 25)
        Me.ButtonFolder.TabIndex = 1
        '
        'TextBoxStatus
        '
        Me.TextBoxStatus.Location = New System.Drawing.Point(12, 45)
        Me.TextBoxStatus.Multiline = True
        Me.TextBoxStatus.Name = "TextBoxStatus"
        Me.TextBoxStatus.ReadOnly = True
        Me.TextBoxStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxStatus.Size = New System.Drawing.Size(456, 180)
        Me.TextBoxStatus.TabIndex = 2
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 235)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(456, 20)
        Me.ProgressBar1.TabIndex = 3
        '
        'ButtonCheck
        '
        Me.ButtonCheck.Location = New System.Drawing.Point(282, 265)
        Me.ButtonCheck.Name = "ButtonCheck"
        Me.ButtonCheck.Size = New System.Drawing.Size(90, 28)
        Me.ButtonCheck.TabIndex = 4
        Me.ButtonCheck.Text = "確認"
        '
        'ButtonUpdate
        '
        Me.ButtonUpdate.Enabled = False
        Me.ButtonUpdate.Location = New System.Drawing.Point(378, 265)
        Me.ButtonUpdate.Name = "ButtonUpdate"
        Me.ButtonUpdate.Size = New System.Drawing.Size(90, 28)
        Me.ButtonUpdate.TabIndex = 5
        '
        'MainWindow
        '
        Me.ClientSize = New System.Drawing.Size(480, 305)
        Me.Controls.Add(Me.TextBoxFolder)
        Me.Controls.Add(Me.ButtonFolder)
        Me.Controls.Add(Me.TextBoxStatus)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.ButtonCheck)
        Me.Controls.Add(Me.ButtonUpdate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "MainWindow"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextBoxFolder As System.Windows.Forms.TextBox
    Friend WithEvents ButtonFolder As System.Windows.Forms.Button
    Friend WithEvents TextBoxStatus As System.Windows.Forms.TextBox
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents ButtonCheck As System.Windows.Forms.Button
    Friend WithEvents ButtonUpdate As System.Windows.Forms.Button
End Class
