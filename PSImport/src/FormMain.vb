' Drives a wizard that picks a local SQL Server instance, lists user accounts that own a matching
' database, optionally backs up the chosen database by copying its files, and then replaces that
' database with file copies from an import folder. OnLoad discovers servers through FillSQLList
' and EnumDatabases. The connect page fills RalvavanUsers, the user page stores RalvavanUserChoice
' and calls DbBackup, and the browse page imports using both. The page handlers must run in wizard
' order, because later pages index RalvavanUsers with the earlier choice and reuse the shared
' sSQLServer. Backup and import both clear other sessions with KillSessions, detach the database
' so its files can be copied, and attach it again afterwards.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Reflection
Imports Gui.Wizard
Imports System.Threading

Public Class FormMain

    ''' <summary>
    ''' Users from the user table that have a database of their own, each with its DB set. Filled by
    ''' wpConnect_CloseFromNext, which clears it at the start of every connect attempt.
    ''' </summary>
    Private RalvavanUsers As ArrayList
    ''' <summary>
    ''' Index into RalvavanUsers of the user picked on the enum page, or -1 when none matched.
    ''' DbBackup and wpBrowse_CloseFromNext index RalvavanUsers with it directly.
    ''' </summary>
    Private RalvavanUserChoice As Int32
    ''' <summary>
    ''' Server names for which EnumDatabases found at least one matching database. FillSQLList
    ''' rebuilds it and Button1_Click copies it into ComboBox1.
    ''' </summary>
    Private SQLServerArray As ArrayList
    ''' <summary>
    ''' File-name prefix that marks a database file as belonging to this program. It is compared
    ''' case-insensitively with the first nPicture characters of each file name, and it is also the
    ''' search pattern on the import page.
    ''' </summary>
    Private sPicture As String
    ''' <summary>
    ''' Length of the prefix, 5 for "pcsec". A file name must be strictly longer than this to match,
    ''' so a file named just "pcsec" is not counted.
    ''' </summary>
    Private nPicture As Integer
    ''' <summary>
    ''' Server chosen on the connect page. DbBackup receives it as an argument, and
    ''' wpBrowse_CloseFromNext builds its own connection string from it.
    ''' </summary>
    Public Shared sSQLServer As String = ""
    ''' <summary>
    ''' Follows CheckBox1. When False, the enum page skips DbBackup entirely.
    ''' </summary>
    Public Shared bBackupRequires As Boolean = True
    ''' <summary>
    ''' Backup target folder. When empty, DbBackup falls back to the process's current directory.
    ''' </summary>
    Public Shared sBackupFolder As String = ""
    ''' <summary>
    ''' Import source folder read from TextBox2. When empty, the import page searches the current
    ''' directory instead.
    ''' </summary>
    Public Shared sImportFolder As String = ""
    ''' <summary>
    ''' Subfolder names under the user's Documents folder that OnLoad descends into, one level at a
    ''' time and only when each exists, to choose the default backup and import path.
    ''' </summary>
    Public Const sDefaultRalvavanFolder As String = "RALVAVAN Saved Files"
    Public Const sDefaultBackupFolder As String = "SQL backup"

    ''' <summary>
    ''' Starts with no user chosen (-1) and empty lists. nPicture is computed from sPicture so the
    ''' two always agree.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        RalvavanUsers = New ArrayList
        RalvavanUserChoice = -1
        SQLServerArray = New ArrayList
        sPicture = "pcsec"
        nPicture = sPicture.Length

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Result codes of KillSessions and DbBackup. Callers only test for RET_SUCCESS; any other
    ''' value is treated as failure.
    ''' </summary>
    Enum RetCode As Integer
        RET_SUCCESS = 0
        RET_ALREADY_RUNNING = 1
        RET_WRONG_DB_STRING = 2
        RET_NO_DB_FOUND = 3
        RET_CANT_CREATE_DIR = 4
        RET_CANT_COPY_DB = 5
        RET_CANT_CONNECT = 6
        RET_GLOBAL_EXCEPTION = 7
        RET_WRONG_SPID = 8
        RET_WRONG_SP_WHO = 9
        RET_CANT_KILL_SESSION = 10
    End Enum

    ''' <summary>
    ''' Looks for another process with the same process name whose main module path equals this
    ''' assembly's location. Forward slashes are turned into backslashes so both paths use the same
    ''' separator. The current process is skipped by Id. Returns that other process, or Nothing when
    ''' no such process is found.
    ''' </summary>
    Public Shared Function RunningInstance() As Process
        Dim Cur As Process = Process.GetCurrentProcess()
        Dim Procs() As Process = Process.GetProcessesByName(Cur.ProcessName)
        For Each CheckProc As Process In Procs
            If CheckProc.Id <> Cur.Id Then
                If Assembly.GetExecutingAssembly.Location.Replace("/", "\") = _
                  CheckProc.MainModule.FileName Then
                    Return CheckProc
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Every user-facing error goes both to the log and to a modal message box, with the same
    ''' "source: message" text. Both parameters are ByRef but are only read.
    ''' </summary>
    Public Shared Sub ErrorMessage(ByRef sSource As String, ByRef sMsg As String)
        Utilities.LogWrite(Utilities.LogEventType.SingleError, sSource & ": " & sMsg)
        MsgBox(sSource & ": " & sMsg, MsgBoxStyle.Exclamation, "RALVAVAN import wizard")
    End Sub

    ''' <summary>
    ''' Connects to the given server with Windows authentication and counts the databases that own
    ''' at least one file with the sPicture prefix. It returns 0 when the connection fails or any
    ''' query throws, so FillSQLList treats such a server like one with no matching databases.
    ''' </summary>
    Function EnumDatabases(ByVal sSQLServer As String) As Int32
        Dim SQLConn As New SqlConnection
        Dim DBArray As ArrayList = New ArrayList
        'New array - all database and picandco files
        Dim RalvavanDBArray As ArrayList = New ArrayList
        Dim sqlCommand As SqlCommand
        ' The server name is wrapped in double quotes so a value such as "(local)\SQLExpress" is
        ' read as one item. Integrated security means the current Windows account must be able to
        ' log in.
        Dim sConnStr As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" & sSQLServer & """;"
        SQLConn.ConnectionString = sConnStr
        Try
            SQLConn.Open()
        Catch e As Exception
            Utilities.LogWrite(Utilities.LogEventType.SingleError, "EnumDatabases: " & e.Message)
            Return (0)
        End Try
        ' All database names are read and the reader closed before any per-database query runs.
        ' One SqlConnection can't execute a new command while a reader is still open on it.
        sqlCommand = New SqlCommand("exec sp_databases", SQLConn)
        Try
            Dim sqlReader As SqlDataReader
            sqlReader = sqlCommand.ExecuteReader()
            While sqlReader.Read()
                Dim sDB As New DBase
                sDB.Database = sqlReader.GetString(0)
                DBArray.Add(sDB)
            End While
            sqlReader.Close()
            sqlCommand.Dispose()
            For Each dbase As DBase In DBArray
                ' Each name is bracket-quoted, with any "]" doubled, so names containing spaces or
                ' brackets still form a valid USE. sp_helpfile then reports the files of whichever
                ' database is current.
                Dim sqlUse As New SqlCommand("use [" & dbase.Database.Replace("]", "]]") & "]", SQLConn)
                sqlUse.ExecuteNonQuery()
                Dim sqlCmd2 As New SqlCommand("exec sp_helpfile", SQLConn)
                Dim bIsRalvavan As Boolean = False
                Dim infoDB As DBase = Nothing
                Dim sqlReader2 As SqlDataReader
                sqlReader2 = sqlCmd2.ExecuteReader()
                While sqlReader2.Read()
                    ' Columns 2, 4 and 7 of sp_helpfile are read as the file path, the size text
                    ' and the usage. The size is parsed with Val, so "1024 KB" becomes 1024.
                    Dim sFileName As String = sqlReader2.GetString(2)
                    Dim sSize As String = sqlReader2.GetString(4)
                    Dim sUsage As String = sqlReader2.GetString(7)
                    sFileName = sFileName.Trim
                    sUsage = sUsage.Trim()
                    Dim sName As String = Path.GetFileName(sFileName)
                    ' Example: "C:\Data\PCSec12.mdf" gives "PCSec12.mdf", whose first five
                    ' characters lowercase to "pcsec" and match; "master.mdf" is skipped. The
                    ' DBase entry is created only on the first match, so a database with several
                    ' matching files gives one entry holding all of them.
                    If sName.Length > nPicture Then
                        Dim sSmallName As String = sName.Substring(0, nPicture)
                        sSmallName = sSmallName.ToLower()
                        If sSmallName = sPicture Then
                            If Not bIsRalvavan Then
                                infoDB = New DBase
                                infoDB.Database = dbase.Database
                                bIsRalvavan = True
                            End If
                            Dim newFile As New DBFile
                            ' Any trimmed usage other than exactly "data only" marks the file as a
                            ' log file.
                            newFile.Logfile = IIf(sUsage = "data only", False, True)
                            newFile.FileName = sFileName
                            newFile.FileSize = Val(sSize)
                            infoDB.Add(newFile)
                        End If
                    End If
                End While
                sqlReader2.Close()
                If bIsRalvavan Then
                    RalvavanDBArray.Add(infoDB)
                End If
            Next
            DBArray.Clear()
        Catch e As Exception
            Utilities.LogWrite(Utilities.LogEventType.SingleError, "EnumDatabases: " & e.Message)
            Return (0)
        End Try
        ' Only the count leaves this method, and that count is what decides whether FillSQLList
        ' lists the server.
        Return (RalvavanDBArray.Count)
    End Function

    ''' <summary>
    ''' Rebuilds SQLServerArray from scratch. It probes "(local)" when
    ''' SQLDetection.isSQL2000Installed is true and "(local)\SQLExpress" when isSQLExpressInstalled
    ''' is true. Each server is added only if EnumDatabases finds a matching database there, so
    ''' both, one or neither may be listed. The return value is the final list size.
    ''' </summary>
    Function FillSQLList() As Integer
        FillSQLList = 0
        SQLServerArray.Clear()
        Dim sSQLServer As String = ""
        If SQLDetection.isSQL2000Installed() Then
            sSQLServer = "(local)"
            Dim iCnt As Integer = EnumDatabases(sSQLServer)
            If iCnt > 0 Then
                SQLServerArray.Add(sSQLServer)
                Utilities.LogWrite(Utilities.LogEventType.Information, "FillSQLList: found local MSDE SQL server " & sSQLServer)
            End If
        End If
        If SQLDetection.isSQLExpressInstalled() Then
            sSQLServer = "(local)\SQLExpress"
            Dim iCnt As Integer = EnumDatabases(sSQLServer)
            If iCnt > 0 Then
                SQLServerArray.Add(sSQLServer)
                Utilities.LogWrite(Utilities.LogEventType.Information, "FillSQLList: found local SQL Express server " & sSQLServer)
            End If
        End If
        Return (SQLServerArray.Count)
    End Function

    'Kill sessions
    Public Function KillSessions(ByRef conn As SqlConnection, _
                           ByRef db As DBase) As RetCode
        ' Ends every other session using db so that db can be detached. It reads this connection's
        ' own spid, switches to master, lists sessions with sp_who, drops background tasks and
        ' rows without a database, and kills the rest one at a time. It returns RET_WRONG_SPID or
        ' RET_WRONG_SP_WHO when a query or a KILL throws. Otherwise it returns RET_SUCCESS, even
        ' when a session could not be confirmed gone; that case is only logged.
        Dim ret As RetCode = RetCode.RET_SUCCESS
        Dim sqlCmd As SqlCommand
        Dim sessions As New ArrayList()
        sqlCmd = New SqlCommand("exec sp_who", conn)
        Try
            Dim sqlReader As SqlDataReader
            Dim spid As Int32 = -1
            Dim sqlGetSpid As New SqlCommand("select @@spid", conn)
            Dim sqlUseMaster = New SqlCommand("use master", conn)
            Try
                'Get my spid
                spid = Convert.ToInt16(sqlGetSpid.ExecuteScalar())
                ' The caller's connection may itself be using db. Moving it to master keeps this
                ' session from holding db, and its own spid is excluded below so it is never
                ' killed.
                sqlUseMaster.ExecuteNonQuery()
            Catch e As Exception
                Utilities.LogWrite(Utilities.LogEventType.SingleError, "KillSessions: @@SPID: " + e.Message())
                Return (RetCode.RET_WRONG_SPID)
            End Try
            sqlReader = sqlCmd.ExecuteReader()
            While sqlReader.Read()
                Dim dbsession As New DBSession()
                ' Rows with a null database column (index 6) are skipped. Column 0 is the spid and
                ' column 7 the command. Background tasks such as the lazy writer or lock monitor
                ' are never killed, and sessions already rolling back after a kill are left alone.
                If Not sqlReader.IsDBNull(6) Then
                    dbsession.spid = sqlReader.GetInt16(0)
                    dbsession.dbname = sqlReader.GetString(6)
                    dbsession.cmd = sqlReader.GetString(7)
                    Dim cmd As String = dbsession.cmd.Trim.ToUpper
                    If cmd = "CHECKPOINT SLEEP" Then
                        Continue While
                    End If
                    If cmd = "LAZY WRITER" Then
                        Continue While
                    End If
                    If cmd = "LOCK MONITOR" Then
                        Continue While
                    End If
                    If cmd = "SIGNAL HANDLER" Then
                        Continue While
                    End If
                    If cmd = "KILLED/ROLLBACK" Then
                        Continue While
                    End If
                    ' Database names are compared trimmed and case-insensitively, and this
                    ' connection's own spid is always left out.
                    If dbsession.spid <> spid Then
                        If dbsession.dbname.Trim.ToLower = db.Database.Trim.ToLower Then
                            sessions.Add(dbsession)
                        End If
                    End If
                End If
            End While
            sqlReader.Close()
            sqlCmd.Dispose()
        Catch e As Exception
            Utilities.LogWrite(Utilities.LogEventType.SingleError, "KillSessions: sp_who: " + e.Message())
            Return (RetCode.RET_WRONG_SP_WHO)
        End Try
        If sessions.Count > 0 Then
            For Each dbsession As DBSession In sessions
                ' WITH STATUSONLY reports on a kill already in progress. The polling loop below
                ' reads an error from it as the session being gone.
                Dim sKillCmd As String = "KILL " + dbsession.spid.ToString()
                Dim sCheckCmd As String = "KILL " + dbsession.spid.ToString() + " WITH STATUSONLY"
                Dim sqlKill As New SqlCommand(sKillCmd, conn)
                Dim bWasException As Boolean = False
                Try
                    sqlKill.ExecuteNonQuery()
                    ' Polls about every 500 ms. It stops once nTries reaches 100, or as soon as a
                    ' status check throws. Only a throwing check sets bWasException, and the
                    ' logging after the loop reads that flag as the session having ended.
                    While True
                        Dim sqlCheck As New SqlCommand(sCheckCmd, conn)
                        Dim nTries As Int32
                        Try
                            sqlCheck.ExecuteNonQuery()
                            Thread.Sleep(500)
                            nTries += 1
                            If nTries = 100 Then Exit While
                        Catch ex As Exception
                            bWasException = True
                            Exit While
                        End Try
                    End While
                Catch e As Exception
                    ' A failing KILL ends the whole method at once, so any sessions later in the
                    ' list are not attempted.
                    Utilities.LogWrite(Utilities.LogEventType.SingleError, "KillSessions: " + e.Message())
                    Return (RetCode.RET_WRONG_SP_WHO)
                End Try
                ' No exception within the polling limit means the session still reported a status,
                ' so it is logged as not killed. In both cases the loop moves on to the next
                ' session.
                If bWasException = False Then
                    Utilities.LogWrite(Utilities.LogEventType.SingleError, _
                             "KillSessions: Can't kill session " + dbsession.spid.ToString() + _
                             " for database " + db.Database)
                Else
                    Utilities.LogWrite(Utilities.LogEventType.SingleError, _
                             "KillSessions: Session " + dbsession.spid.ToString() + _
                             " for database " + db.Database + " was killed")
                End If
            Next
        End If
        Return (ret)
    End Function

    'Backup halting database
    Function DbBackup(ByVal sSQLServer As String) As RetCode
        ' Backs up the selected user's database by copying its files: kill other sessions, detach,
        ' copy every file into a dated folder, then reattach. Detach, subfolder and copy failures
        ' jump to Reattach and still return RET_SUCCESS, so the caller must check db.IsBackuped to
        ' know whether the copy finished. Connection, base-folder and session failures return an
        ' error code instead. The Finally restores the cursor and closes the connection on every
        ' return.
        Dim conn As New SqlConnection()
        Dim sConnStr As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" & sSQLServer & """;"
        conn.ConnectionString = sConnStr
        Try
            conn.Open()
        Catch e As Exception
            ErrorMessage("DbBackup", e.Message)
            Return (RetCode.RET_CANT_CONNECT)
        End Try
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim sDirectory As String = sBackupFolder
            Dim dtNow As DateTime = Now

            ' This folder is settled and created before any session is touched, so a bad path
            ' returns while the database is still attached.
            If sDirectory = String.Empty Then
                sDirectory = System.Environment.CurrentDirectory
            End If
            If Not Directory.Exists(sDirectory) Then
                Try
                    Dim dirInfo As DirectoryInfo = Directory.CreateDirectory(sDirectory)
                Catch e As Exception
                    ErrorMessage("DbBackup", e.Message)
                    Return (RetCode.RET_CANT_CREATE_DIR)
                End Try
            End If
            ' A trailing backslash lets later names be appended by plain concatenation.
            If Not sDirectory.EndsWith("\") Then
                sDirectory += "\"
            End If
            ' Requires RalvavanUserChoice to be a valid index into RalvavanUsers, which is set in
            ' wpEnum_CloseFromNext.
            Dim dbuser As DbUser = RalvavanUsers(RalvavanUserChoice)
            Dim db As DBase = dbuser.DB
            ' The flags of an earlier backup of this database don't count for this one.
            db.IsDetached = False
            db.IsBackuped = False
            ' All other sessions must be gone before the detach. A failure here returns before the
            ' detach, leaving the database attached and unchanged.
            Dim ret As RetCode = KillSessions(conn, db)

            If ret <> RetCode.RET_SUCCESS Then
                ErrorMessage("DbBackup", "Couldn't kill users sessions before backup" + ControlChars.NewLine + "MS SQL database " + db.Database)
                Return (ret)
            End If
            ' DetachScript and AttachScript come from DBase. IsDetached is set only after the
            ' detach succeeds, and it is the only thing the Reattach block checks.
            Dim sqlDetach As New SqlCommand(db.DetachScript, conn)
            Try
                sqlDetach.ExecuteNonQuery()
                Utilities.LogWrite(Utilities.LogEventType.Information, "DbBackup: Database " + db.Database + " detached")
                db.IsDetached = True
            Catch e As Exception
                Utilities.LogWrite(Utilities.LogEventType.SingleError, "DbBackup: Couldn't detach database " _
                         + db.Database)
                ErrorMessage("DbBackup", e.Message)
                GoTo Reattach
            End Try
            ' The folder name is the database name followed by a four-digit year and two-digit
            ' month and day, joined by underscores, such as PCSec12_yyyy_MM_dd. Backups taken on
            ' the same day share one folder.
            Dim backupDirName As String = sDirectory + db.Database + "_" + dtNow.Year.ToString("d4") + "_" + dtNow.Month.ToString("d2") + "_" + dtNow.Day.ToString("d2")
            If Not Directory.Exists(backupDirName) Then
                Try
                    Dim dirInfo As DirectoryInfo = Directory.CreateDirectory(backupDirName)
                Catch e As Exception
                    ErrorMessage("DbBackup", e.Message)
                    ' Like a copy failure: the database is reattached and not backed up.
                    GoTo Reattach
                End Try
            End If
            If Not backupDirName.EndsWith("\") Then
                backupDirName += "\"
            End If
            ' Each file is copied under its own file name. A copy left by an earlier backup that
            ' day is deleted first, because File.Copy without overwrite throws when the target
            ' exists. A failed copy stops the loop: the database's IsBackuped stays False, while
            ' files already copied keep their own IsBackuped True.
            For Each dbFile As DBFile In db.Files
                Dim sBackupFileName As String = backupDirName + Path.GetFileName(dbFile.FileName)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  DbBackup: Backup folder " + backupDirName)
                Try
                    If (File.Exists(sBackupFileName)) Then
                        Utilities.LogWrite(Utilities.LogEventType.Information, "  DbBackup: File " + Path.GetFileName(sBackupFileName) + " already exists and will overwrite")
                        File.Delete(sBackupFileName)
                    End If
                    File.Copy(dbFile.FileName, sBackupFileName)
                    Utilities.LogWrite(Utilities.LogEventType.Information, "  DbBackup: File " + Path.GetFileName(sBackupFileName) + " successfully copied")
                    dbFile.IsBackuped = True
                Catch e As Exception
                    ErrorMessage("DbBackup", e.Message)
                    GoTo Reattach
                End Try
            Next
            ' Reached only after every file has been copied.
            db.IsBackuped = True
            Utilities.LogWrite(Utilities.LogEventType.Information, "DbBackup: Database " + db.Database + " successfully backed up")
' Reached both by falling through after a full backup and by GoTo from the detach, folder and copy
' failures.
Reattach:
            ' After a detach failure IsDetached is still False here, so nothing is attached. An
            ' attach failure is caught by the outer handler, which returns RET_GLOBAL_EXCEPTION.
            If db.IsDetached Then
                Dim sqlAttach As New SqlCommand(db.AttachScript, conn)
                sqlAttach.ExecuteNonQuery()
                Utilities.LogWrite(Utilities.LogEventType.Information, "DbBackup: Database " + db.Database + " attached")
            End If
        Catch e As Exception
            Utilities.LogWrite(Utilities.LogEventType.SingleError, "DbBackup: Global: " + e.Message())
            Return (RetCode.RET_GLOBAL_EXCEPTION)
        Finally
            Me.Cursor = Cursors.Default
            conn.Close()
        End Try
        Return (RetCode.RET_SUCCESS)
    End Function

    ''' <summary>
    ''' Fills the server list as if Button1 had been clicked, then chooses the default folder. It
    ''' starts at Documents and descends into sDefaultRalvavanFolder and then sDefaultBackupFolder,
    ''' each only if it exists. The backup and import text boxes both start with the same path.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Button1_Click(Nothing, e)
        ' The designer text holds the literal characters \r\n, which are replaced here with a real
        ' line break.
        Label17.Text = Label17.Text.Replace("\r\n", ControlChars.CrLf)
        Dim MyDoc As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        If Not MyDoc.EndsWith("\") Then
            MyDoc = MyDoc + "\"
        End If
        If (Directory.Exists(MyDoc + sDefaultRalvavanFolder)) Then
            MyDoc = MyDoc + sDefaultRalvavanFolder + "\"
            If (Directory.Exists(MyDoc + sDefaultBackupFolder)) Then
                MyDoc = MyDoc + sDefaultBackupFolder + "\"
            End If
        End If
        sBackupFolder = MyDoc
        sImportFolder = MyDoc
        TextBox4.Text = sBackupFolder
        TextBox2.Text = sImportFolder
    End Sub

    ''' <summary>
    ''' Rebuilds the server combo from FillSQLList and selects the first entry. When nothing was
    ''' found, it clears the text so the user can type a server name.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim iCnt As Integer = FillSQLList()
            ComboBox1.Items.Clear()
            For Each sSQLServer As String In SQLServerArray
                ComboBox1.Items.Add(sSQLServer)
            Next
            If iCnt > 0 Then
                ComboBox1.SelectedIndex = 0
            Else
                ComboBox1.Text = ""
            End If
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Checks the typed server, reads every user account and every database with the sPicture file
    ''' prefix, pairs users with databases, and fills ListView1. Each failure shows a message and
    ''' sets e.Page back to wpConnect so the wizard stays on this page. Exit Try leaves early, and
    ''' the Finally still closes the connection and restores the cursor. RalvavanUsers is cleared
    ''' first, so repeated attempts don't pile up entries.
    ''' </summary>
    Private Sub wpConnect_CloseFromNext(ByVal sender As Object, ByVal e As Gui.Wizard.PageEventArgs) Handles wpConnect.CloseFromNext
        sSQLServer = ComboBox1.Text.Trim()
        If sSQLServer = String.Empty Then
            ErrorMessage("wpConnect_CloseFromNext", "Please fill SQL server name!")
            ComboBox1.Focus()
            e.Page = wpConnect
            Exit Sub
        End If
        Utilities.LogWrite(Utilities.LogEventType.Information, "  SQL server: " + sSQLServer)
        Dim SQLconn As New SqlConnection()
        Dim sConnStr As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" & sSQLServer & """;"
        Dim dblist As New ArrayList()
        Dim users As New ArrayList()
        Dim databases As New ArrayList()

        SQLconn.ConnectionString = sConnStr
        RalvavanUsers.Clear()

        Try
            Me.Cursor = Cursors.WaitCursor
            SQLconn.Open()

            'Mommy, the tables?!
            Dim sqlScript As String = "use pcsecretary"
            ' The user table is read from the pcsecretary database. A server without that database
            ' throws here, and the outer handler reports it.
            Dim sqlUse As New SqlCommand(sqlScript, SQLconn)
            sqlUse.ExecuteNonQuery()

            'User account
            Dim sUserQuery As String = "SELECT UserID, Email, FirstName, LastName FROM UserTable with (nolock) order by UserID"
            ' UserID is read with GetInt64, so the column must hold a 64-bit integer. Null email
            ' or name columns leave those DbUser fields unset.
            Dim sqlUsers As New SqlCommand(sUserQuery, SQLconn)
            Dim userReader As SqlDataReader
            userReader = sqlUsers.ExecuteReader()
            While userReader.Read()
                Dim OneUser As New DbUser
                OneUser.UserId = userReader.GetInt64(0)
                If Not userReader.IsDBNull(1) Then
                    OneUser.Email = userReader.GetString(1)
                End If
                If Not userReader.IsDBNull(2) Then
                    OneUser.FirstName = userReader.GetString(2)
                End If
                If Not userReader.IsDBNull(3) Then
                    OneUser.LastName = userReader.GetString(3)
                End If
                users.Add(OneUser)
            End While
            userReader.Close()
            sqlUsers.Dispose()
            If (users.Count = 0) Then
                ErrorMessage("wpConnect_CloseFromNext", "Can't find any user account!")
                ComboBox1.Focus()
                e.Page = wpConnect
                Exit Try
            End If

            'Enumerate database list
            Dim sqlCommand As New SqlCommand("exec sp_databases", SQLconn)
            Dim sqlReader As SqlDataReader
            sqlReader = sqlCommand.ExecuteReader()
            While sqlReader.Read()
                Dim sDB As New DBase()
                sDB.Database = sqlReader.GetString(0)
                dblist.Add(sDB)
            End While
            sqlReader.Close()
            sqlCommand.Dispose()
            'Db list enumerated

            'Enum all ralvavan databases
            For Each dbase As DBase In dblist
                ' Same file scan as EnumDatabases, repeated on this connection so that the
                ' matching DBase entries and their DBFile lists are kept for the pairing below.
                Dim sqlUse2 As New SqlCommand("use [" + dbase.Database.Replace("]", "]]") + "]", SQLconn)
                sqlUse2.ExecuteNonQuery()
                Dim sqlCmd2 As New SqlCommand("exec sp_helpfile", SQLconn)
                Dim bIsRalvavan As Boolean = False
                Dim infoDB As DBase
                Dim sqlReader2 As SqlDataReader
                sqlReader2 = sqlCmd2.ExecuteReader()
                While sqlReader2.Read()
                    Dim sFileName As String = sqlReader2.GetString(2)
                    Dim sSize As String = sqlReader2.GetString(4)
                    Dim sUsage As String = sqlReader2.GetString(7)
                    sFileName = sFileName.Trim()
                    sUsage = sUsage.Trim()
                    Dim sName As String = Path.GetFileName(sFileName)
                    If sName.Length > nPicture Then
                        Dim sSmallName As String = sName.Substring(0, nPicture)
                        sSmallName = sSmallName.ToLower()
                        If sSmallName = sPicture Then
                            If Not bIsRalvavan Then
                                infoDB = New DBase
                                infoDB.Database = dbase.Database
                                bIsRalvavan = True
                            End If
                            Dim newFile As New DBFile()
                            newFile.Logfile = IIf(sUsage = "data only", False, True)
                            newFile.FileName = sFileName
                            newFile.FileSize = Val(sSize)
                            infoDB.Add(newFile)
                        End If
                    End If
                End While
                sqlReader2.Close()
                If bIsRalvavan Then
                    databases.Add(infoDB)
                End If
            Next
            dblist.Clear()
            If (databases.Count = 0) Then
                ErrorMessage("wpConnect_CloseFromNext", "Can't find any RALVAVAN database!")
                ComboBox1.Focus()
                e.Page = wpConnect
                Exit Try
            End If

            'Make list of users which has RALVAVAN database
            For Each DbUser1 As DbUser In users
                ' A user's database is the one named "PCSec" plus the UserId, ignoring case.
                ' UserId 12 matches PCSec12 or pcsec12 but not PCSec120. Only the first match is
                ' taken, and users without a database are left out.
                Dim sName As String = String.Format("PCSec{0}", DbUser1.UserId)
                sName = sName.ToLower()
                For Each DBase1 As DBase In databases
                    Dim sDBName As String = DBase1.Database.ToLower()
                    If sName = sDBName Then
                        Dim OneDbUser As DbUser = DbUser1
                        OneDbUser.DB = DBase1
                        RalvavanUsers.Add(OneDbUser)
                        Exit For
                    End If
                Next
            Next
            databases.Clear()
            If (RalvavanUsers.Count = 0) Then
                ErrorMessage("wpConnect_CloseFromNext", "Can't find any RALVAVAN user database!")
                ComboBox1.Focus()
                e.Page = wpConnect
                Exit Try
            End If

            'Fill ListView
            Dim nIdx As Integer = 0
            ListView1.Items.Clear()
            For Each DbUser1 As DbUser In RalvavanUsers
                Dim item As New ListViewItem(DbUser1.UserId.ToString())
                ' Rows alternate between image 0 and image 1.
                item.ImageIndex = nIdx Mod 2
                item.SubItems.Add(DbUser1.Email)
                item.SubItems.Add(DbUser1.FirstName)
                item.SubItems.Add(DbUser1.LastName)
                ListView1.Items.Add(item)
                nIdx += 1
            Next
            ListView1.Focus()
            ' RalvavanUsers is not empty at this point, so row 0 exists. Preselecting it gives
            ' wpEnum a selection by default.
            ListView1.Items(0).Selected = True
        Catch ex As Exception
            ' Unexpected errors show the full exception text, including the stack trace.
            ErrorMessage("wpConnect_CloseFromNext", ex.ToString())
            ComboBox1.Focus()
            e.Page = wpConnect
        Finally
            SQLconn.Close()
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Opens the folder browser at the current backup path, but only if that folder exists. The
    ''' chosen path goes back into TextBox4, which wpEnum_CloseFromNext reads.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        FolderBrowserDialog1.Description = "Browse for backup folder:"
        If (Directory.Exists(TextBox4.Text.Trim())) Then
            FolderBrowserDialog1.SelectedPath = TextBox4.Text.Trim()
        End If
        Dim dr As DialogResult = FolderBrowserDialog1.ShowDialog()
        If dr = DialogResult.OK Then
            TextBox4.Text = FolderBrowserDialog1.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' The backup folder box and its browse button are enabled or disabled together with the flag.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        bBackupRequires = CheckBox1.Checked
        TextBox4.Enabled = bBackupRequires
        Button3.Enabled = bBackupRequires
    End Sub

    ''' <summary>
    ''' Maps the selected list row back to RalvavanUsers by UserId text. MultiSelect is off, so at
    ''' most one row is selected.
    ''' </summary>
    Private Sub wpEnum_CloseFromNext(ByVal sender As Object, ByVal e As Gui.Wizard.PageEventArgs) Handles wpEnum.CloseFromNext
        'Find choicen user
        Dim nUserId As Int32 = -1

        ' item.Text is converted implicitly to Int32. With no row selected, nUserId stays -1.
        For i As Int32 = 0 To ListView1.Items.Count - 1 Step 1
            Dim item As ListViewItem = ListView1.Items(i)
            If item.Selected Then
                nUserId = item.Text
                Exit For
            End If
        Next

        'Find sIdx
        RalvavanUserChoice = -1
        ' UserId is compared numerically, so row text "12" matches UserId 12.
        For i As Int32 = 0 To RalvavanUsers.Count - 1 Step 1
            Dim OneDbUser As DbUser = RalvavanUsers(i)
            If OneDbUser.UserId = nUserId Then
                RalvavanUserChoice = i
                Exit For
            End If
        Next

        ' With backup turned off, the page closes with only RalvavanUserChoice set.
        If bBackupRequires Then
            'Try backup old user database
            sBackupFolder = TextBox4.Text.Trim()
            ' An empty folder is allowed and passed on to DbBackup. Only a non-empty path that
            ' doesn't exist keeps the wizard on this page.
            If Not sBackupFolder = String.Empty Then
                If Not Directory.Exists(sBackupFolder) Then
                    ErrorMessage("wpBrowse_CloseFromNext", "Backup folder " + sBackupFolder + " doesn't exists")
                    ComboBox1.Focus()
                    e.Page = wpEnum
                    Exit Sub
                End If
            End If
            ' DbBackup returns RET_SUCCESS even when copying failed after the detach. So the
            ' chosen database's IsBackuped flag is also checked before the wizard may move on.
            Dim ret As RetCode = DbBackup(sSQLServer)
            If ret <> RetCode.RET_SUCCESS Then
                ListView1.Focus()
                e.Page = wpEnum
                Exit Sub
            Else
                Dim sel As DbUser = RalvavanUsers(RalvavanUserChoice)
                Dim db As DBase = sel.DB
                If db.IsBackuped Then
                    Utilities.LogWrite(Utilities.LogEventType.Information, "Backup succesfully completed")
                Else
                    ErrorMessage("wpEnum_CloseFromNext", "Couldn't backup RALVAVAN user database " + ControlChars.NewLine _
                        + db.Database)
                    ListView1.Focus()
                    e.Page = wpEnum
                    Exit Sub
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like Button3_Click, but for the import folder in TextBox2.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        FolderBrowserDialog1.Description = "Browse for database folder:"
        If (Directory.Exists(TextBox2.Text.Trim())) Then
            FolderBrowserDialog1.SelectedPath = TextBox2.Text.Trim()
        End If
        Dim dr As DialogResult = FolderBrowserDialog1.ShowDialog()
        If dr = DialogResult.OK Then
            TextBox2.Text = FolderBrowserDialog1.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Imports a set of backed-up database files over the selected user's database. The files in
    ''' the import folder are checked as one consistent set, and the user confirms if the Id
    ''' differs. Then sessions are killed, the database is detached, the files are copied beside the
    ''' database's first file under renamed names, and sp_attach_db attaches them. Each failure
    ''' keeps the wizard on wpBrowse; on success TextBox3 reports the result.
    ''' </summary>
    Private Sub wpBrowse_CloseFromNext(ByVal sender As Object, ByVal e As Gui.Wizard.PageEventArgs) Handles wpBrowse.CloseFromNext
        sImportFolder = TextBox2.Text.Trim()
        Dim sDirectory As String = sImportFolder
        Dim SQLconn As New SqlConnection()
        If sDirectory = String.Empty Then
            sDirectory = Directory.GetCurrentDirectory()
        End If
        Dim arrDBs As New ArrayList()
        Try
            ' The pattern sPicture + "*.*" matches file names without regard to case on Windows,
            ' so PCSec12.mdf is found.
            Dim MdfFiles As String() = Directory.GetFiles(sDirectory, sPicture + "*.*")
            If (MdfFiles.Length = 0) Then
                ErrorMessage("wpBrowse_CloseFromNext", "Couldn't find backup RALVAVAN database!")
                TextBox2.Focus()
                e.Page = wpBrowse
                Exit Sub
            End If
            Dim sPCSec As String = "pcsec"
            Dim sLDF As String = ".ldf"
            Dim sMDF As String = ".mdf"
            Dim nBackupId As Int32 = -1
            Dim nPCSecLen As Int32 = sPCSec.Length
            For Each sDBFile As String In MdfFiles
                Dim sOneFile As String = Path.GetFileNameWithoutExtension(sDBFile)
                Dim sExt As String = Path.GetExtension(sDBFile).Trim().ToLower()
                ' Only .mdf and .ldf files count. Any other file is logged and skipped without
                ' failing the page.
                If Not sExt = sLDF And Not sExt = sMDF Then
                    Utilities.LogWrite(Utilities.LogEventType.Information, _
                                 "wpBrowse_CloseFromNext: wrong DB file extension ")
                    Utilities.LogWrite(Utilities.LogEventType.Information, _
                                                    "wpBrowse_CloseFromNext: " + sDBFile)
                    Continue For
                End If
                ' The Id comes from the text before the first underscore. "PCSec12_log" gives
                ' "PCSec12", prefix "pcsec" and number 12. A name without an underscore uses the
                ' whole name, so "PCSec12" also gives 12.
                Dim ary As String() = Split(sOneFile, "_")
                Dim sDBName As String = ary(0).Trim()
                ' The name must be longer than the prefix so at least one character is left for
                ' the number.
                If Not Len(sDBName) > nPCSecLen Then
                    ErrorMessage("wpBrowse_CloseFromNext", _
                                 "Wrong backup RALVAVAN database file name (length)!" + ControlChars.NewLine + sOneFile)
                    TextBox2.Focus()
                    e.Page = wpBrowse
                    Exit Sub
                End If
                Dim sPCSecName As String = sDBName.Substring(0, nPCSecLen).Trim().ToLower()
                If Not sPCSecName = sPCSec Then
                    ErrorMessage("wpBrowse_CloseFromNext", _
                                 "Wrong backup RALVAVAN database file name (name)!" + ControlChars.NewLine + sOneFile)
                    TextBox2.Focus()
                    e.Page = wpBrowse
                    Exit Sub
                End If
                Dim sDBNum As String = sDBName.Substring(nPCSecLen).Trim()
                Dim nDBNum As Int32
                Try
                    ' Text that is not a number, such as "AB" from "PCSecAB", throws here and
                    ' rejects the folder.
                    nDBNum = Convert.ToInt32(sDBNum)
                Catch ex As Exception
                    ErrorMessage("wpBrowse_CloseFromNext", _
                                 "Wrong backup RALVAVAN database file name (number)!" + ControlChars.NewLine + sOneFile)
                    TextBox2.Focus()
                    e.Page = wpBrowse
                    Exit Sub
                End Try
                ' The first valid file sets nBackupId. Any later file with a different number
                ' rejects the whole folder, so files from two users can't be mixed.
                If nBackupId <> -1 Then
                    If Not nDBNum = nBackupId Then
                        ErrorMessage("wpBrowse_CloseFromNext", _
                                     "Wrong backup RALVAVAN database name (several Id)!" + ControlChars.NewLine + sOneFile)
                        TextBox2.Focus()
                        e.Page = wpBrowse
                        Exit Sub
                    End If
                Else
                    nBackupId = nDBNum
                End If
                arrDBs.Add(sDBFile)
            Next
            ' At least two valid files are required. The count does not look at extensions, so one
            ' data file plus one log file is enough.
            If arrDBs.Count < 2 Then
                ErrorMessage("wpBrowse_CloseFromNext", _
                             "Not enough files(" + arrDBs.Count.ToString + ") for backup RALVAVAN database!")
                TextBox2.Focus()
                e.Page = wpBrowse
                Exit Sub
            End If
            Dim dbuser As DbUser = RalvavanUsers.Item(RalvavanUserChoice)
            ' When the backup Id differs from the selected user's UserId, the user must agree,
            ' because the files will be renamed to the selected user's Id.
            Dim bSameUserId As Boolean = IIf(nBackupId = dbuser.UserId, True, False)
            Dim db As DBase = dbuser.DB
            If Not bSameUserId Then
                Dim dr As DialogResult = MsgBox("Do you import database with another UserId = " + _
                                                dbuser.UserId.ToString + "?", _
                                                MsgBoxStyle.YesNo, "RALVAVAN import wizard")
                If Not dr = DialogResult.Yes Then
                    Utilities.LogWrite(Utilities.LogEventType.Information, _
                                 "wpBrowse_CloseFromNext: RALVAVAN database UserId(" + nBackupId.ToString() + _
                                 ") not equal UserId(" + dbuser.UserId.ToString + " - user cancel import")
                    TextBox2.Focus()
                    e.Page = wpBrowse
                    Exit Sub
                End If
            End If
            Dim sConnStr As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" & sSQLServer & """;"
            SQLconn.ConnectionString = sConnStr
            Try
                SQLconn.Open()
            Catch ex As Exception
                ErrorMessage("wpBrowse_CloseFromNext", _
                     "Can't connect to database " + sSQLServer)
                TextBox2.Focus()
                e.Page = wpBrowse
                Exit Sub
            End Try
            ' The live database must have no other sessions and must be detached before its files
            ' can be overwritten.
            Dim ret As RetCode = KillSessions(SQLconn, db)
            If ret <> RetCode.RET_SUCCESS Then
                ErrorMessage("wpBrowse_CloseFromNext", _
                     "Couldn't kill users sessions before backup" + ControlChars.NewLine + "MS SQL database " + db.Database)
                e.Page = wpBrowse
                Exit Sub
            End If
            Dim sqlDetach As New SqlCommand(db.DetachScript, SQLconn)
            Try
                sqlDetach.ExecuteNonQuery()
                Utilities.LogWrite(Utilities.LogEventType.Information, _
                             "wpBrowse_CloseFromNext: Database " + db.Database + " detached")
                db.IsDetached = True
            Catch ex As Exception
                SQLconn.Close()
                ErrorMessage("wpBrowse_CloseFromNext", _
                     "Can't detach database " + db.Database)
                Utilities.LogWrite(Utilities.LogEventType.SingleError, _
                             "wpBrowse_CloseFromNext: " + ex.Message)
                TextBox2.Focus()
                e.Page = wpBrowse
                Exit Sub
            End Try
            Dim dbf As DBFile = db.Files(0)  'Primary dbfile
            Dim bWasException As Boolean = False
            ' All copies go into the folder of the database's first file, so the imported files
            ' take the place of the live ones.
            Dim sFolder As String = Path.GetDirectoryName(dbf.FileName)
            If Not sFolder.EndsWith("\") Then
                sFolder += "\"
            End If
            ' sp_attach_db receives the database name and one @filenameN parameter per copied
            ' file, where N counts from 1 in arrDBs order.
            Dim sql As String = "exec sp_attach_db @dbname='" + db.Database + "', "
            Dim i As Integer = 0
            For Each sDBFile As String In arrDBs
                i += 1
                Dim sNewDBFilePath As String = sFolder + Path.GetFileName(sDBFile)
                sNewDBFilePath = sNewDBFilePath.ToLower()
                ' The whole path is lowercased, and "pcsec" plus the backup Id is replaced with
                ' "pcsec" plus the user's Id. With backup Id 7 and user 12, "pcsec7_log.ldf"
                ' becomes "pcsec12_log.ldf".
                sNewDBFilePath = sNewDBFilePath.Replace("pcsec" + nBackupId.ToString(), "pcsec" + dbuser.UserId.ToString())
                ' A source file that already sits at the target path is skipped, so it is not
                ' deleted just before it would be copied.
                If sDBFile.Trim.ToLower = sNewDBFilePath.Trim.ToLower Then
                    Continue For
                End If
                ' An existing target, such as the detached live file, is deleted first, because
                ' File.Copy without overwrite throws when the target exists.
                If File.Exists(sNewDBFilePath) Then
                    Try
                        File.Delete(sNewDBFilePath)
                        Utilities.LogWrite(Utilities.LogEventType.Information, _
                                     "wpBrowse_CloseFromNext: File '" + sNewDBFilePath + "' deleted")
                    Catch ex As Exception
                        bWasException = True
                        ErrorMessage("wpBrowse_CloseFromNext", _
                            "Can't delete database file " + sNewDBFilePath)
                        Utilities.LogWrite(Utilities.LogEventType.SingleError, _
                                     "wpBrowse_CloseFromNext: " + ex.Message)
                        Exit For
                    End Try
                End If
                Try
                    File.Copy(sDBFile, sNewDBFilePath)
                    Utilities.LogWrite(Utilities.LogEventType.Information, _
                            "wpBrowse_CloseFromNext: Backup file '" + sDBFile + "' copied as '" + _
                            sNewDBFilePath + "'")
                Catch ex As Exception
                    bWasException = True
                    ErrorMessage("wpBrowse_CloseFromNext", _
                        "Can't copy database file " + sNewDBFilePath)
                    Utilities.LogWrite(Utilities.LogEventType.SingleError, _
                             "wpBrowse_CloseFromNext: " + ex.Message)
                    Exit For
                End Try
                sql += String.Format("@filename{0}='{1}',", _
                             i, sNewDBFilePath)
            Next
            ' Removes the comma left after the last @filename parameter.
            If sql.EndsWith(",") Then
                Dim sLen As Int32 = sql.Length
                sql = sql.Substring(0, sLen - 1)
            End If
            If bWasException Then
                ' The database is attached again on its own files, so it is not left detached.
                Try
                    Call New SqlCommand(db.AttachScript, SQLconn).ExecuteNonQuery()
                Catch ex As Exception
                    Utilities.LogWrite(Utilities.LogEventType.SingleError, _
                                 "wpBrowse_CloseFromNext: " + ex.Message)
                End Try
                SQLconn.Close()
                ErrorMessage("wpBrowse_CloseFromNext", _
                    "Couldn't set attach conditions for database " + db.Database)
                TextBox2.Focus()
                e.Page = wpBrowse
                Exit Sub
            End If
            Try
                ' A failed attach closes the connection, shows the error and keeps the wizard on
                ' wpBrowse.
                Dim sqlAttach As New SqlCommand(sql, SQLconn)
                sqlAttach.ExecuteNonQuery()
                Utilities.LogWrite(Utilities.LogEventType.Information, _
                             "wpBrowse_CloseFromNext: " + db.Database + " attached")
            Catch ex As Exception
                SQLconn.Close()
                ErrorMessage("wpBrowse_CloseFromNext", _
                     "Can't attach database " + db.Database)
                TextBox2.Focus()
                e.Page = wpBrowse
                Exit Sub
            End Try
            ' Reports success, and adds the Id change when the files came from a different user.
            TextBox3.Text = "Successfully imported database " + db.Database
            If Not bSameUserId Then
                TextBox3.Text += ControlChars.NewLine
                TextBox3.Text += String.Format("Imported database id {0} changed to {1}", _
                                               nBackupId, dbuser.UserId)
            End If
        Catch ex As Exception
            ErrorMessage("wpBrowse_CloseFromNext", ex.Message)
            TextBox2.Focus()
            e.Page = wpBrowse
        End Try
    End Sub

End Class
