''' <summary>
''' Start of the import wizard. The log sits beside the executable (PSImport.log) and is set before
''' FormMain loads, since the form's load already searches for servers and logs.
''' </summary>
Public Module Main

    <STAThread()> _
    Public Sub Main()
        LogPath(IO.Path.ChangeExtension(Application.ExecutablePath, ".log"))
        If Not FormMain.RunningInstance() Is Nothing Then Exit Sub
        Application.Run(New FormMain)
    End Sub

End Module
