' Main window of a backup tool that copies the files of SQL Server databases whose file names
' start with a fixed prefix. Menu pane clicks and the Enter key dispatch to the options dialog, an
' immediate backup, the log viewer, help and about. For a backup, browBackupClick checks for
' another backup process, connects, and collects matching databases into ralvavandb. It then runs
' DoBackup on a thread-pool thread while a modal progress dialog is shown; DoBackup kills other
' sessions on each database, detaches it, copies its files through FileCopy into a dated folder
' and reattaches it. The conn, ralvavandb, progressDialog and rCode fields carry state between
' these steps, and afterwards the caller derives a success flag while Refresh_Status rebuilds the
' status list from the report file.
Option Explicit On 

Imports System.Reflection
Imports System.Threading
Imports System.Data.SqlClient

Public Class FormMain
    Inherits Form
    ''' <summary>
    ''' Opened by browBackupClick for each backup run and shared with DoBackup on the worker thread.
    ''' Its database context moves with every "use" command sent on it, and it is closed and set to
    ''' Nothing once the progress dialog returns.
    ''' </summary>
    Private conn As SqlConnection = Nothing

    '17-Jul-2006: Reporting
    Public Enum ReportCode
        ''' <summary>
        ''' Outcome worked out by Refresh_Status from the report file; it decides which of the three
        ''' status pictures is shown.
        ''' </summary>
        Indeterminate = 0
        Successfull = 1
        WithErrors = 2
    End Enum

    ''' <summary>
    ''' Result of the latest backup run. browBackupClick resets it to RET_SUCCESS before queuing
    ''' DoBackup, DoBackup overwrites it when an error stops the run, and browBackupClick returns it
    ''' once the dialog closes. Locals named rCode in other methods shadow this field.
    ''' </summary>
    Private rCode As FormMain.RetCode = FormMain.RetCode.RET_SUCCESS
    Private _statusBar As StatusBar
    ''' <summary>
    ''' Created for each backup run and handed to DoBackup as its IProgressCallback. FileCopy also
    ''' reads it directly for progress text and the abort flag, so it must exist before any copy
    ''' starts; browBackupClick disposes and clears it in its Finally.
    ''' </summary>
    Dim progressDialog As FormProgress = Nothing

    ''' <summary>
    ''' Last item selected in the menu pane, so MozPane1_KeyUp knows which action Enter should run;
    ''' Load sets it to the first item.
    ''' </summary>
    Dim mozItem As Pabo.MozBar.MozItem
    Private _files As New ArrayList

    'Interface to this
    ReadOnly Property Files() As IList
        Get
            Return (_files)
        End Get
    End Property
    ''' <summary>
    ''' Set from the dialog's abort flag inside FileCopy and from FileCopy's negated result inside
    ''' DoBackup.
    ''' </summary>
    Private bCancel As Boolean = False

    ''' <summary>
    ''' DBase entries for the matching databases found by browBackupClick. It is cleared at the
    ''' start of each run, walked by DoBackup, and read afterwards to count fully backed-up
    ''' databases.
    ''' </summary>
    Private ralvavandb As New ArrayList

    ''' <summary>
    ''' Opened by browHelpClick through the shell.
    ''' </summary>
    Dim sHelpURL As String = "http://www.backuptools.example/site/tools.shtml"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Run other instance
    Public Shared Function RunningInstance() As System.Diagnostics.Process
        ' Looks for another process with the same process name whose main module file equals this
        ' assembly's location with "/" turned into "\". The first match is returned; Nothing when
        ' no other process matches.
        Dim current As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
        Dim p As System.Diagnostics.Process
        For Each p In System.Diagnostics.Process.GetProcessesByName(current.ProcessName)
            If p.Id <> current.Id Then
                If System.Reflection.Assembly.GetExecutingAssembly. _
                  Location.Replace("/", "\") = _
                  p.MainModule.FileName Then
                    Return p
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function BackupInstance() As System.Diagnostics.Process
        Dim sBackupName As String
        Dim curProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
        Dim p As System.Diagnostics.Process
        Dim fileName As String

        ' The name test uses this executing assembly's own file name, trimmed and lowercased, not
        ' the other process's file. So another process with the same process name is returned only
        ' when this executable's own file name equals the lowercase backup name.
        sBackupName = "PSBackup.exe"
        sBackupName = sBackupName.ToLower()
        For Each p In System.Diagnostics.Process.GetProcessesByName(curProcess.ProcessName)
            If p.Id <> curProcess.Id Then
                fileName = System.Reflection.Assembly.GetExecutingAssembly.Location.Replace("/", "\")
                fileName = System.IO.Path.GetFileName(fileName).Trim().ToLower()

                If fileName = sBackupName Then
                    Return p
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes "source: message" to the log as a single error and shows the same text in a warning
    ''' box.
    ''' </summary>
    Public Shared Sub ErrorMessage(ByRef sSource As String, ByRef sMsg As String)
        LogWrite(LogEventType.SingleError, sSource + ": " + sMsg)
        MsgBox(sSource + ": " + sMsg, MsgBoxStyle.Exclamation, "Ralvavan backup GUI")
    End Sub

    ''' <summary>
    ''' Copies source to dest in chunks of up to 65535 bytes, showing the file name and percentage
    ''' in the progress dialog and checking its abort flag before every chunk; iPos is the progress
    ''' position passed to StepTo. It returns True once the loop ends. A failed delete, a user abort
    ''' or any exception gives False; after a logged exception the function ends without Return and
    ''' yields the Boolean default False.
    ''' </summary>
    Public Function FileCopy(ByRef source As String, ByRef dest As String, ByVal iPos As Long) As Boolean
        progressDialog.SetText("Copy: " + System.IO.Path.GetFileName(source))
        Application.DoEvents()
        ' An existing destination is deleted first because the destination is opened below with
        ' FileMode.CreateNew, which fails if the file is still there.
        If IO.File.Exists(dest) Then
            RLogWrite(LogEventType.Warning, "  File " + System.IO.Path.GetFileName(dest) + " already exists and will overwrite")
            Try
                IO.File.Delete(dest)
            Catch ex As Exception
                RLogWrite(LogEventType.SingleError, "FileCopy: " + dest + " " + ex.Message)
                Return False
            End Try
        End If
        Dim CopyFrom As System.IO.FileStream = Nothing
        Dim CopyTo As System.IO.FileStream = Nothing
        progressDialog.StepTo(iPos)
        progressDialog.SetText(System.IO.Path.GetFileName(source))
        ' The first abort check comes before either file is opened, so a cancel here leaves no new
        ' destination file.
        bCancel = progressDialog.IsAborting
        If bCancel Then
            LogWrite(LogEventType.Information, "User cancel backup: " + System.IO.Path.GetFileName(source))
            Return False
        End If
        Try
            CopyFrom = System.IO.File.Open(source, IO.FileMode.Open, IO.FileAccess.Read)
            CopyTo = System.IO.File.Open(dest, IO.FileMode.CreateNew, IO.FileAccess.Write)
            ' A zero-length source skips the loop and returns True with an empty destination file.
            Dim length As Long = FileLen(source)
            Dim dataBuffer(65535) As Byte
            Dim DataRead As Integer
            Dim nCopied As Long = 0
            Dim fPercent As Double
            While nCopied < length
                ' For example, 131070 of 262140 bytes copied gives 50 percent, shown as "50.00%"
                ' through the "F2" format.
                fPercent = (nCopied * 100.0) / length
                progressDialog.StepTo(iPos)
                progressDialog.SetText(System.IO.Path.GetFileName(source) + ": " + fPercent.ToString("F2") + "%")
                bCancel = progressDialog.IsAborting
                If bCancel Then
                    LogWrite(LogEventType.Information, "User cancel backup: " + System.IO.Path.GetFileName(source))
                    Return False
                End If
                Application.DoEvents()
                ' Read may return fewer bytes than asked for; a zero read ends the loop even if
                ' nCopied has not yet reached length, for example when the source shrinks during
                ' the copy.
                DataRead = CopyFrom.Read(dataBuffer, 0, 65535)
                If DataRead <= 0 Then
                    Exit While
                End If
                ' Both branches write exactly DataRead bytes.
                If 65535 = DataRead Then
                    CopyTo.Write(dataBuffer, 0, 65535)
                Else
                    CopyTo.Write(dataBuffer, 0, DataRead)
                End If
                nCopied += DataRead
            End While
            Return True
        Catch ex As Exception
            RLogWrite(LogEventType.SingleError, "FileCopy: " + ex.Message)
        Finally
            If Not CopyFrom Is Nothing Then
                CopyFrom.Close()
                CopyFrom = Nothing
            End If
            If Not CopyTo Is Nothing Then
                CopyTo.Close()
                CopyTo = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The status bar is created in code; the first menu item is recorded for the Enter key, the
    ''' report is shown, and the options dialog opens at once when no SQL server is configured.
    ''' </summary>
    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _statusBar = New System.Windows.Forms.StatusBar
        Me.Controls.Add(_statusBar)
        CenterToParent()

        _statusBar.Text = "Program options"
        mozItem = CType(MozPane1.Items(0), Pabo.MozBar.MozItem)
        Refresh_Status()
        ' VB's Or evaluates all three tests, and a Nothing string compares equal to "" under VB
        ' string comparison, so the later tests do not throw when the setting is Nothing.
        If (Main.m_Settings.sSQLServer Is Nothing) Or (Main.m_Settings.sSQLServer = "@") Or (Main.m_Settings.sSQLServer = "") Then
            browOptionsClick()
        End If
    End Sub

    ''' <summary>
    ''' Each item selects its own pane entry, sets the status bar text and runs its action, and the
    ''' pane is then set back to item 0 so the highlight returns to the first entry.
    ''' </summary>
    Private Sub MozPane1_ItemClick(ByVal sender As Object, ByVal e As Pabo.MozBar.MozItemClickEventArgs) Handles MozPane1.ItemClick
        Select Case e.MozItem.Text
            Case "Scheduler"
                MozPane1.SelectItem(0)
                _statusBar.Text = "Program options"
                browOptionsClick()
                Me.Select()
                MozPane1.SelectItem(0)
            Case "Backup Now"
                MozPane1.SelectItem(1)
                _statusBar.Text = "Immediate backup"
                ' The options dialog is offered first; if the server is still unset after it
                ' closes, the test below skips the backup.
                If (Main.m_Settings.sSQLServer Is Nothing) Or (Main.m_Settings.sSQLServer = "@") Or (Main.m_Settings.sSQLServer = "") Then
                    browOptionsClick()
                End If

                If Not ((Main.m_Settings.sSQLServer Is Nothing) Or (Main.m_Settings.sSQLServer = "@") Or (Main.m_Settings.sSQLServer = "")) Then
                    '17-Jul-2006
                    Dim rCode As FormMain.RetCode = browBackupClick()
                    ' The result counts as success when no database was found or when every found
                    ' database was fully copied; any other result is no success. bBackupSuccess is
                    ' saved with the date only when it is True.
                    If (rCode = FormMain.RetCode.RET_SUCCESS) Or (rCode = FormMain.RetCode.RET_NO_DB_FOUND) Then
                        Dim iSucc As Integer
                        If ralvavandb.Count = 0 Then
                            Main.m_Settings.bBackupSuccess = True
                        Else
                            Dim db As DBase
                            For Each db In ralvavandb
                                If db.IsBackuped Then
                                    iSucc += 1

                                End If
                            Next
                            ' For example, with 3 databases found and 2 marked IsBackuped, iSucc
                            ' is 2, which differs from 3, so the flag is False and no date is
                            ' saved.
                            Main.m_Settings.bBackupSuccess = IIf(iSucc = ralvavandb.Count, True, False)
                        End If
                    Else
                        Main.m_Settings.bBackupSuccess = False
                    End If

                    If Main.m_Settings.bBackupSuccess Then
                        Main.m_Settings.dBackupDate = Now
                        Main.m_Settings.SaveSettings()
                        RLogWrite(LogEventType.Information, "Backup succesfully completed")
                    End If

                    ' Refresh_Status rereads the report file; it is skipped when another backup
                    ' process was found, because browBackupClick then returned before starting a
                    ' run.
                    If rCode <> FormMain.RetCode.RET_ALREADY_RUNNING Then
                        Refresh_Status()
                    End If

                    Me.Select()
                    MozPane1.SelectItem(0)
                End If
            Case "View log"
                MozPane1.SelectItem(2)
                _statusBar.Text = "View log"
                browViewClick()
                Me.Select()
                MozPane1.SelectItem(0)
            Case "Help"
                MozPane1.SelectItem(3)
                _statusBar.Text = "Program help"
                browHelpClick()
                Me.Select()
                MozPane1.SelectItem(0)
            Case "About"
                MozPane1.SelectItem(4)
                _statusBar.Text = "About program"
                browAboutClick()
                Me.Select()
                MozPane1.SelectItem(0)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' A failed save is reported through ErrorMessage and does not cancel the closing.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            Main.m_Settings.SaveSettings()
        Catch ex As Exception
            ErrorMessage("Settings", "Can't save settings file: " + Main.m_Settings.sSettingsName)
        End Try
    End Sub

    'scheduler
    Public Sub browOptionsClick()
        ' Shows the options dialog modally. On OK it copies only the settings that differ from
        ' dlg.settings and saves the file only when one of them changed.
        Dim dlg As New FormOptions
        Dim bNeedResave As Boolean = False
        Dim rDialog As DialogResult = dlg.ShowDialog()
        Me.Select()
        If rDialog = DialogResult.OK Then
            ' Days and time are copied together when either of them differs.
            If (Main.m_Settings.sBackupDays <> dlg.settings.sBackupDays) Or _
                (Main.m_Settings.sBackupTime <> dlg.settings.sBackupTime) Then
                bNeedResave = True
                Main.m_Settings.sBackupDays = dlg.settings.sBackupDays
                Main.m_Settings.sBackupTime = dlg.settings.sBackupTime
            End If
            If Main.m_Settings.sBackupFolder <> dlg.settings.sBackupFolder Then
                Main.m_Settings.sBackupFolder = dlg.settings.sBackupFolder
                bNeedResave = True
            End If
            If Main.m_Settings.sSQLServer <> dlg.settings.sSQLServer Then
                Main.m_Settings.sSQLServer = dlg.settings.sSQLServer
                bNeedResave = True
            End If
            If bNeedResave Then
                Try
                    Main.m_Settings.SaveSettings()
                Catch ex As Exception
                    ErrorMessage("browOptionsClick", "Can't save settings file: " + Main.m_Settings.sSettingsName)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Values after RET_SUCCESS number on from 1 in order. browBackupClick returns
    ''' RET_ALREADY_RUNNING, RET_CANT_CONNECT, RET_NO_DB_FOUND and RET_GLOBAL_EXCEPTION itself;
    ''' DoBackup reports its failures through the rCode field.
    ''' </summary>
    Public Enum RetCode
        RET_SUCCESS = 0
        RET_ALREADY_RUNNING
        RET_WRONG_DB_STRING
        RET_NO_DB_FOUND
        RET_CANT_CREATE_DIR
        RET_CANT_COPY_DB
        RET_CANT_CONNECT
        RET_GLOBAL_EXCEPTION
        RET_WRONG_SPID
        RET_WRONG_SP_WHO
        RET_CANT_KILL_SESSION
    End Enum

    Public Sub browViewClick()
        Dim prg As New System.Diagnostics.Process
        ' Configure the ProcessStartInfo properties.
        prg.StartInfo.FileName = "Notepad.exe"
        ' The log path is the executable path, lowercased, with its extension changed to ".log",
        ' passed through HlpPath and then given to Notepad as its argument.
        prg.StartInfo.Arguments = HlpPath(System.IO.Path.ChangeExtension(Application.ExecutablePath.ToLower(), ".log"))
        ' Start notepad.
        prg.Start()
    End Sub

    Public Sub browHelpClick()
        ' The address is started through ProcessStartInfo, so the shell opens it with its
        ' registered handler.
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(sHelpURL))
        Me.Select()
        Exit Sub
    End Sub

    Public Sub browAboutClick()
        Dim dlg As New FormAbout
        Dim rDialog As DialogResult = dlg.ShowDialog()
        Me.Select()
    End Sub

    ''' <summary>
    ''' Keeps mozItem in step with the pane's selection for the Enter key handler.
    ''' </summary>
    Private Sub MozPane1_ItemSelected(ByVal sender As Object, ByVal e As Pabo.MozBar.MozItemEventArgs) Handles MozPane1.ItemSelected
        mozItem = e.MozItem
    End Sub

    ''' <summary>
    ''' Enter repeats the click actions for the last selected item. Unlike the click handler,
    ''' "Backup Now" here calls browBackupClick without first checking that a server is set, and the
    ''' pane is not reset to item 0.
    ''' </summary>
    Private Sub MozPane1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MozPane1.KeyUp
        If e.KeyCode = Keys.Enter Then
            Select Case mozItem.Text
                Case "Scheduler"
                    MozPane1.SelectItem(0)
                    _statusBar.Text = "Program options"
                    browOptionsClick()
                    Me.Select()
                Case "Backup Now"
                    MozPane1.SelectItem(1)
                    _statusBar.Text = "Immediate backup"
                    '17-Jul-2006
                    Dim rCode As FormMain.RetCode = browBackupClick()
                    If (rCode = FormMain.RetCode.RET_SUCCESS) Or (rCode = FormMain.RetCode.RET_NO_DB_FOUND) Then
                        Dim iSucc As Integer
                        If ralvavandb.Count = 0 Then
                            Main.m_Settings.bBackupSuccess = True
                        Else
                            Dim db As DBase
                            For Each db In ralvavandb
                                If db.IsBackuped Then
                                    iSucc += 1

                                End If
                            Next
                            Main.m_Settings.bBackupSuccess = IIf(iSucc = ralvavandb.Count, True, False)
                        End If
                    Else
                        Main.m_Settings.bBackupSuccess = False
                    End If

                    If Main.m_Settings.bBackupSuccess Then
                        Main.m_Settings.dBackupDate = Now
                        Main.m_Settings.SaveSettings()
                        RLogWrite(LogEventType.Information, "Backup succesfully completed")
                    End If
                    If rCode <> FormMain.RetCode.RET_ALREADY_RUNNING Then
                        Refresh_Status()
                    End If

                    Me.Select()
                Case "View log"
                    MozPane1.SelectItem(2)
                    _statusBar.Text = "View log"
                    browViewClick()
                    Me.Select()
                Case "Help"
                    MozPane1.SelectItem(3)
                    _statusBar.Text = "Program help"
                    browHelpClick()
                    Me.Select()
                Case "About"
                    MozPane1.SelectItem(4)
                    _statusBar.Text = "About program"
                    browAboutClick()
                    Me.Select()
                Case Else
            End Select
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Refresh_Status()
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread with the progress dialog as its state. For each listed database
    ''' it kills other sessions using it, detaches it, copies its files and reattaches it. Failures
    ''' that stop the run set the rCode field and leave through Exit Sub.
    ''' </summary>
    Sub DoBackup(ByVal status As Object)
        Dim progressCallback As IProgressCallback = CType(status, IProgressCallback)
        Dim db As DBase
        Try
            ' The progress range is the database index: with 3 databases it runs 0 to 2, and j
            ' passes 0, 1 and 2 to FileCopy.
            progressCallback.Begin(0, ralvavandb.Count - 1)
            progressCallback.SetText("Initialize...")

            Dim bkpFolder As String = Main.m_Settings.sBackupFolder
            Dim bkpDate As Date = Now
            Dim iSPID As Integer
            Dim whoReader As SqlDataReader
            Dim ses As DBSession
            Dim curSession As DBSession
            Dim dbcmGetSPID As SqlCommand
            Dim dbcUseMaster As SqlCommand
            Dim dbcmSpWho As SqlCommand
            Dim bkpCopyFolder As String

            ' An empty setting falls back to the process's current directory, and a trailing "\"
            ' is added so names can be appended.
            If bkpFolder = String.Empty Then
                bkpFolder = Environment.CurrentDirectory
            End If
            If Not IO.Directory.Exists(bkpFolder) Then
                Try
                    IO.Directory.CreateDirectory(bkpFolder)
                Catch exfld As Exception
                    RLogWrite(LogEventType.SingleError, "Backup: Folder: " + exfld.Message)
                    rCode = FormMain.RetCode.RET_CANT_CREATE_DIR
                    Exit Sub
                End Try
            End If
            If Not bkpFolder.EndsWith("\") Then
                bkpFolder += "\"
            End If
            ' @@spid is this connection's own session id, kept so the kill loop never targets its
            ' own session. Switching to master matters because SQL Server cannot detach a database
            ' that this connection is using, and browBackupClick leaves the connection in the last
            ' database it listed.
            iSPID = -1
            dbcmGetSPID = New SqlCommand("select @@spid", conn)
            dbcUseMaster = New SqlCommand("use master", conn)
            Try
                iSPID = Convert.ToInt16(dbcmGetSPID.ExecuteScalar())
                dbcUseMaster.ExecuteNonQuery()
            Catch exfld As Exception
                RLogWrite(LogEventType.SingleError, "Backup: @@SPID: " + exfld.Message)
                rCode = FormMain.RetCode.RET_WRONG_SPID
                Exit Sub
            End Try
            'Loop to kill all sessions with ralvavan db
            'Loop to detach all ralvavan databases
            Dim j As Integer = 0
            For Each db In ralvavandb
                'Loop for spid, while session don't kill
                'Message: core\objmgr\sqlmgr.cpp, line 3235, Timeout during connection kill
                Dim sessions As New ArrayList
                ' sp_who is read fresh for each database. Column 0 is the spid, 6 the database
                ' name and 7 the command; rows with a null database name are skipped.
                dbcmSpWho = New SqlCommand("exec sp_who", conn)
                Try

                    whoReader = dbcmSpWho.ExecuteReader
                    While whoReader.Read
                        curSession = New DBSession
                        'sp_who return null for dbname
                        If Not whoReader.IsDBNull(6) Then
                            curSession.spid = whoReader.GetInt16(0)
                            curSession.dbname = whoReader.GetString(6)
                            curSession.cmd = whoReader.GetString(7)
                            ' Rows whose command is one of these background or rollback states are
                            ' skipped; Continue While moves on to the next row.
                            Select Case curSession.cmd.Trim().ToUpper()
                                Case "CHECKPOINT SLEEP"
                                    Continue While
                                Case "LAZY WRITER"
                                    Continue While
                                Case "LOCK MONITOR"
                                    Continue While
                                Case "SIGNAL HANDLER"
                                    Continue While
                                Case "KILLED/ROLLBACK"
                                    Continue While
                            End Select
                            ' The database name match is trimmed and case-insensitive.
                            If curSession.spid <> iSPID AndAlso curSession.dbname.Trim().ToLower() = db.Database.Trim.ToLower() Then
                                sessions.Add(curSession)
                            End If
                        End If
                    End While
                    whoReader.Close()
                    dbcmSpWho.Dispose()
                Catch exFld As Exception
                    RLogWrite(LogEventType.SingleError, "Backup: sp_who: " + exFld.Message)
                    rCode = FormMain.RetCode.RET_WRONG_SP_WHO
                    Exit Sub
                End Try

                ' A KILL that throws stops the whole run with RET_CANT_KILL_SESSION. A session
                ' that only times out in the status wait is logged, and the detach is still tried.
                If sessions.Count > 0 Then
                    For Each ses In sessions
                        Dim sKillScript As String
                        Dim sStatusScript As String
                        sKillScript = "KILL " + ses.spid.ToString()
                        sStatusScript = "KILL " + ses.spid.ToString() + " WITH STATUSONLY"
                        Dim dbKill As New SqlCommand(sKillScript, conn)
                        Dim bKilled As Boolean = False

                        Try
                            dbKill.ExecuteNonQuery()

                            Dim k As Integer = 0
                            ' A failing status check is taken to mean the session is gone, and
                            ' bKilled then means the kill succeeded. After 100 checks at 500 ms,
                            ' about 50 seconds, with no failure, the session is logged as not
                            ' killed.
                            While True
                                Dim dbKillStatus As New SqlCommand(sStatusScript, conn)
                                Try
                                    dbKillStatus.ExecuteNonQuery()
                                    Thread.Sleep(500)
                                    k += 1
                                    If k = 100 Then
                                        Exit While
                                    End If

                                Catch exFldLoop As Exception
                                    bKilled = True
                                    Exit While
                                End Try
                            End While
                        Catch exfKill As Exception
                            RLogWrite(LogEventType.SingleError, "Backup: KILL: " + exfKill.Message)
                            rCode = FormMain.RetCode.RET_CANT_KILL_SESSION
                            Exit Sub
                        End Try
                        If Not bKilled Then
                            RLogWrite(LogEventType.SingleError, "Backup: KILL: Can't kill session " + ses.spid.ToString() + " for database " + db.Database)

                        Else
                            RLogWrite(LogEventType.Warning, "Backup: KILL: Session " + ses.spid.ToString() + " for database " + db.Database + " was killed")
                        End If
                    Next
                End If
                'End of loop for sessions

                'Detach database
                Dim dbDetach As New SqlCommand(db.DetachScript, conn)
                ' If the detach fails, the copy is skipped; IsDetached stays False, so nothing is
                ' reattached and the database keeps IsBackuped False.
                Try
                    dbDetach.ExecuteNonQuery()
                    RLogWrite(LogEventType.Information, "Backup: Database " + db.Database + " detached")
                    db.IsDetached = True
                Catch exFld As Exception
                    RLogWrite(LogEventType.SingleError, "Backup: Detach: Couldn't detach database " + db.Database)
                    RLogWrite(LogEventType.SingleError, "Backup: Detach: " + exFld.Message)
                    GoTo AttachDatabase
                End Try

                'If success detach and have correct spid then copy database
                '**********************************************************
                bkpCopyFolder = bkpFolder + db.Database + "_" + bkpDate.Year.ToString("d4") + "_" + bkpDate.Month.ToString("d2") + "_" + bkpDate.Day.ToString("d2")
                ' The folder name is the backup folder plus the database name, then "_", the
                ' four-digit year and the two-digit month and day, with month 7 written as "07".
                ' Repeated runs on the same day reuse the folder, and FileCopy replaces the
                ' earlier copies.
                If Not IO.Directory.Exists(bkpCopyFolder) Then
                    Try
                        IO.Directory.CreateDirectory(bkpCopyFolder)
                    Catch exf As Exception
                        RLogWrite(LogEventType.SingleError, "Backup: DBFolder: " + exf.Message)
                        rCode = FormMain.RetCode.RET_CANT_CREATE_DIR
                        Exit Sub
                    End Try
                End If
                If Not bkpCopyFolder.EndsWith("\") Then
                    bkpCopyFolder += "\"
                End If
                Dim curFile As DBFile
                ' Each file is copied with j as its progress position. A cancel or an exception
                ' jumps to reattachment and leaves IsBackuped False, and the outer loop then goes
                ' on to the next database.
                For Each curFile In db.Files
                    Dim dbFileCopy As String = bkpCopyFolder + IO.Path.GetFileName(curFile.FileName)
                    RLogWrite(LogEventType.Information, "  Backup: Backup folder " + bkpCopyFolder)
                    Try
                        bCancel = Not FileCopy(curFile.FileName, dbFileCopy, j)
                        If bCancel Then
                            RLogWrite(LogEventType.Information, "User cancel backup")
                            GoTo AttachDatabase
                        End If
                        RLogWrite(LogEventType.Information, "  Backup: File " + IO.Path.GetFileName(dbFileCopy) + " successfully copied")
                        curFile.IsBackuped = True
                    Catch ex As Exception
                        RLogWrite(LogEventType.SingleError, "  Backup: Copy: " + ex.Message)
                        GoTo AttachDatabase
                    End Try
                Next 'curFile
                ' Reached only when every file of the database was copied.
                db.IsBackuped = True
                RLogWrite(LogEventType.Information, "Backup: Database " + db.Database + " successfully backed up")
                '**********************************************************

AttachDatabase:
                ' The attach runs outside any local Try. An exception here goes to the outer
                ' Catch, sets RET_GLOBAL_EXCEPTION and ends the database loop.
                If db.IsDetached Then
                    Dim dbdAttach As New SqlCommand(db.AttachScript, conn)
                    dbdAttach.ExecuteNonQuery()
                    RLogWrite(LogEventType.Information, "Backup: Database " + db.Database + " attached")
                End If
                j = j + 1

            Next 'db
        Catch ex As Exception
            RLogWrite(LogEventType.SingleError, "Backup: DoBackup: " + ex.Message)
            rCode = FormMain.RetCode.RET_GLOBAL_EXCEPTION
        Finally
            ' EndOfWork runs on every exit, including the Exit Sub paths inside the inner Try
            ' blocks.
            progressCallback.EndOfWork()
        End Try
    End Sub

    ''' <summary>
    ''' Returns RET_ALREADY_RUNNING when BackupInstance finds another process. Otherwise it lists
    ''' all databases, keeps those with prefixed files in ralvavandb, runs DoBackup behind the modal
    ''' progress dialog and returns the rCode the run left.
    ''' </summary>
    Public Function browBackupClick() As FormMain.RetCode
        Dim nPrefixLen As Integer

        '-------------------------- Backup allow only one session - start

        If Not BackupInstance() Is Nothing Then
            ErrorMessage("Immediate backup", "Ralvavan backup already running!")
            Return FormMain.RetCode.RET_ALREADY_RUNNING
        Else

            ' The list from any earlier run is dropped before the search, so the caller's success
            ' count covers only this run.
            ralvavandb.Clear()
            RptPath(Main.sReportName)
            '-------------------------- Backup allow only one session - end

            Dim prgBar As New ProgressBar
            conn = New SqlConnection
            ' Integrated Windows authentication is used, with the server name wrapped in quotes.
            Dim strconn As String = "packet size=4096;integrated security=SSPI;persist security info=True;data source=""" + Main.m_Settings.sSQLServer + """;"
            Dim allDbs As New ArrayList
            Dim sPrefix As String = "pcsec"
            nPrefixLen = sPrefix.Length
            RLogWrite(LogEventType.Information, "Ralvavan backup 1.0 started" + vbCrLf)

            ' connection string moved UP - start
            Main.m_Settings.ReadSettings(True, True)
            ' strconn is built from the server value read before ReadSettings is called. Replace
            ' then puts the current value of the setting in place of any "@" characters in it.
            conn.ConnectionString = strconn.Replace("@", Main.m_Settings.sSQLServer)
            ' connection string moved UP - end

            Try
                conn.Open()
            Catch ex As Exception
                RLogWrite(LogEventType.SingleError, "Backup: Connect: " + ex.Message)
                Return FormMain.RetCode.RET_CANT_CONNECT
            End Try

            Try
                'First - generate list of ralvavan database
                Dim dbcm As SqlCommand = New SqlCommand("exec sp_databases", conn)
                ' Column 0 of sp_databases is the database name. All names are read first so that
                ' this reader is closed before the per-database commands run on the same
                ' connection.
                Dim dbReader As SqlDataReader = dbcm.ExecuteReader
                Dim dbDsv As DBase
                While dbReader.Read
                    dbDsv = New DBase
                    dbDsv.Database = dbReader.GetString(0)
                    allDbs.Add(dbDsv)
                End While
                dbReader.Close()
                dbcm.Dispose()
                Dim dbcmUseDB As SqlCommand
                Dim db As DBase
                Dim dbcmsp_helpfile As SqlCommand
                Dim bIsRalvavanDb As Boolean
                Dim infoDb As DBase
                Dim helpFileReader As SqlDataReader
                Dim fName, sLength, sType, sName, fpref As String
                Dim dbFileDsv As DBFile
                For Each db In allDbs
                    ' The name is wrapped in brackets with any "]" doubled, so names containing
                    ' spaces or brackets still work with "use".
                    dbcmUseDB = New SqlCommand("use [" + db.Database.Replace("]", "]]") + "]", conn)
                    dbcmUseDB.ExecuteNonQuery()

                    'Then generate list of files for ralvavan database
                    dbcmsp_helpfile = New SqlCommand("exec sp_helpfile", conn)
                    bIsRalvavanDb = False
                    infoDb = Nothing
                    helpFileReader = dbcmsp_helpfile.ExecuteReader
                    While helpFileReader.Read
                        ' Columns of sp_helpfile read here: 2 is the file path, 4 the size text
                        ' and 7 the usage.
                        fName = helpFileReader.GetString(2)
                        sLength = helpFileReader.GetString(4)
                        sType = helpFileReader.GetString(7)
                        fName = fName.Trim
                        sType = sType.Trim
                        sName = IO.Path.GetFileName(fName)

                        ' The file name without its folder must be longer than the prefix and
                        ' start with it, ignoring case. For example, "PCSEC_Data.mdf" gives
                        ' "pcsec" and matches, while a file named exactly "pcsec" does not.
                        If sName.Length > nPrefixLen Then
                            fpref = sName.Substring(0, nPrefixLen)
                            fpref = fpref.ToLower()
                            If fpref = sPrefix Then
                                ' The DBase entry is created on the first matching file, and only
                                ' matching files of that database are added to it.
                                If bIsRalvavanDb = False Then
                                    infoDb = New DBase
                                    infoDb.Database = db.Database
                                    bIsRalvavanDb = True
                                End If
                                dbFileDsv = New DBFile
                                ' Any usage other than "data only" marks the file as a log file.
                                dbFileDsv.Logfile = IIf(sType = "data only", False, True)
                                dbFileDsv.FileName = fName
                                ' Val reads only the leading number, so "1024 KB" gives 1024.
                                dbFileDsv.FileSize = Val(sLength)
                                infoDb.Add(dbFileDsv)
                            End If
                        End If
                    End While
                    helpFileReader.Close()
                    If bIsRalvavanDb = True Then
                        ralvavandb.Add(infoDb)
                    End If
                Next

                ' The run stops here, before any session is killed or file copied, when no
                ' database matched.
                If ralvavandb.Count = 0 Then
                    ErrorMessage("Backup", "Not found any ralvavan database (pcsec*)!")
                    Utilities.ReportWrite(LogEventType.Information, "Backup: Not found any ralvavan database (pcsec*)!")
                    Return FormMain.RetCode.RET_NO_DB_FOUND
                End If

                allDbs.Clear()

                progressDialog = New FormProgress
                progressDialog.Text = "Ralvavan backup"

                'Do backup folder here
                rCode = FormMain.RetCode.RET_SUCCESS
                ' DoBackup runs on a pool thread with the dialog as its state while ShowDialog
                ' blocks the UI thread. The Finally below runs only after the dialog returns, then
                ' closes the connection and disposes the dialog.
                System.Threading.ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf DoBackup), progressDialog)

                progressDialog.ShowDialog()

            Catch ex As Exception
                RLogWrite(LogEventType.SingleError, "Backup: Global: " + ex.Message)
                Return FormMain.RetCode.RET_GLOBAL_EXCEPTION
            Finally
                conn.Close()
                conn = Nothing
                Me.Cursor = Cursors.Default

                If Not progressDialog Is Nothing Then
                    progressDialog.Dispose()
                    progressDialog = Nothing
                End If
                RLogWrite(LogEventType.Information, "Backup stopped")
            End Try
            ' Returns the code left in the field by DoBackup, still RET_SUCCESS if nothing stopped
            ' the run.
            Return rCode
        End If
    End Function

    ''' <summary>
    ''' Reads the report file line by line, adds a list row with an icon and a time for each
    ''' well-formed line, and finally shows one status picture. The loop ends after the read that
    ''' returns Nothing.
    ''' </summary>
    Public Sub Refresh_Status()
        Dim sFileName As String = Main.sReportName
        Dim rCode As FormMain.ReportCode = FormMain.ReportCode.Indeterminate
        Dim fRead As IO.StreamReader = Nothing
        ListView1.Items.Clear()
        'Interprocess wait... hour glass/wait cursor
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim sLine As String
            ' A missing or unreadable report file throws here and is handled in the Catch below.
            fRead = New IO.StreamReader(sFileName)
            Dim sublines() As String
            Dim sTime As String
            Dim sCode As String
            Do
                sLine = fRead.ReadLine
                ' A report line looks like "[time] [c] message". Splitting on "] " gives "[time",
                ' "[c" and "message", so sTime becomes the time and sCode becomes the single code
                ' letter.
                sublines = Split(sLine, "] ")
                If sublines.Length > 2 Then
                    sTime = sublines(0).Replace("[", "")
                    sCode = sublines(1)
                    ' For example, "[e" becomes "e". Lines whose code is not a single character
                    ' after this step add no row.
                    If sCode.Length > 1 Then sCode = sCode.Substring(1)

                    If sCode.Length = 1 Then
                        Dim lLine As New System.Windows.Forms.ListViewItem(sublines(2).Trim)
                        ' "i" gets the info icon 0 and "!" the warning icon 1. "e" and "x" get the
                        ' error icon 2 and mark the whole report WithErrors.
                        Select Case sCode
                            Case "i"
                                lLine.ImageIndex = 0
                            Case "!"
                                lLine.ImageIndex = 1
                            Case "e"
                                lLine.ImageIndex = 2
                                rCode = FormMain.ReportCode.WithErrors
                            Case "x"
                                lLine.ImageIndex = 2
                                rCode = FormMain.ReportCode.WithErrors
                        End Select
                        lLine.SubItems.Add(sTime)
                        ListView1.Items.Add(lLine)

                        ' The success line sets Successfull only when no error line came before
                        ' it. An error line after it still switches the result to WithErrors.
                        If sublines(2).Trim = "Backup succesfully completed" Then
                            If Not rCode = FormMain.ReportCode.WithErrors Then
                                rCode = FormMain.ReportCode.Successfull
                            End If
                        End If
                    End If  'If sCode.Length = 1 Then
                End If  'If sublines.Length > 2 Then
            Loop While Not sLine Is Nothing
            fRead.Close()
        Catch ex As Exception
            ' Any failure adds one warning row stamped with the current time. rCode keeps whatever
            ' was set before the failure, Indeterminate if no line was read.
            Dim lLine As New System.Windows.Forms.ListViewItem( _
                "Not found info about last backup")
            lLine.ImageIndex = 1
            lLine.SubItems.Add(Now.ToString)
            ListView1.Items.Add(lLine)
            LogWrite(LogEventType.Warning, "Refresh_Status: Not found info about last backup")
        Finally
            If Not fRead Is Nothing Then
                fRead.Close()
                fRead = Nothing
            End If
            PictureBox1.Visible = False
            PictureBox2.Visible = False
            PictureBox3.Visible = False
            ' All three pictures are hidden first, so exactly one is visible for each of the three
            ' ReportCode values.
            Select Case rCode
                Case FormMain.ReportCode.Indeterminate
                    PictureBox3.Visible = True
                Case FormMain.ReportCode.Successfull
                    PictureBox1.Visible = True
                Case FormMain.ReportCode.WithErrors
                    PictureBox2.Visible = True
            End Select
            Me.Cursor = Cursors.Default
        End Try
    End Sub
End Class
