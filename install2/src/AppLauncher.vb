Public Class AppLauncher
    ' These variables store the application's path, working dir, command line parameters
    Public app2Launch As String
    Public app2LaunchDir As String
    Public app2LaunchArgs As String
    ' Defines a constructor for creating a wrapper for a system application
    Public Sub New(ByVal path As String, ByVal dir As String, ByVal args As String)
        app2Launch = path
        app2LaunchDir = dir
        app2LaunchArgs = args
    End Sub
    ' Launches the external program
    Public Function Run() As Process
        Dim app As New ProcessStartInfo(app2Launch)
        ' Without its trailing backslash, which Mono keeps as part of the folder name.
        app.WorkingDirectory = app2LaunchDir.TrimEnd("\"c)
        ' Shell execute must be off for output redirection to work; callers must then drain
        ' StandardOutput.
        app.UseShellExecute = False
        app.RedirectStandardOutput = True
        app.WindowStyle = ProcessWindowStyle.Hidden
        app.CreateNoWindow = True
        app.Arguments = app2LaunchArgs
        Utilities.LogWrite(Utilities.LogEventType.Information, "Run: " & app2Launch & " " & app2LaunchArgs)
        ' Returns Nothing when no new process is started; callers test for it.
        Return Process.Start(app)
    End Function
End Class
