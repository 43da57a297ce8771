''' <summary>
''' Describes one database file: its file name, the database it belongs to, its size in megabytes,
''' whether it is a log file rather than a data file, and whether it has been or will be backed up.
''' Each property reads and writes its private field directly with no checks, and a new instance
''' starts with empty strings, zero size and both flags False.
''' </summary>
Public Class DBFile
    'File name
    Private sFileName As String = ""
    'Database name
    Private sDatabase As String = ""
    'File size in Mb
    Private lFileSize As Long = 0
    'Logfile (or datafile)
    Private bLogfile As Boolean = False
    'Backuped (or will be backuped)
    Private bBackup As Boolean = False

    Public Property [FileName]() As String
        Get
            Return sFileName
        End Get
        Set(ByVal Value As String)
            sFileName = Value
        End Set
    End Property

    Public Property [Database]() As String
        Get
            Return sDatabase
        End Get
        Set(ByVal Value As String)
            sDatabase = Value
        End Set
    End Property

    Public Property FileSize() As Long
        Get
            Return lFileSize
        End Get
        Set(ByVal Value As Long)
            lFileSize = Value
        End Set
    End Property

    Public Property Logfile() As Boolean
        Get
            Return bLogfile
        End Get
        Set(ByVal Value As Boolean)
            bLogfile = Value
        End Set
    End Property

    Public Property IsBackuped() As Boolean
        Get
            Return bBackup
        End Get
        Set(ByVal Value As Boolean)
            bBackup = Value
        End Set
    End Property
End Class
