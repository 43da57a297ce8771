Imports System.IO

' install2.exe, started as the README says (./run install2) beside PSBSrv.exe and PSBackup.exe: InstallUtil on
' PSBSrv.exe, "psbackup.exe -install" and net start, in that order, logged to CommonApplicationData\RALVAVAN\install2.log.
' The service it started is ended here before its first check, so it backs up nothing on the shared SQL stand-in.
Public Class Install2Tests

    <Fact>
    Public Sub InstallsTheServiceWritesTheSettingsAndStartsIt()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim home As String = Path.Combine(Path.GetTempPath(), "install2" & Guid.NewGuid().ToString("N"))
        Dim logDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "RALVAVAN")
        Directory.CreateDirectory(home)
        Directory.CreateDirectory(logDir) ' made by the product's setup
        Dim config As String = Path.Combine(bin, "PSBSrv.exe.config")
        File.Delete(config)
        Dim psi As New ProcessStartInfo("bash", """" & Path.Combine(bin, "..", "run") & """ install2")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("HOME") = home
        Using p As Process = Process.Start(psi)
            Assert.True(p.WaitForExit(120000))
            Assert.Equal(0, p.ExitCode)
        End Using

        Dim log As String = File.ReadAllText(Path.Combine(logDir, "install2.log"))
        log = log.Substring(log.LastIndexOf("****"))
        Dim at As Integer = 0
        For Each s As String In New String() {"Program install2", "Run: \Microsoft.NET\Framework\v2.0.50727\InstallUtil.exe", _
                "Service Ralvavan Backup Service installed", "Run: psbackup.exe -install", "Run: net start ""Ralvavan Backup Service""", _
                "The Ralvavan Backup Service service was started successfully.", "Program stopped"}
            at = log.IndexOf(s, at)
            Assert.True(at >= 0, "install2.log lacks, in order: " & s)
        Next

        Dim lock As String = Path.Combine(home, ".ralvavan-services.Ralvavan Backup Service.lock")
        Using svc As Process = Process.GetProcessById(CInt(File.ReadAllText(lock).Trim()))
            Assert.False(svc.HasExited)
            svc.Kill()
        End Using

        Dim st As New PSBackup.BackupSettings()
        st.sSettingsName = config
        st.ReadSettings(False)
        Assert.Equal("(local)", st.sSQLServer)
        Assert.Equal(Now.AddDays(-7).Date, st.dBackupDate.Date)
        Assert.True(Directory.Exists(Path.Combine(home, "RALVAVAN Saved Files", "SQL backup")))
        File.Delete(config)
    End Sub

End Class
