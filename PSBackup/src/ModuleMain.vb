' Backs up SQL Server databases that have a file whose name starts with pcsec. For each such
' database it detaches the database, copies its files into a dated folder and attaches it again.
' Main logs start-up and stops if another copy of the same executable is running. It then reads
' settings and finds a server it can reach. With an install switch it writes first-time settings
' instead of running a backup. Backup fills the module-level ralvavandb list, and Main then judges
' success from each entry's IsBackuped flag, advancing the saved backup date only when every found
' database was copied.
Option Strict On

Imports System.Data.SqlClient

Module ModuleMain

    ''' <summary>
    ''' Used only in install mode, which builds the path Personal folder\RALVAVAN Saved Files\SQL
    ''' backup\ as the default backup folder.
    ''' </summary>
    Public Const sDefaultRalvavanFolder As String = "RALVAVAN Saved Files"
    Public Const sDefaultBackupFolder As String = "SQL backup"
    ''' <summary>
    ''' Holds the DBase entries that Backup found, and Main reads it afterwards. Nothing in this
    ''' module clears it, so it is meant to be filled by one Backup call per run.
    ''' </summary>
    Public ralvavandb As New ArrayList()
    ''' <summary>
    ''' Main keeps these in nRetCode.
    ''' </summary>
    Public Enum RetCode As Integer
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
    End Enum

    Function RunningInstance() As Process
        ' Returns Nothing if no other instance is running

        Dim Current As Process = Diagnostics.Process.GetCurrentProcess
        ' Processes are found by name, then only one running from this program's file counts.
        Dim Processes() As Process = Diagnostics.Process.GetProcessesByName(Current.ProcessName) ' Get all instances of this app
        Dim Process As Process
        For Each Process In Processes
            ' Compare full file name
            If Process.Id <> Current.Id Then
                ' Forward slashes in this assembly's path become backslashes, and then the whole
                ' path is compared exactly, case included, with the other process's main module
                ' path. A same-named process started from another file is therefore not counted.
                If System.Reflection.Assembly.GetExecutingAssembly.Location.Replace("/", "\") = _
                   Process.MainModule.FileName Then
                    '' Return other existing instance
                    Return Process
                End If
            End If
        Next
        '' Return nothing if no you are the only instance
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns a RetCode and, through ralvavandb, leaves per-database IsBackuped flags that Main
    ''' uses to decide success.
    ''' </summary>
    Function Backup(ByRef m_Settings As BackupSettings) As RetCode

        Dim sql2 As New SqlClient.SqlConnection()
        ' Uses Windows authentication and wraps the server name in double quotes. Main builds the
        ' same string for its connection tests.
        Dim sConString As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" + m_Settings.sSQLServer + """;"
        Dim nSpid As Integer = -1


        Dim DBList As New ArrayList()
        'Detect database(s)
        Dim sInfomadb As String = "pcsec"
        ' The prefix is 5 characters long. A file named "PCSEC_Data.mdf" gives the prefix "PCSEC",
        ' which lowercases to "pcsec" and matches. A file named exactly "pcsec" fails the length
        ' test below and is skipped.
        Dim nLen As Integer = sInfomadb.Length()

        sql2.ConnectionString = sConString

        ' If the connection cannot be opened, the method returns before the Try that closes the
        ' connection in its Finally, so no database is touched.
        Try
            sql2.Open()
        Catch ex As Exception
            LogWrite(LogEventType.SingleError, "Backup: Connect: " + ex.Message)
            Return RetCode.RET_CANT_CONNECT
        End Try


        Try
            Dim cmd As SqlCommand

            ' All names are read and the reader is closed before any per-database command runs,
            ' because this connection has only one reader open at a time.
            cmd = New SqlCommand("exec sp_databases", sql2)
            Dim sdr As SqlDataReader = cmd.ExecuteReader()
            While (sdr.Read())
                Dim db As New DBase
                db.Database = sdr.GetString(0)
                DBList.Add(db)
            End While
            sdr.Close()
            cmd.Dispose()

            Dim curdb As DBase
            For Each curdb In DBList
                Dim cmd2 As SqlCommand
                ' Doubling any closing bracket keeps a name that contains ] as one quoted
                ' identifier. Switching the current database makes sp_helpfile below list that
                ' database's files.
                cmd2 = New SqlCommand("use [" + curdb.Database.Replace("]", "]]") + "]", sql2)
                cmd2.ExecuteNonQuery()
                cmd2 = New SqlCommand("exec sp_helpfile", sql2)

                Dim helpFileReader As SqlDataReader

                Dim bIsRalvavanDb As Boolean = False
                Dim infoDb As DBase

                helpFileReader = cmd2.ExecuteReader()
                While (helpFileReader.Read())
                    ' In the sp_helpfile result, column 2 is the physical file path, column 4 is
                    ' the size text and column 7 is the usage.
                    Dim sFilePath As String = helpFileReader.GetString(2)
                    Dim sSize As String = helpFileReader.GetString(4)
                    Dim sUsage As String = helpFileReader.GetString(7)

                    sFilePath = sFilePath.Trim()
                    sUsage = sUsage.Trim()

                    Dim sFileName As String = System.IO.Path.GetFileName(sFilePath)

                    If sFileName.Length > nLen Then
                        Dim sPref As String = sFileName.Substring(0, nLen)
                        sPref = sPref.ToLower()

                        If sPref = sInfomadb Then
                            ' The DBase is created on the first matching file only, so every
                            ' matching file of one database is added to the same entry.
                            If Not bIsRalvavanDb Then
                                infoDb = New DBase
                                infoDb.Database = curdb.Database
                                bIsRalvavanDb = True
                            End If
                            Dim newFile As New DBFile()
                            ' Any usage other than "data only" marks the file as a log file.
                            newFile.Logfile = CType(IIf(sUsage = "data only", False, True), Boolean)
                            newFile.FileName = sFilePath
                            ' Val reads the leading number of the size text, so "2048 KB" becomes
                            ' 2048.
                            newFile.FileSize = CLng(Val(sSize))
                            infoDb.Add(newFile)
                        End If
                    End If
                End While
                helpFileReader.Close()
                ' A database with no file that starts with the prefix is left out and is never
                ' detached.
                If bIsRalvavanDb Then
                    ralvavandb.Add(infoDb)
                End If
            Next

            If ralvavandb.Count = 0 Then
                LogWrite(LogEventType.Information, "Backup: Not found any ralvavan database (pcsec*)!")
                Return RetCode.RET_NO_DB_FOUND
            End If

            DBList.Clear() 'We don't need this list more
            Dim sBackupFolder As String = m_Settings.sBackupFolder
            Dim dtNow As DateTime = Now

            ' An empty folder setting falls back to the process's current directory.
            If sBackupFolder = String.Empty Then
                sBackupFolder = System.Environment.CurrentDirectory
            End If
            If Not System.IO.Directory.Exists(sBackupFolder) Then
                Try
                    System.IO.Directory.CreateDirectory(sBackupFolder)
                Catch ex As Exception
                    LogWrite(LogEventType.SingleError, "Backup: Folder: " + ex.Message)
                    Return RetCode.RET_CANT_CREATE_DIR
                End Try
            End If

            If Not sBackupFolder.EndsWith("\") Then
                sBackupFolder = sBackupFolder + "\"
            End If
            nSpid = -1
            Dim GetSpid As New SqlCommand("select @@spid", sql2)
            Dim UseMaster As New SqlCommand("use master", sql2)
            Try
                ' Reads this connection's own session id before the later kill pass, so that pass
                ' can leave it out. Switching to master means this connection is not using any
                ' database it detaches.
                nSpid = Convert.ToInt16(GetSpid.ExecuteScalar())
                UseMaster.ExecuteNonQuery()
            Catch ex As Exception
                LogWrite(LogEventType.SingleError, "Backup: @@SPID: " + ex.Message)
                Return RetCode.RET_WRONG_SPID
            End Try

            ' Each database goes through the same steps in order: kill its sessions, detach,
            ' create the folder, copy, then attach. An sp_who or KILL failure returns at once, and
            ' by then earlier databases in the loop have already been reattached.
            For Each db0 As DBase In ralvavandb

                'Kill all sessions which use the database

                Dim sessions As New ArrayList()
                Dim SpWho As New SqlCommand("exec sp_who", sql2)
                Try
                    Dim SpWhoReader As SqlDataReader = SpWho.ExecuteReader()
                    Dim curSession As DBSession
                    While (SpWhoReader.Read())
                        curSession = New DBSession

                        ' sp_who rows with no database name are skipped. Column 6 is the database
                        ' name and column 7 is the command.
                        If Not SpWhoReader.IsDBNull(6) Then
                            curSession.spid = SpWhoReader.GetInt16(0)
                            curSession.dbname = SpWhoReader.GetString(6)
                            curSession.cmd = SpWhoReader.GetString(7)

                            'Ignore system sessions
                            Dim sCmd As String = curSession.cmd.Trim().ToUpper()
                            If sCmd = "CHECKPOINT SLEEP" Then
                                Continue While
                            End If
                            If sCmd = "LAZY WRITER" Then
                                Continue While
                            End If
                            If sCmd = "LOCK MONITOR" Then
                                Continue While
                            End If
                            If sCmd = "SIGNAL HANDLER" Then
                                Continue While
                            End If
                            If sCmd = "KILLED/ROLLBACK" Then
                                Continue While
                            End If

                            ' Database names are compared after trimming and lowercasing, and this
                            ' connection's own session is never put on the list.
                            If curSession.spid <> nSpid AndAlso _
                               curSession.dbname.Trim().ToLower() = db0.Database.Trim().ToLower() Then
                                sessions.Add(curSession)
                            End If
                        End If
                    End While
                    SpWhoReader.Close()
                    SpWho.Dispose()

                Catch ex2 As Exception
                    LogWrite(LogEventType.SingleError, "Backup: sp_who: " + ex2.Message)
                    Return RetCode.RET_WRONG_SP_WHO
                End Try

                ' Killing sessions
                If sessions.Count > 0 Then
                    Dim ses As DBSession
                    For Each ses In sessions
                        Dim sKill As String = "KILL " + ses.spid.ToString()
                        Dim sStatus As String = "KILL " + ses.spid.ToString() + " WITH STATUSONLY"

                        Dim KillSp As New SqlCommand(sKill, sql2)
                        Dim bKilled As Boolean = False
                        Try
                            Dim Wait As Integer
                            ' If the KILL statement itself throws, the outer Catch returns
                            ' RET_WRONG_SP_WHO before this database is detached.
                            KillSp.ExecuteNonQuery()
                            Wait = 0
                            ' The status check runs every 500 ms for at most 100 rounds, about 50
                            ' seconds per session, and an exception from it is taken to mean the
                            ' session is gone.
                            While True
                                Dim CheckKill As New SqlCommand(sStatus, sql2)
                                Try
                                    CheckKill.ExecuteNonQuery()
                                    System.Threading.Thread.Sleep(500)
                                    Wait += 1
                                    If Wait = 100 Then
                                        Exit While
                                    End If
                                Catch ex10 As Exception
                                    bKilled = True ' Session does not exist
                                    Exit While
                                End Try
                            End While
                        Catch ex9 As Exception
                            LogWrite(LogEventType.SingleError, "Backup: KILL: " + ex9.Message)
                            Return RetCode.RET_WRONG_SP_WHO
                        End Try
                        ' bKilled is True only when a status check failed, which is the case
                        ' logged as killed.
                        If Not bKilled Then
                            ' A session that was never confirmed gone is only logged, and the
                            ' detach below is still attempted.
                            LogWrite(LogEventType.SingleError, "Backup: KILL: Can't kill session " + ses.spid.ToString() + " for database " + db0.Database)
                        Else
                            LogWrite(LogEventType.Information, "Backup: KILL: Session " + ses.spid.ToString() + " for database " + db0.Database + " was killed")
                        End If
                    Next
                End If

                ' DETACH 
                Dim detach As New SqlCommand(db0.DetachScript, sql2)
                Try
                    detach.ExecuteNonQuery()
                    LogWrite(LogEventType.Information, "Backup: Database " + db0.Database + " detached")
                    db0.IsDetached = True
                Catch ex5 As Exception
                    LogWrite(LogEventType.SingleError, "Backup: Detach: Couldn't detach database " + db0.Database)
                    LogWrite(LogEventType.SingleError, "Backup: Detach: " + ex5.Message)
                    ' On a detach failure, the copy and attach steps are skipped. IsBackuped stays
                    ' False, so Main counts the whole run as failed.
                    Continue For
                End Try


                'Create data-base folder
                Dim sDBFolder As String = sBackupFolder
                ' The folder is named Name_YYYY_MM_DD with zero padding, so month 3 becomes "03".
                ' dtNow is taken once, so every database in a run gets the same date suffix.
                sDBFolder += db0.Database + "_" + _
                dtNow.Year().ToString("d4") + "_" + _
                dtNow.Month().ToString("d2") + "_" + _
                dtNow.Day().ToString("d2")
                If Not System.IO.Directory.Exists(sDBFolder) Then
                    Try
                        System.IO.Directory.CreateDirectory(sDBFolder)
                    Catch ex4 As Exception
                        LogWrite(LogEventType.SingleError, "Backup: DBFolder: " + ex4.Message)
                        ' Like a copy failure: the database counts as failed and is reattached.
                        GoTo lAttach
                    End Try
                End If

                If Not sDBFolder.EndsWith("\") Then
                    sDBFolder = sDBFolder + "\"
                End If

                ' COPY
                Dim curFile As DBFile
                For Each curFile In db0.Files

                    ' The copy keeps the original file name. An existing copy is deleted first
                    ' because File.Copy without the overwrite argument throws when the target
                    ' exists.
                    Dim sBackupFile As String = sDBFolder + System.IO.Path.GetFileName(curFile.FileName)
                    LogWrite(LogEventType.Information, "  Backup: Backup folder " + sDBFolder)
                    Try
                        If System.IO.File.Exists(sBackupFile) Then
                            LogWrite(LogEventType.Information, "  Backup: File " + System.IO.Path.GetFileName(sBackupFile) + " already exists and will overwrite")
                            System.IO.File.Delete(sBackupFile)
                        End If
                        System.IO.File.Copy(curFile.FileName, sBackupFile)
                        LogWrite(LogEventType.Information, "  Backup: File " + System.IO.Path.GetFileName(sBackupFile) + " successfully copied")
                        curFile.IsBackuped = True
                    Catch ex5 As Exception
                        LogWrite(LogEventType.SingleError, "  Backup: Copy: " + ex5.Message)
                        ' The first failed copy skips the remaining files of this database. Files
                        ' already copied stay in place with their own IsBackuped set.
                        GoTo lAttach
                    End Try
                Next

                ' Reached only when every file of this database was copied.
                db0.IsBackuped = True
                LogWrite(LogEventType.Information, "Backup: Database " + db0.Database + " successfully backed up")

                ' ATTACH
lAttach:
                ' Attaching happens only when the detach succeeded. If the attach throws, the
                ' outer Catch returns RET_GLOBAL_EXCEPTION and the remaining databases are not
                ' processed.
                If db0.IsDetached Then
                    Dim sqlAttach As New SqlCommand(db0.AttachScript, sql2)
                    sqlAttach.ExecuteNonQuery()
                    LogWrite(LogEventType.Information, "Backup: Database " + db0.Database + " attached")
                End If

            Next 'curdb
        Catch ex As Exception
            LogWrite(LogEventType.SingleError, "Backup: Global: " + ex.Message)
            Return RetCode.RET_GLOBAL_EXCEPTION
        Finally
            ' Runs on every return inside the outer Try, including the early returns for missing
            ' databases, folder errors and kill errors.
            sql2.Close()
        End Try

        Return RetCode.RET_SUCCESS
    End Function

    Sub Main()

        ' Declares 
        Dim nRetCode As Integer = 0 'successfull completition
        Dim args() As String
        Dim bSettings As New BackupSettings()
        Dim bInstall As Boolean = False

        args = Environment.GetCommandLineArgs
        ' Quotes are removed and the log name is the executable's base name plus .log, so
        ' "prog.exe" becomes "prog.log".
        Dim sLogFile As String = System.IO.Path.GetFileNameWithoutExtension(args(0).Replace("""", "")) + ".log"

        LogPath(sLogFile)
        sLogFile = System.IO.Path.GetFileNameWithoutExtension(args(0).Replace("""", "")) + ".rpt"

        LogWrite(LogEventType.Information, "Ralvavan backup 1.0 started" + vbNewLine)

        If Not RunningInstance() Is Nothing Then
            'Already running
            nRetCode = RetCode.RET_ALREADY_RUNNING
            LogWrite(LogEventType.SingleError, "Initialization: Ralvavan backup already running")
            ' Jumping here skips the success block, so the backup date is not advanced.
            GoTo lFinalize
        End If

        'Read parameters
        If args.Length > 1 Then
            ' Only the first argument after the program path is checked. It matches "-install" or
            ' "/install" in any letter case, ignoring surrounding spaces.
            If args(LBound(args) + 1).Trim().ToLower() = "-install" Or args(LBound(args) + 1).Trim().ToLower() = "/install" Then
                bInstall = True
            End If
        End If

        'Read settings
        bSettings.ReadSettings(Not bInstall)

        'Define path to our program (args(0))

        bSettings.sProgramPath = args(0).Replace("""", "")
        ' When the program was started without a directory, the current directory is put in front
        ' of the name so the stored program path is complete.
        If System.IO.Path.GetDirectoryName(bSettings.sProgramPath) = "" Then
            'program was run without directory
            Dim sExeDir As String = Environment.CurrentDirectory

            If Not sExeDir.EndsWith("\") Then
                sExeDir += "\"
            End If
            bSettings.sProgramPath = sExeDir + bSettings.sProgramPath
        End If

        Dim bTestServerConnection As Boolean = False

        ' A server value of "@" skips this test and goes straight to detection.
        If bSettings.sSQLServer <> "@" Then
            'The SQL server is defined, let's test it
            Dim sql1 As New SqlClient.SqlConnection()

            Dim sConString0 As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" + bSettings.sSQLServer + """;"
            sql1.ConnectionString = sConString0
            Try
                sql1.Open()
                sql1.Close()
                bTestServerConnection = True
            Catch ex As Exception
                LogWrite(LogEventType.SingleError, "SQL server doesn't exists")
            End Try
        End If


        If Not bTestServerConnection Then
            'Detect the SQL server
            Try
                ' SQL Server 2000 or MSDE is checked first and selects "(local)". Only when it is
                ' absent is the SQLExpress named instance tried.
                If SQLDetection.isSQL2000Installed() Then
                    bSettings.sSQLServer = "(local)"
                Else
                    If SQLDetection.isSQLExpressInstalled() Then
                        bSettings.sSQLServer = "(local)\SQLExpress"
                    Else
                        LogWrite(LogEventType.SingleError, "Not found installed SQL Express 2005 or MSDE server!")
                        ' The jump saves settings without running a backup.
                        nRetCode = RetCode.RET_WRONG_DB_STRING
                        GoTo lSave
                    End If
                End If
            Finally
            End Try

            'Try to connect the SQL-server
            Dim sql1 As New SqlClient.SqlConnection()

            ' The detected name is tested the same way. If the test fails, the run skips the
            ' backup but the detected name is still saved at lSave.
            Dim sConString0 As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" + bSettings.sSQLServer + """;"
            sql1.ConnectionString = sConString0
            Try
                sql1.Open()
                sql1.Close()
                bTestServerConnection = True
            Catch ex As Exception
                LogWrite(LogEventType.SingleError, "SQL server doesn't exists")
                nRetCode = RetCode.RET_WRONG_DB_STRING
                GoTo lSave
            End Try

        End If


        ' Make initial settings
        If bInstall Then
            ' Install mode never calls Backup. It only creates the default folders and writes
            ' starting settings.
            LogWrite(LogEventType.Warning, "Initial settings creation")
            Dim sFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            If Not sFolder.EndsWith("\") Then
                sFolder += "\"
            End If
            sFolder += sDefaultRalvavanFolder

            Try
                ' Both branches end with sFolder pointing at the SQL backup folder with a trailing
                ' backslash. If the first directory creation throws, sFolder still ends at the
                ' outer folder and that path is stored.
                If Not System.IO.Directory.Exists(sFolder) Then
                    System.IO.Directory.CreateDirectory(sFolder)
                    sFolder += "\"
                    sFolder += sDefaultBackupFolder
                    sFolder += "\"
                    System.IO.Directory.CreateDirectory(sFolder)
                Else
                    sFolder += "\"
                    sFolder += sDefaultBackupFolder
                    sFolder += "\"
                    If Not System.IO.Directory.Exists(sFolder) Then
                        System.IO.Directory.CreateDirectory(sFolder)
                    End If
                End If
            Catch ex As Exception
                LogWrite(LogEventType.SingleError, "Install: " + ex.Message)
            End Try

            bSettings.sBackupFolder = sFolder
            bSettings.dBackupDate = Now
            ' Sets the last backup date one week before the current time.
            bSettings.dBackupDate = bSettings.dBackupDate.AddDays(-7)
            ' The settings are saved here and then reread with True. The GoTo below saves them
            ' once more at lSave.
            bSettings.SaveSettings()

            'Reread
            bSettings.ReadSettings(bInstall)
            LogWrite(LogEventType.Information, "Initial settings succesfully filled")
            GoTo lSave
        End If


        'Start backup
        nRetCode = Backup(bSettings)

' Reached by falling through after Backup, or by the jump from the already-running check, in which
' case nRetCode is RET_ALREADY_RUNNING.
lFinalize:

        ' PostExecute section
        If nRetCode = RetCode.RET_SUCCESS Or nRetCode = RetCode.RET_NO_DB_FOUND Then
            'Backup was successfully completed

            Dim nBackedDB As Integer = 0
            ' An empty list counts as success, which here means Backup found no matching database.
            If ralvavandb.Count = 0 Then
                'No databases was found
                bSettings.bBackupSuccess = True
            Else

                Dim db As DBase
                For Each db In ralvavandb
                    If db.IsBackuped Then
                        nBackedDB += 1
                    End If
                Next
                ' Success requires every found database to be backed up. For example, 3 databases
                ' with 2 backed up gives 2 ≠ 3, so the flag is False and the date is kept.
                bSettings.bBackupSuccess = CType(IIf(nBackedDB = ralvavandb.Count, True, False), Boolean)
            End If
        Else
            ' Any other return code, including connection, folder, kill and global failures, marks
            ' the run as failed.
            bSettings.bBackupSuccess = False
        End If

        If bSettings.bBackupSuccess Then
            bSettings.dBackupDate = Now
            LogWrite(LogEventType.Information, "Backup succesfully completed")
        End If

lSave:
        ' Every path through Main ends here, saving whatever server name, folder, date and success
        ' flag bSettings now holds.
        bSettings.SaveSettings()
        LogWrite(LogEventType.Information, "Program stopped")

    End Sub
End Module
