' Tracks one database's name, its files and their summed size, and keeps ready-made sp_detach_db
' and sp_attach_db commands for it. Setting Database rebuilds the detach command. Add copies each
' file, adds its size and rebuilds the attach command over every stored file. So Database must be
' set before Add, because later renames leave the attach command and the stored copies on the old
' name. Clear resets everything, including the backup and detach flags.
Option Explicit On

Public Class DBase

    ' db name
    Private sDatabase As String = ""
    ' db size
    Private lDbSize As Long = 0
    ' file list
    Public Files As New ArrayList
    ' attach script
    Private sAttachScript As String = ""
    ' detach script
    Private sDetachScript As String = ""
    ' flag of backup
    Private bBackup As Boolean = False
    ' flag of detach
    Private bDetached As Boolean = False

    Public Property Database() As String
        Get
            Return sDatabase
        End Get
        Set(ByVal Value As String)
            ' Single quotes are doubled so a name like O'Hare stays inside the T-SQL literal as
            ' 'O''Hare'.
            sDatabase = Value
            ' auto generate detach script
            sDetachScript = "exec sp_detach_db @dbname='" & Replace(sDatabase, "'", "''") & "'"
        End Set
    End Property

    Public Property DbSize() As Long
        Get
            Return lDbSize
        End Get
        Set(ByVal Value As Long)
            lDbSize = Value
        End Set
    End Property

    ' add a new file into database
    Sub Add(ByRef _file As DBFile)
        ' save a copy to list
        Dim file As New DBFile
        Dim i As Integer

        ' The stored copy takes this object's current Database, and later edits to the caller's
        ' DBFile do not reach the list.
        file.Database = Database
        file.FileName = _file.FileName
        file.FileSize = _file.FileSize
        file.Logfile = _file.Logfile
        Files.Add(file)

        ' calculate db size
        lDbSize += _file.FileSize

        ' generate attach script
        i = 0
        ' The command is rebuilt in full on each Add, with files numbered in insertion order. For
        ' example, files a and b give @filename1='a',@filename2='b'.
        sAttachScript = "exec sp_attach_db @dbname='" & Replace(Database, "'", "''") & "', "

        For Each file In Files
            i += 1
            sAttachScript &= String.Format("@filename{0}='{1}',", i, Replace(file.FileName, "'", "''"))
        Next

        ' This trims the comma left after the last file. The list is never empty here, since Add
        ' has just appended.
        If sAttachScript.EndsWith(",") Then
            i = sAttachScript.Length
            sAttachScript = sAttachScript.Substring(0, i - 1)
        End If

    End Sub

    ' clear files and db name
    Sub Clear()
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


    ' IsBackuped property
    Public Property IsBackuped() As Boolean
        Get
            Return bBackup
        End Get
        Set(ByVal Value As Boolean)
            bBackup = Value
        End Set
    End Property

    ' IsDetached property
    Public Property IsDetached() As Boolean
        Get
            Return bDetached
        End Get
        Set(ByVal Value As Boolean)
            bDetached = Value
        End Set
    End Property

End Class
