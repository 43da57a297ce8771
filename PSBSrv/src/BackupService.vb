Imports System.ServiceProcess

''' <summary>
''' The "Ralvavan Backup Service". Every minute it reads PSBSrv.exe.config beside this program again
''' and, when today's English day name is in Backup.BackupDays, Backup.BackupTime has been reached
''' and Backup.BackupDate shows no backup today, starts Backup.Program (PSBackup.exe) in that folder,
''' waits for it and reads BackupSuccess and BackupDate back. It logs to PSBSrv.log there.
''' </summary>
Public Class BackupService
    Inherits ServiceBase

    Public Const sServiceName As String = "Ralvavan Backup Service"
    Private sFolder As String = IO.Path.GetDirectoryName(GetType(BackupService).Assembly.Location)
    Private WithEvents tmrCheck As New Timers.Timer(60000)
    Private WithEvents bs As BackupSettings

    Public Shared Sub Main()
        ServiceBase.Run(New BackupService)
    End Sub

    Public Sub New()
        ServiceName = sServiceName
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        LogPath(IO.Path.Combine(sFolder, "PSBSrv.log"))
        LogWrite(LogEventType.Information, "Service started")
        tmrCheck.Start()
    End Sub

    Protected Overrides Sub OnStop()
        tmrCheck.Stop()
        LogWrite(LogEventType.Information, "Service stopped")
    End Sub

    Private Sub bs_LErrorEvent(ByVal description As String) Handles bs.LErrorEvent
        LogWrite(LogEventType.SingleError, description)
    End Sub

    Private Sub tmrCheck_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles tmrCheck.Elapsed
        tmrCheck.Stop()
        Try
            bs = New BackupSettings
            bs.sSettingsName = IO.Path.Combine(sFolder, "PSBSrv.exe.config")
            bs.ReadSettings(False, False)
            Dim dtNow As DateTime = Now
            Dim bToday As Boolean = False
            For Each sDay As String In bs.sBackupDays.Split(";"c)
                If String.Compare(sDay.Trim(), dtNow.DayOfWeek.ToString(), True) = 0 Then bToday = True
            Next
            If bToday AndAlso dtNow.TimeOfDay >= TimeSpan.Parse(bs.sBackupTime) AndAlso bs.dBackupDate.Date < dtNow.Date Then
                LogWrite(LogEventType.Information, "Backup started: " & bs.sProgramPath)
                Dim psi As New ProcessStartInfo(bs.sProgramPath)
                psi.WorkingDirectory = sFolder
                psi.UseShellExecute = False
                Using p As Process = Process.Start(psi)
                    p.WaitForExit()
                End Using
                bs.ReadSettings(False, False)
                LogWrite(LogEventType.Information, "Backup finished: BackupSuccess = " & bs.bBackupSuccess.ToString() & ", BackupDate = " & bs.dBackupDate.ToString())
            End If
        Catch ex As Exception
            LogWrite(LogEventType.SingleError, "Backup check: " & ex.Message)
        Finally
            tmrCheck.Start()
        End Try
    End Sub
End Class
