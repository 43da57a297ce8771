Imports System.IO
Imports PSBackup

' PSBackup.exe (010): the settings it reads back keep the previous value when a new one is wrong.
Public Class PSBackupTests

    Private Shared Sub WriteConfig(ByVal f As String, ByVal days As String, ByVal time As String, ByVal folder As String)
        File.WriteAllText(f, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" & _
            "<add key=""Backup.BackupDays"" value=""" & days & """ />" & _
            "<add key=""Backup.BackupTime"" value=""" & time & """ />" & _
            "<add key=""Backup.BackupFolder"" value=""" & folder & """ /></appSettings></configuration>")
    End Sub

    <Fact>
    Public Sub WrongDaysTimeOrMissingFolderKeepThePreviousValue()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "psbset" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim s As New BackupSettings()
        s.sSettingsName = Path.Combine(dir, "PSBSrv.exe.config")

        WriteConfig(s.sSettingsName, "monday; Friday", "02:30:00", dir)
        Assert.True(s.ReadSettings(False))
        Assert.Equal("monday; Friday", s.sBackupDays)
        Assert.Equal("02:30:00", s.sBackupTime)
        Assert.Equal(dir, s.sBackupFolder)

        WriteConfig(s.sSettingsName, "Mon;Fri", "2:30", Path.Combine(dir, "missing"))
        Assert.True(s.ReadSettings(False))
        Assert.Equal("monday; Friday", s.sBackupDays)
        Assert.Equal("02:30:00", s.sBackupTime)
        Assert.Equal(dir, s.sBackupFolder)
        Directory.Delete(dir, True)
    End Sub

End Class
