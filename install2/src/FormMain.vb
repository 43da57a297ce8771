Public Class FormMain
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(FormMain)
    End Sub 'Main

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub 'New

   Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim args() As String = Environment.GetCommandLineArgs()

        ' PSBSrv Instalator's executable path and log file
        Dim appDataPath As String = Environment.GetFolderPath _
            (Environment.SpecialFolder.CommonApplicationData) & "\RALVAVAN\"
        Dim exePath As String = Application.ExecutablePath.ToLower
        Dim appName As String = System.IO.Path.GetFileNameWithoutExtension(exePath)

        ' Define the log file path
        Utilities.LogPath(appDataPath & appName & ".log")

        ' Log startup message
        Utilities.LogWrite(Utilities.LogEventType.Information, "Program " & Application.ProductName & " " _
           & Application.ProductVersion & " started" & vbCrLf)

        ' Change cursor
        Me.Cursor = Cursors.WaitCursor

        Try

            ' Get the executable path
            Dim app As String, dir As String, fwDir As String, buff As String
            ' args(0) is this program's path; the tools run from its folder, with a trailing
            ' backslash added.
            dir = System.IO.Path.GetDirectoryName(args(0))
            If Not dir.EndsWith("\") Then
                dir = dir & "\"
            End If

            fwDir = Environment.SystemDirectory
            ' Stripping "system32" from the lowercased system folder yields the Windows folder,
            ' e.g. "c:\windows\system32" becomes "c:\windows\".
            fwDir = fwDir.ToLower.Replace("system32", "")
            If Not fwDir.EndsWith("\") Then
                fwDir = fwDir & "\"
            End If

            ' Instantiate the external application and arguments

            ' Register the service
            app = fwDir & "Microsoft.NET\Framework\v2.0.50727\InstallUtil.exe"
            ' Quoted so a folder with spaces stays one argument.
            Dim myApp As New AppLauncher(app, dir, """" & dir & "PSBSrv.exe""")

            Dim myProcess As Process = myApp.Run()

            ' Each step runs only when the previous process started; exit codes are not checked,
            ' so a failing step still lets the next one run.
            If myProcess IsNot Nothing Then

                ' Log console output
                buff = myProcess.StandardOutput.ReadToEnd()
                ' Output is read to the end before waiting, so a full pipe cannot block the child
                ' while we wait.
                myProcess.WaitForExit()

                Utilities.LogWrite(Utilities.LogEventType.Information, buff)

                ' Set registry
                app = "psbackup.exe"
                Dim myApp2 As New AppLauncher(app, dir, "-install")

                Dim myProcess2 As Process = myApp2.Run()

                If myProcess2 IsNot Nothing Then

                    ' Log console output
                    buff = myProcess2.StandardOutput.ReadToEnd()
                    myProcess2.WaitForExit()

                    Utilities.LogWrite(Utilities.LogEventType.Information, buff)

                    ' Start service
                    app = "net"
                    Dim myApp3 As New AppLauncher(app, dir, "start ""Ralvavan Backup Service""")

                    Dim myProcess3 As Process = myApp3.Run()

                    If myProcess3 IsNot Nothing Then

                        ' Log console output
                        buff = myProcess3.StandardOutput.ReadToEnd()
                        myProcess3.WaitForExit()

                        Utilities.LogWrite(Utilities.LogEventType.Information, buff)

                    End If

                End If

            End If

        Catch ex As Exception
            ' Log error
            Utilities.LogWrite(Utilities.LogEventType.Error, ex.Message)
        Finally
            ' Change cursor
            Me.Cursor = Cursors.Default
            ' Closing in Finally ends the program after success or an error; OnClosing then logs
            ' the stop. Posted, so the form is not disposed while it is still being shown.
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
        End Try

    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Log closing message
        Utilities.LogWrite(Utilities.LogEventType.Information, "Program stopped")

    End Sub
End Class
