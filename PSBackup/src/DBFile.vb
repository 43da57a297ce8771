''' <summary>
''' Data holder describing one database file: its name, size, owning database, whether it is a log
''' file and whether it has been backed up. Each property reads and writes its private field with no
''' validation. The fields start as empty strings, zero and False, so a new instance returns no
''' Nothing from its string properties until one is assigned.
''' </summary>
Public Class DBFile
    Private sFileName As String = ""
    Private lFileSize As Long = 0
    Private sDatabase As String = ""
    Private bLogfile As Boolean = False
    Private bBackup As Boolean = False

    Public Property FileName() As String
        Get
            Return sFileName
        End Get
        Set(Value As String)
            sFileName = Value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return sDatabase
        End Get
        Set(Value As String)
            sDatabase = Value
        End Set
    End Property

    Public Property FileSize() As Long
        Get
            Return lFileSize
        End Get
        Set(Value As Long)
            lFileSize = Value
        End Set
    End Property

    Public Property Logfile() As Boolean
        Get
            Return bLogfile
        End Get
        Set(Value As Boolean)
            bLogfile = Value
        End Set
    End Property

    Public Property IsBackuped() As Boolean
        Get
            Return bBackup
        End Get
        Set(Value As Boolean)
            bBackup = Value
        End Set
    End Property

End Class
