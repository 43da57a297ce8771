Partial Public Class FormOptions
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents LabelDays As System.Windows.Forms.Label
    Friend WithEvents CheckedListDays As System.Windows.Forms.CheckedListBox
    Friend WithEvents LabelTime As System.Windows.Forms.Label
    Friend WithEvents TextTime As System.Windows.Forms.TextBox
    Friend WithEvents LabelFolder As System.Windows.Forms.Label
    Friend WithEvents TextFolder As System.Windows.Forms.TextBox
    Friend WithEvents ButtonBrowse As System.Windows.Forms.Button
    Friend WithEvents LabelServer As System.Windows.Forms.Label
    Friend WithEvents TextServer As System.Windows.Forms.TextBox
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.LabelDays = New System.Windows.Forms.Label
        Me.CheckedListDays = New System.Windows.Forms.CheckedListBox
        Me.LabelTime = New System.Windows.Forms.Label
        Me.TextTime = New System.Windows.Forms.TextBox
        Me.LabelFolder = New System.Windows.Forms.Label
        Me.TextFolder = New System.Windows.Forms.TextBox
        Me.ButtonBrowse = New System.Windows.Forms.Button
        Me.LabelServer = New System.Windows.Forms.Label
        Me.TextServer = New System.Windows.Forms.TextBox
        Me.ButtonOK = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'LabelDays
        '
        Me.LabelDays.Location = New System.Drawing.Point(12, 12)
        Me.LabelDays.Name = "LabelDays"
        Me.LabelDays.Size = New System.Drawing.Size(120, 16)
        Me.LabelDays.Text = "Backup days:"
        '
        'CheckedListDays
        '
        Me.CheckedListDays.CheckOnClick = True
        Me.CheckedListDays.Location = New System.Drawing.Point(12, 30)
        Me.CheckedListDays.Name = "CheckedListDays"
        Me.CheckedListDays.Size = New System.Drawing.Size(120, 109)
        Me.CheckedListDays.TabIndex = 0
        '
        'LabelTime
        '
        Me.LabelTime.Location = New System.Drawing.Point(148, 12)
        Me.LabelTime.Name = "LabelTime"
        Me.LabelTime.Size = New System.Drawing.Size(150, 16)
        Me.LabelTime.Text = "Backup time (HH:MM:SS):"
        '
        'TextTime
        '
        Me.TextTime.Location = New System.Drawing.Point(148, 30)
        Me.TextTime.Name = "TextTime"
        Me.TextTime.Size = New System.Drawing.Size(80, 20)
        Me.TextTime.TabIndex = 1
        '
        'LabelFolder
        '
        Me.LabelFolder.Location = New System.Drawing.Point(148, 60)
        Me.LabelFolder.Name = "LabelFolder"
        Me.LabelFolder.Size = New System.Drawing.Size(150, 16)
        Me.LabelFolder.Text = "Backup folder:"
        '
        'TextFolder
        '
        Me.TextFolder.Location = New System.Drawing.Point(148, 78)
        Me.TextFolder.Name = "TextFolder"
        Me.TextFolder.Size = New System.Drawing.Size(220, 20)
        Me.TextFolder.TabIndex = 2
        '
        'ButtonBrowse
        '
        Me.ButtonBrowse.Location = New System.Drawing.Point(372, 77)
        Me.ButtonBrowse.Name = "ButtonBrowse"
        Me.ButtonBrowse.Size = New System.Drawing.Size(28, 22)
        Me.ButtonBrowse.TabIndex = 3
        Me.ButtonBrowse.Text = "..."
        '
        'LabelServer
        '
        Me.LabelServer.Location = New System.Drawing.Point(148, 106)
        Me.LabelServer.Name = "LabelServer"
        Me.LabelServer.Size = New System.Drawing.Size(150, 16)
        Me.LabelServer.Text = "SQL server:"
        '
        'TextServer
        '
        Me.TextServer.Location = New System.Drawing.Point(148, 124)
        Me.TextServer.Name = "TextServer"
        Me.TextServer.Size = New System.Drawing.Size(252, 20)
        Me.TextServer.TabIndex = 4
        '
        'ButtonOK
        '
        Me.ButtonOK.Location = New System.Drawing.Point(244, 156)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 5
        Me.ButtonOK.Text = "&OK"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Location = New System.Drawing.Point(325, 156)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 6
        Me.ButtonCancel.Text = "&Cancel"
        '
        'FormOptions
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(414, 191)
        Me.Controls.Add(Me.LabelDays)
        Me.Controls.Add(Me.CheckedListDays)
        Me.Controls.Add(Me.LabelTime)
        Me.Controls.Add(Me.TextTime)
        Me.Controls.Add(Me.LabelFolder)
        Me.Controls.Add(Me.TextFolder)
        Me.Controls.Add(Me.ButtonBrowse)
        Me.Controls.Add(Me.LabelServer)
        Me.Controls.Add(Me.TextServer)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.ButtonCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormOptions"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Scheduler"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
