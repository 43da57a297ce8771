Imports System.IO
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports PSBGui

' PSBGui.exe (with App.dll and the Pabo.MozBar stand-in): start and status, Scheduler,
' Backup Now against the SQL Server stand-in, log/help/about/refresh/close.
Public Class PSBGuiTests

    ''' <summary>
    ''' One temporary folder per test class load, shared by every test here; each Setup call writes
    ''' into it again, so config, report and log files from an earlier test can remain unless Setup
    ''' deletes or overwrites them.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "psbgui" & Guid.NewGuid().ToString("N"))

    ' Fresh settings in a config file of their own, a report file and a log, as Main sets them.
    Private Shared Function Setup(ByVal server As String, ByVal report As String) As BackupSettings
        ' Deleting the config first means the settings come only from what is assigned here and
        ' from ReadSettings, not from an earlier test's saved file. The folder and server are
        ' assigned before ReadSettings, and the tests later rely on these values. Main.m_Settings
        ' is replaced so that FormMain works on this object. The log path is set through
        ' reflection on the Utilities type in App, so the "Wrong time string" line checked later
        ' lands in Dir.
        Directory.CreateDirectory(Dir)
        Dim s As New BackupSettings()
        s.sSettingsName = Path.Combine(Dir, "PSBSrv.exe.config")
        File.Delete(s.sSettingsName)
        s.sBackupFolder = Path.Combine(Dir, "backup")
        Directory.CreateDirectory(s.sBackupFolder)
        s.sSQLServer = server
        s.ReadSettings(False, False)
        Main.m_Settings = s
        Main.sReportName = Path.Combine(Dir, "psbgui.rpt")
        If report IsNot Nothing Then File.WriteAllText(Main.sReportName, report)
        Type.GetType("Utilities, App").GetMethod("LogPath").Invoke(Nothing, New Object() {Path.Combine(Dir, "psbgui.log")})
        Return s
    End Function

    ' Runs action on the first idle moment in which a form of type T is open (i.e. inside its modal loop).
    Private Shared Sub WhenOpen(Of T As Form)(ByVal action As Action(Of T))
        ' h starts as Nothing so the lambda can refer to itself and unhook. It is removed before
        ' action runs, so the action fires only once, even if action opens another modal loop that
        ' raises Idle again. It must be registered before the call that opens the dialog, because
        ' ShowDialog blocks and Idle is raised only from inside its loop.
        Dim h As EventHandler = Nothing
        h = Sub(o, e)
                For Each f As Form In Application.OpenForms
                    If TypeOf f Is T Then
                        RemoveHandler Application.Idle, h
                        action(CType(f, T))
                        Return
                    End If
                Next
            End Sub
        AddHandler Application.Idle, h
    End Sub

    ''' <summary>
    ''' Reads a control by property name, public or not, because VB exposes WithEvents controls as
    ''' properties. An unknown name makes GetProperty return Nothing and the call throw.
    ''' </summary>
    Private Shared Function Ctl(ByVal f As Object, ByVal name As String) As Object
        Return f.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(f, Nothing)
    End Function

    ''' <summary>
    ''' Calls the protected Control.OnClick on the pane item, so the item's Click handlers run
    ''' synchronously, as on a user click. In these tests index 1 is Backup Now, 2 is the log and 3
    ''' is help.
    ''' </summary>
    Private Shared Sub ClickItem(ByVal f As FormMain, ByVal index As Integer)
        Dim item As Pabo.MozBar.MozItem = CType(Ctl(f, "MozPane1"), Pabo.MozBar.MozPane).Items(index)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(item, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Polls for up to 10 seconds, pumping messages so the form keeps working. It then returns a
    ''' last check of done, so a condition met right at the deadline still passes.
    ''' </summary>
    Private Shared Function WaitFor(ByVal done As Func(Of Boolean)) As Boolean
        Dim t As DateTime = Now.AddSeconds(10)
        While Not done() AndAlso Now < t
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        End While
        Return done()
    End Function

    <Fact>
    Public Sub StartShowsTheBarAndTheReportStatusAndAsksForTheServerFirst()
        ' Server "@" makes the form open the options dialog during Show. The three report lines
        ' map to three list rows. The [!] row gets image index 1, and the second column holds the
        ' timestamp without its brackets.
        Setup("@", "[12/15/2026 10:00:00] [i] Ralvavan backup 1.0 started" & vbCrLf &
                   "[12/15/2026 10:00:01] [!] Backup: KILL: Session 53 was killed" & vbCrLf &
                   "[12/15/2026 10:00:02] [i] Backup succesfully completed" & vbCrLf)
        Dim asked As Boolean = False
        WhenOpen(Of FormOptions)(Sub(d)
                                     asked = True
                                     d.Close()
                                 End Sub)
        Dim f As New FormMain()
        f.Show()
        ' asked is already True here because the dialog ran modally inside Show.
        Assert.True(asked)
        Dim pane As Pabo.MozBar.MozPane = CType(Ctl(f, "MozPane1"), Pabo.MozBar.MozPane)
        Assert.Equal("Scheduler", pane.Items(0).Text)
        Assert.False(pane.Items(4).Visible)
        Dim list As ListView = CType(Ctl(f, "ListView1"), ListView)
        Assert.Equal(3, list.Items.Count)
        Assert.Equal(1, list.Items(1).ImageIndex)
        Assert.Equal("12/15/2026 10:00:02", list.Items(2).SubItems(1).Text)
        ' The last report line is a success, so PictureBox1 shows. Elsewhere, an error shows
        ' PictureBox2 and an empty report shows PictureBox3.
        Assert.True(CType(Ctl(f, "PictureBox1"), PictureBox).Visible)
        Assert.False(CType(Ctl(f, "PictureBox3"), PictureBox).Visible)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SchedulerSavesOnlyWhatChangedAndAWrongTimeIsReported()
        Dim s As BackupSettings = Setup("(local)", Nothing)
        WhenOpen(Of FormOptions)(Sub(d)
                                     Dim days As CheckedListBox = CType(Ctl(d, "CheckedListDays"), CheckedListBox)
                                     ' Sunday is already checked, so ticking index 1 gives
                                     ' "Sunday;Monday". The invalid time is saved as typed; it is
                                     ' reported only when read back.
                                     days.SetItemChecked(1, True)
                                     CType(Ctl(d, "TextTime"), TextBox).Text = "25:99:00"
                                     CType(Ctl(d, "TextServer"), TextBox).Text = "(local)\SQLExpress"
                                     CType(Ctl(d, "ButtonOK"), Button).PerformClick()
                                 End Sub)
        Dim f As New FormMain()
        f.browOptionsClick()
        Dim saved As String = File.ReadAllText(s.sSettingsName)
        Assert.Contains("key=""Backup.BackupDays"" value=""Sunday;Monday""", saved)
        Assert.Contains("key=""Backup.BackupTime"" value=""25:99:00""", saved)
        Assert.Contains("key=""Backup.SQLServer"" value=""(local)\SQLExpress""", saved)

        ' The server is changed behind the dialog's back, and OK is pressed with nothing edited.
        ' "elsewhere" survives, which shows that unchanged values are not written over.
        File.WriteAllText(s.sSettingsName, saved.Replace("(local)\SQLExpress", "elsewhere"))
        WhenOpen(Of FormOptions)(Sub(d) CType(Ctl(d, "ButtonOK"), Button).PerformClick())
        f.browOptionsClick()
        Assert.Contains("elsewhere", File.ReadAllText(s.sSettingsName))

        ' Reading still returns True and keeps the bad time string; it only logs the error.
        Assert.True(s.ReadSettings(True, False))
        Assert.Equal("25:99:00", s.sBackupTime)
        Assert.Contains("*** Wrong time string: 25:99:00", File.ReadAllText(Path.Combine(Dir, "psbgui.log")))

        ' settings saved into a file whose appSettings has no entry yet
        File.WriteAllText(s.sSettingsName, "<configuration><appSettings /></configuration>")
        ' SaveSettings must add keys that are missing from appSettings, not just update existing
        ' ones.
        s.SaveSettings()
        Assert.Contains("key=""Backup.BackupTime"" value=""25:99:00""", File.ReadAllText(s.sSettingsName))
        f.Dispose()
    End Sub

    ' One pcsec database in the test's own SQL Server stand-in (port 14332, own data folder).
    Private Shared Sub MakeDatabase()
        ' Creates one database whose name starts with pcsec and holds a single row of 41, so the
        ' contents can be checked after a cancelled backup.
        Dim c As SqlConnection = SqlStandIn.Open(14332)
        Assert.Equal(Global.System.Data.ConnectionState.Open, c.State)
        For Each q As String In New String() {"create database pcsec41", "use pcsec41", "create table T (a int)", "insert into T values (41)"}
            Dim cmd As New SqlCommand(q, c)
            cmd.ExecuteNonQuery()
        Next
        c.Close()
    End Sub

    <Fact>
    Public Sub BackupNowCopiesEveryPcsecDatabaseAndCancelIsNotASuccess()
        ' The server uses the host,port form. SaveSettings runs first so that the config file
        ' exists before the form saves the success flag into it.
        Dim s As BackupSettings = Setup("127.0.0.1,14332", Nothing)
        s.SaveSettings()
        Dim server As Process = SqlStandIn.Start(14332, Path.Combine(Dir, "sql"))
        Try
            MakeDatabase()
            Dim shown As Boolean = False
            WhenOpen(Of FormProgress)(Sub(d) shown = True)
            Dim f As New FormMain()
            f.Show()
            ClickItem(f, 1)
            Assert.True(shown)
            Assert.True(s.bBackupSuccess)
            ' Each backup folder is the database name, an underscore and today's date as
            ' yyyy_MM_dd.
            Dim copy As String = Path.Combine(s.sBackupFolder, "pcsec41_" & Now.ToString("yyyy_MM_dd"))
            Assert.True(File.Exists(Path.Combine(copy, "pcsec41.mdf")))
            Assert.True(File.Exists(Path.Combine(copy, "pcsec41_log.ldf")))
            Assert.Contains("[i] Backup succesfully completed", File.ReadAllText(Main.sReportName))
            Assert.True(CType(Ctl(f, "PictureBox1"), PictureBox).Visible)
            Assert.Contains("Backup.BackupSuccess"" value=""True""", File.ReadAllText(s.sSettingsName))

            ' a run that can't connect after that success is no success
            s.sSQLServer = "127.0.0.1,1"
            ' Port 1 refuses the connection, so bBackupSuccess drops to False even after the
            ' earlier success. The report no longer carries the success line.
            ClickItem(f, 1)
            Assert.False(s.bBackupSuccess)
            Assert.DoesNotContain("Backup succesfully completed", File.ReadAllText(Main.sReportName))

            ' The copy is removed so that its absence after the cancelled run can be checked.
            Directory.Delete(copy, True)
            WhenOpen(Of FormProgress)(Sub(d) CType(Ctl(d, "ButtonCancel"), Button).PerformClick())
            ClickItem(f, 1)
            Assert.False(s.bBackupSuccess)
            Assert.False(File.Exists(Path.Combine(copy, "pcsec41.mdf")))
            Assert.Contains("User cancel backup", File.ReadAllText(Main.sReportName))
            Assert.DoesNotContain("Backup succesfully completed", File.ReadAllText(Main.sReportName))
            ' After the cancel, the database must still be usable with its row intact.
            Dim c As New SqlConnection("integrated security=SSPI;data source=127.0.0.1,14332;")
            c.Open()
            Call New SqlCommand("use pcsec41", c).ExecuteNonQuery()
            Assert.Equal(41, CInt(New SqlCommand("select a from T", c).ExecuteScalar()))
            c.Close()
            f.Dispose()
        Finally
            ' Runs even when an assertion fails, so the SQL server process is not left running.
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub LogHelpAboutRefreshAndCloseDoTheirWork()
        Dim s As BackupSettings = Setup("(local)", "")
        Dim record As String = Path.Combine(Dir, "opened.txt")
        ' The test expects whatever opens the log or the help page to write its target into
        ' record, which is then polled below.
        Environment.SetEnvironmentVariable("NOTEPAD_RECORD", record)
        Environment.SetEnvironmentVariable("XDG_OPEN_RECORD", record)
        Dim f As New FormMain()
        f.Show()
        Assert.True(CType(Ctl(f, "PictureBox3"), PictureBox).Visible)

        ClickItem(f, 2)
        ' The log path is expected beside the lowercased executable path, with a .log extension.
        Dim logFile As String = Path.ChangeExtension(Application.ExecutablePath.ToLower(), ".log")
        Assert.True(WaitFor(Function() File.Exists(record) AndAlso File.ReadAllText(record).Trim() = logFile))
        ClickItem(f, 3)
        Assert.True(WaitFor(Function() File.ReadAllText(record).Contains("http://www.backuptools.example/site/tools.shtml")))
        Dim about As Boolean = False
        WhenOpen(Of FormAbout)(Sub(d)
                                   about = True
                                   d.Close()
                               End Sub)
        f.browAboutClick()
        Assert.True(about)

        File.WriteAllText(Main.sReportName, "[12/15/2026 10:00:00] [e] Backup: Connect: refused" & vbCrLf)
        ' Button1 reloads the report. The error line shows PictureBox2, and the first row holds
        ' only the message, without the timestamp or the [e] tag.
        CType(Ctl(f, "Button1"), Button).PerformClick()
        Assert.True(CType(Ctl(f, "PictureBox2"), PictureBox).Visible)
        Assert.Equal("Backup: Connect: refused", CType(Ctl(f, "ListView1"), ListView).Items(0).Text)

        ' Closing the form must save the settings, so the changed time reaches the config file.
        s.sBackupTime = "03:04:05"
        f.Close()
        Assert.Contains("key=""Backup.BackupTime"" value=""03:04:05""", File.ReadAllText(s.sSettingsName))
    End Sub

End Class
