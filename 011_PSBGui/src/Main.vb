Option Explicit On

''' <summary>
''' Start of the backup GUI. The settings are read before FormMain loads; the log is the path that
''' "View log" opens (the executable's path with .log) and the report of the immediate backup sits
''' beside it with .rpt.
''' </summary>
Public Module Main

    Public m_Settings As BackupSettings
    Public sReportName As String

    <STAThread()> _
    Public Sub Main()
        LogPath(IO.Path.ChangeExtension(Application.ExecutablePath.ToLower(), ".log"))
        sReportName = IO.Path.ChangeExtension(Application.ExecutablePath, ".rpt")
        m_Settings = New BackupSettings
        m_Settings.ReadSettings(True, False)
        Application.Run(New FormMain)
    End Sub

End Module
