''' <summary>
''' Holds a database, its files and their total size, together with the sp_attach_db and
''' sp_detach_db commands built from them.
''' </summary>
Public Class DBase
    Private lDbSize As Long = 0
    Private sDatabase As String = ""
    ''' <summary>
    ''' Rebuilt from scratch on every Add, listing all of Files in insertion order, and empty until
    ''' the first Add.
    ''' </summary>
    Private sAttachScript As String = ""
    Private sDetachScript As String = ""
    Private bBackup As Boolean = False
    Private bDetached As Boolean = False

    Public Property Database() As String
        Get
            Return sDatabase
        End Get
        Set(Value As String)
            sDatabase = Value
            ' Quotes are doubled for the SQL literal, so a'b becomes 'a''b'.
            sDetachScript = "exec sp_detach_db @dbname='" & Replace(sDatabase, "'", "''") & "'"
        End Set
    End Property

    Public Property DbSize() As Long
        Get
            Return lDbSize
        End Get
        Set(Value As Long)
            lDbSize = Value
        End Set
    End Property

    Public Files As ArrayList = New ArrayList
    Sub Add(ByRef _file As DBFile)
        Dim f As DBFile
        Dim n As Integer
        Dim i As Integer
        ' A new DBFile is stored rather than the caller's, so later edits to _file do not change
        ' the list.
        f = New DBFile
        ' Database is read at Add time, so renaming afterwards leaves stored files and
        ' AttachScript with the old name until the next Add.
        f.Database = Database
        f.FileName = _file.FileName
        f.FileSize = _file.FileSize
        f.Logfile = _file.Logfile
        Files.Add(f)

        ' The total only grows here; Clear is the only reset, and setting DbSize directly replaces
        ' the running sum.
        lDbSize = lDbSize + _file.FileSize

        ' For database x with files a.mdf then b.ldf, the finished script is exec sp_attach_db
        ' @dbname='x', @filename1='a.mdf',@filename2='b.ldf'.
        n = 0
        sAttachScript = "exec sp_attach_db @dbname='" & Replace(Database, "'", "''") & "', "

        For Each _f As DBFile In Files
            n = n + 1
            sAttachScript = sAttachScript & String.Format("@filename{0}='{1}',", n, Replace(_f.FileName, "'", "''"))
        Next
        ' Drops the comma after the last @filenameN.
        If sAttachScript.EndsWith(",") Then
            i = sAttachScript.Length
            sAttachScript = sAttachScript.Substring(0, i - 1)
        End If
    End Sub

    Sub Clear()
        ' Returns the object to its initial state so it can describe another database.
        Files.Clear()
        sDatabase = ""
        lDbSize = 0
        sAttachScript = ""
        sDetachScript = ""
        bDetached = False
        bBackup = False
    End Sub

    Public ReadOnly Property AttachScript() As String
        Get
            Return sAttachScript
        End Get
    End Property

    Public ReadOnly Property DetachScript() As String
        Get
            Return sDetachScript
        End Get
    End Property

    ''' <summary>
    ''' Only stored here; nothing in this class sets or reads either flag.
    ''' </summary>
    Public Property IsBackuped() As Boolean
        Get
            Return bBackup
        End Get
        Set(Value As Boolean)
            bBackup = Value
        End Set
    End Property

    Public Property IsDetached() As Boolean
        Get
            Return bDetached
        End Get
        Set(Value As Boolean)
            bDetached = Value
        End Set
    End Property

End Class
