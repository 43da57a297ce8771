Imports System.Data.SqlClient
Imports System.IO
Imports PSBackup

' PSBackup.exe, started as a process: -install writes the initial settings; a plain start backs up
' every pcsec* database. The settings it reads back keep the previous value when a new one is wrong.
' The install test needs the SQL Server stand-in on (local) (test.sh starts it); the backup test runs
' its own stand-in on another port, so detaching does not touch the shared one.
Public Class PSBackupTests

    ''' <summary>
    ''' Folder the test assembly runs from; PSBackup.exe is started from here and ReadConfig's
    ''' BackupSettings type is loaded from the same build.
    ''' </summary>
    Private Shared ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Each call gets a fresh temp folder: the name plus a 32-digit hex Guid, so repeated runs and
    ''' parallel tests never share config or log files.
    ''' </summary>
    Private Shared Function NewDir(ByVal name As String) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), name & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Runs an executable from BinDir under mono, quoting its path so spaces survive. HOME points
    ''' the program's home-based defaults at a test folder, and MONO_IOMAP=all lets the program's
    ''' backslash paths resolve on a case-sensitive file system.
    ''' </summary>
    Private Shared Function Mono(ByVal exe As String, ByVal args As String, ByVal dir As String, ByVal home As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(BinDir, exe) & """ " & args)
        psi.WorkingDirectory = dir
        psi.UseShellExecute = False
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Waits up to 120000 ms (two minutes); a hang fails the assert rather than blocking the suite.
    ''' The log is read from the working folder and can hold earlier runs, which is why the failure
    ''' check cuts it at the last start banner.
    ''' </summary>
    Private Shared Function RunPSBackup(ByVal args As String, ByVal dir As String, ByVal home As String) As String
        Using p As Process = Mono("PSBackup.exe", args, dir, home)
            Assert.True(p.WaitForExit(120000))
        End Using
        Return File.ReadAllText(Path.Combine(dir, "PSBackup.log"))
    End Function

    Private Shared Function ReadConfig(ByVal dir As String) As PSBackup.BackupSettings
        Dim s As New PSBackup.BackupSettings()
        s.sSettingsName = Path.Combine(dir, "PSBSrv.exe.config")
        s.ReadSettings(False)
        Return s
    End Function

    ''' <summary>
    ''' Install derives every default from HOME: the folder is expected as home plus "\RALVAVAN
    ''' Saved Files\SQL backup\" and must also exist on disk.
    ''' </summary>
    <Fact>
    Public Sub InstallWritesTheInitialSettings()
        Dim dir As String = NewDir("psbinst"), home As String = NewDir("psbhome")
        Dim log As String = RunPSBackup("-install", dir, home)
        Assert.Contains("Initial settings succesfully filled", log)
        Dim s As PSBackup.BackupSettings = ReadConfig(dir)
        Assert.Equal(home & "\RALVAVAN Saved Files\SQL backup\", s.sBackupFolder)
        Assert.True(Directory.Exists(Path.Combine(home, "RALVAVAN Saved Files", "SQL backup")))
        Assert.Equal("(local)", s.sSQLServer)
        ' Only the date part is compared: install sets the last backup a week back, so a run on
        ' the 10th expects the 3rd.
        Assert.Equal(Now.AddDays(-7).Date, s.dBackupDate.Date)
        Assert.False(s.bBackupSuccess)

        ' a settings file whose appSettings has no entry yet takes the settings too
        dir = NewDir("psbinst")
        ' An existing config whose appSettings is empty must still receive the initial settings.
        File.WriteAllText(Path.Combine(dir, "PSBSrv.exe.config"), "<configuration><appSettings /></configuration>")
        Assert.Contains("Initial settings succesfully filled", RunPSBackup("-install", dir, home))
        Assert.Equal("(local)", ReadConfig(dir).sSQLServer)
    End Sub

    <Fact>
    Public Sub BackupCopiesEveryPcsecDatabaseAndKillsItsSessionsAndAFailedRunIsNoSuccess()
        Dim data As String = NewDir("psbdata"), dir As String = NewDir("psbrun"), bk As String = NewDir("psbbk")
        Dim server As Process = SqlStandIn.Start(14330, data)
        Try
            Dim c As SqlConnection = SqlStandIn.Open(14330)
            ' Each database holds one row with 7, so a later read proves the database came back
            ' attached with its data.
            For Each db As String In New String() {"pcsec1", "pcsec2"}
                Call New SqlCommand("CREATE DATABASE " & db, c).ExecuteNonQuery()
                Call New SqlCommand("use " & db & "; CREATE TABLE Notes (ID int); INSERT INTO Notes VALUES (7)", c).ExecuteNonQuery()
            Next
            ' c stays open on pcsec2: the session the backup has to end.
            File.WriteAllText(Path.Combine(dir, "PSBSrv.exe.config"), "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" & _
                "<add key=""Backup.SQLServer"" value=""127.0.0.1,14330"" /><add key=""Backup.BackupFolder"" value=""" & bk & """ /></appSettings></configuration>")

            ' Empty arguments mean a plain backup run; the config folder doubles as HOME.
            Dim log As String = RunPSBackup("", dir, dir)
            Assert.Contains("Backup: KILL: Session", log)
            Dim s As PSBackup.BackupSettings = ReadConfig(dir)
            Assert.True(s.bBackupSuccess)
            Assert.Equal(Now.Date, s.dBackupDate.Date)
            ' Copies land in one folder per database: the file name up to its first '.' or '_'
            ' plus the invariant-culture date suffix. For example, pcsec1_log.ldf goes to
            ' pcsec1_yyyy_MM_dd. PCSecretary.mdf is expected as well.
            For Each f As String In New String() {"pcsec1.mdf", "pcsec1_log.ldf", "pcsec2.mdf", "pcsec2_log.ldf", "PCSecretary.mdf"}
                Dim copy As String = Path.Combine(bk, f.Split("."c, "_"c)(0) & Now.ToString("_yyyy_MM_dd", Globalization.CultureInfo.InvariantCulture), f)
                Assert.Equal(File.ReadAllBytes(Path.Combine(data, f)), File.ReadAllBytes(copy))
            Next
            ' The backup killed c's session, so any command on it throws. A new connection then
            ' shows pcsec2 attached again.
            Assert.ThrowsAny(Of Exception)(Sub() Call New SqlCommand("select 1", c).ExecuteScalar())
            Using c2 As New SqlConnection(c.ConnectionString)
                c2.Open()
                Assert.Equal(7, CInt(New SqlCommand("use pcsec2; select ID from Notes", c2).ExecuteScalar()))
            End Using

            ' a file where pcsec2's backup folder goes: that database fails, is attached again, and the run is no success
            Dim folder As String = Path.Combine(bk, "pcsec2" & Now.ToString("_yyyy_MM_dd", Globalization.CultureInfo.InvariantCulture))
            ' An empty file with the dated folder's name makes creating pcsec2's backup folder
            ' fail.
            Directory.Delete(folder, True)
            File.WriteAllText(folder, "")
            log = RunPSBackup("", dir, dir)
            ' Only the text after the last start banner is searched, so the first run's log lines
            ' cannot satisfy the assert.
            Assert.Contains("Backup: DBFolder: ", log.Substring(log.LastIndexOf("Ralvavan backup 1.0 started")))
            Assert.False(ReadConfig(dir).bBackupSuccess)
            ' A failed run must keep the first run's backup date and must not report success.
            Assert.Equal(s.dBackupDate, ReadConfig(dir).dBackupDate)
            Using c3 As New SqlConnection(c.ConnectionString)
                c3.Open()
                Assert.Equal(7, CInt(New SqlCommand("use pcsec2; select ID from Notes", c3).ExecuteScalar()))
            End Using
        Finally
            server.Kill()
            server.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Values are pasted into the XML unescaped, so they must contain no quotes, '&lt;' or '&amp;'.
    ''' </summary>
    Private Shared Sub WriteConfig(ByVal f As String, ByVal days As String, ByVal time As String, ByVal folder As String)
        File.WriteAllText(f, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" & _
            "<add key=""Backup.BackupDays"" value=""" & days & """ />" & _
            "<add key=""Backup.BackupTime"" value=""" & time & """ />" & _
            "<add key=""Backup.BackupFolder"" value=""" & folder & """ /></appSettings></configuration>")
    End Sub

    ''' <summary>
    ''' One settings object is read twice. The second read must reject the abbreviated days, the
    ''' time without seconds and the absent folder, yet ReadSettings still returns True.
    ''' </summary>
    <Fact>
    Public Sub WrongDaysTimeOrMissingFolderKeepThePreviousValue()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "psbset" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim s As New PSBackup.BackupSettings()
        s.sSettingsName = Path.Combine(dir, "PSBSrv.exe.config")

        WriteConfig(s.sSettingsName, "monday; Friday", "02:30:00", dir)
        Assert.True(s.ReadSettings(False))
        Assert.Equal("monday; Friday", s.sBackupDays)
        Assert.Equal("02:30:00", s.sBackupTime)
        Assert.Equal(dir, s.sBackupFolder)

        ' "Mon;Fri", "2:30" and the missing subfolder each leave the first read's value: "monday;
        ' Friday", "02:30:00" and dir.
        WriteConfig(s.sSettingsName, "Mon;Fri", "2:30", Path.Combine(dir, "missing"))
        Assert.True(s.ReadSettings(False))
        Assert.Equal("monday; Friday", s.sBackupDays)
        Assert.Equal("02:30:00", s.sBackupTime)
        Assert.Equal(dir, s.sBackupFolder)
        Directory.Delete(dir, True)
    End Sub

End Class
