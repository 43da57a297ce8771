Option Explicit On

''' <summary>
''' Scheduler dialog. settings is a copy of Main.m_Settings; the user edits the backup days, the
''' time (HH:MM:SS), the backup folder and the SQL server. OK writes the edits into settings and
''' returns DialogResult.OK; the caller copies and saves what changed. The values are not checked
''' here: ReadSettings checks them when they are read back.
''' </summary>
Public Class FormOptions

    Public settings As New BackupSettings

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        settings.sSettingsName = Main.m_Settings.sSettingsName
        settings.sBackupDays = Main.m_Settings.sBackupDays
        settings.sBackupTime = Main.m_Settings.sBackupTime
        settings.sBackupFolder = Main.m_Settings.sBackupFolder
        settings.sSQLServer = Main.m_Settings.sSQLServer
    End Sub

    Private Sub FormOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterToParent()
        Dim sDays() As String = settings.sBackupDays.Split(";"c)
        For i As Integer = 0 To settings.sDayTokens.Length - 1
            Dim bChecked As Boolean = False
            For Each sDay As String In sDays
                If sDay.Trim().ToUpper() = settings.sDayTokens(i).ToUpper() Then bChecked = True
            Next
            CheckedListDays.Items.Add(settings.sDayTokens(i), bChecked)
        Next
        TextTime.Text = settings.sBackupTime
        TextFolder.Text = settings.sBackupFolder
        TextServer.Text = settings.sSQLServer
    End Sub

    Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
        Dim dlg As New FolderBrowserDialog
        dlg.SelectedPath = TextFolder.Text
        If dlg.ShowDialog() = DialogResult.OK Then
            TextFolder.Text = dlg.SelectedPath
        End If
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Dim sDays As String = ""
        For Each sDay As String In CheckedListDays.CheckedItems
            sDays += IIf(sDays = "", "", ";") + sDay
        Next
        settings.sBackupDays = sDays
        settings.sBackupTime = TextTime.Text.Trim()
        settings.sBackupFolder = TextFolder.Text.Trim()
        settings.sSQLServer = TextServer.Text.Trim()
        DialogResult = DialogResult.OK
    End Sub
End Class
