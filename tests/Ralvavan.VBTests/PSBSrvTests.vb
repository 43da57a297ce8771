Imports System.IO

' PSBSrv.exe, the "Ralvavan Backup Service" under Mono's mono-service, each in its own folder with
' PSBackup.exe: on its first check (a minute after the start) it runs PSBackup when today is listed, the time
' has come and no backup was made today; otherwise it runs nothing. The backups go to a stand-in of its own.
Public Class PSBSrvTests

    ''' <summary>
    ''' The build output holds PSBSrv.exe, App.dll and PSBackup.exe, which each service gets its own
    ''' copy of.
    ''' </summary>
    Private Shared ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Each service gets a fresh folder with a bk backup folder. Its config points Backup.Program
    ''' at its own PSBackup copy and sets the time to 00:00:00, so the time of day is always
    ''' reached. The last backup date is written in invariant "g" format.
    ''' </summary>
    Private Shared Function StartService(ByVal days As String, ByVal lastBackup As DateTime) As KeyValuePair(Of String, Process)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "psbsrv" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "bk"))
        For Each f As String In New String() {"PSBSrv.exe", "App.dll", "PSBackup.exe"}
            File.Copy(Path.Combine(BinDir, f), Path.Combine(dir, f))
        Next
        File.WriteAllText(Path.Combine(dir, "PSBSrv.exe.config"), "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" & _
            "<add key=""Backup.Program"" value=""" & Path.Combine(dir, "PSBackup.exe") & """ />" & _
            "<add key=""Backup.SQLServer"" value=""127.0.0.1,14331"" /><add key=""Backup.BackupFolder"" value=""" & Path.Combine(dir, "bk") & """ />" & _
            "<add key=""Backup.BackupDays"" value=""" & days & """ /><add key=""Backup.BackupTime"" value=""00:00:00"" />" & _
            "<add key=""Backup.BackupDate"" value=""" & lastBackup.ToString("g", Globalization.CultureInfo.InvariantCulture) & """ />" & _
            "</appSettings></configuration>")
        ' A lock file and working folder per service let three instances run at once.
        Dim psi As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/mono-service.exe ""-l:" & Path.Combine(dir, "lock") & """ ""-d:" & dir & """ """ & Path.Combine(dir, "PSBSrv.exe") & """")
        psi.UseShellExecute = False
        ' MONO_IOMAP=all makes Mono ignore case and backslashes in paths.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("HOME") = dir
        Return New KeyValuePair(Of String, Process)(dir, Process.Start(psi))
    End Function

    Private Shared Function ReadLog(ByVal dir As String) As String
        Dim f As String = Path.Combine(dir, "PSBSrv.log")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    <Fact>
    Public Sub RunsPSBackupOnceWhenDueAndNothingOtherwise()
        Dim today As String = Now.DayOfWeek.ToString()
        Dim otherDay As String = Now.AddDays(1).DayOfWeek.ToString()
        Dim server As Process = SqlStandIn.Start(14331, Path.Combine(Path.GetTempPath(), "psbsrvdata" & Guid.NewGuid().ToString("N")))
        ' One service is not listed for today, one already backed up today, and one is due because
        ' today is listed and its last backup was a week ago.
        Dim notListed = StartService(otherDay, Now.AddDays(-7))
        Dim doneToday = StartService(today, Now.Date)
        Dim due = StartService("Monday;" & today, Now.AddDays(-7))
        Try
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Polls once a second for up to 150 seconds.
            While Not ReadLog(due.Key).Contains("Backup finished") AndAlso sw.ElapsedMilliseconds < 150000
                Threading.Thread.Sleep(1000)
            End While
            Dim log As String = ReadLog(due.Key)
            Assert.Contains("Service started", log)
            Assert.Contains("Backup finished: BackupSuccess = True", log)
            Dim s As New PSBackup.BackupSettings()
            s.sSettingsName = Path.Combine(due.Key, "PSBSrv.exe.config")
            s.ReadSettings(False)
            ' A finished backup moves BackupDate to today.
            Assert.Equal(Now.Date, s.dBackupDate.Date)
            Assert.True(File.Exists(Path.Combine(due.Key, "PSBackup.log")))

            ' The idle services are checked only after the due one finished. They started at the
            ' same time, so by then they have passed their first check.
            For Each idle In New KeyValuePair(Of String, Process)() {notListed, doneToday}
                Assert.Contains("Service started", ReadLog(idle.Key))
                Assert.DoesNotContain("Backup started", ReadLog(idle.Key))
                Assert.False(File.Exists(Path.Combine(idle.Key, "PSBackup.log")))
            Next
        Finally
            ' All four processes are killed even when an assertion fails.
            For Each p As Process In New Process() {notListed.Value, doneToday.Value, due.Value, server}
                p.Kill()
                p.Dispose()
            Next
        End Try
    End Sub

End Class
