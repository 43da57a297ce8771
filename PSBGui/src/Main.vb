Option Explicit On

''' <summary>
''' Start of the backup GUI. The settings are read before FormMain loads; the log is the file that
''' "View log" opens (beside the executable, its lower-cased name with .log) and the report of the
''' immediate backup sits beside the executable with .rpt.
''' </summary>
Public Module Main

    Public m_Settings As BackupSettings
    Public sReportName As String

    <STAThread()> _
    Public Sub Main()
        LogPath(IO.Path.Combine(Application.StartupPath, IO.Path.GetFileName(IO.Path.ChangeExtension(Application.ExecutablePath.ToLower(), ".log"))))
        sReportName = IO.Path.ChangeExtension(Application.ExecutablePath, ".rpt")
        m_Settings = New BackupSettings
        m_Settings.ReadSettings(True, False)
        Application.Run(New FormMain)
    End Sub

End Module
