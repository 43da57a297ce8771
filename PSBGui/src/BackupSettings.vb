' Holds the backup service's settings in public fields and moves them to and from an XML
' appSettings file through SetReader. The constructor seeds the defaults. ReadSettings takes a
' snapshot of the current values, then reads each "Backup.*" key, using ReadString for free text
' and ReadValue for values matched against a token list. It checks the folder, days, time and
' date, and puts back the snapshot value for any that fails. If an unguarded step throws, every
' field is rolled back to the snapshot. SaveSettings writes all fields back under the same keys,
' with the date in the same invariant "g" form so a later read can parse it.
Option Strict On

Public Class BackupSettings
    Public sSettingsName As String
    Public bDebugLog As Boolean = False
    Public sProgramPath As String
    Public sSQLServer As String
    Public bSQLAuthorization As Boolean
    Public sSQLUser As String
    Public sSQLPwd As String
    Public sBackupFolder As String
    Public sBackupDays As String
    Public sBackupTime As String
    Public bBackupSuccess As Boolean
    Public dBackupDate As DateTime
    ''' <summary>
    ''' Valid day names, built once in the constructor from the full seven-day list; each BackupDays
    ''' entry is checked against it without regard to case.
    ''' </summary>
    Public sDayTokens() As String
    ''' <summary>
    ''' Index 0 holds "False" and index 1 holds "True", so an index returned by ReadValue can be
    ''' passed straight through Convert.ToBoolean.
    ''' </summary>
    Public sBoolTokens() As String
    ''' <summary>
    ''' Invariant culture with the general "g" pattern is used both when saving and when parsing
    ''' BackupDate, so the stored text does not depend on the machine's regional settings.
    ''' </summary>
    Dim InvC As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Dim sDateFormat As String = "g"

    'Default values
    Public Sub New()
        'Default values of settings file name
        bDebugLog = False
        sProgramPath = ""

        sSettingsName = "PSBSrv.exe.config"

        'Default values of backup process
        sSQLServer = "@"
        bSQLAuthorization = False
        sSQLUser = Environment.UserName
        sSQLPwd = ""
        sBackupDays = "Sunday;Monday;Tuesday;Wednesday;Thursday;Friday;Saturday"
        sBackupTime = "00:00:00"
        ' The default backup folder sits under the current user's Personal (documents) folder,
        ' ending with a backslash.
        Dim sDirectory As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\Ralvavan Saved Files\SQL backup\"
        sBackupFolder = sDirectory

        sBoolTokens = System.Text.RegularExpressions.Regex.Split("False;True", ";")
        ' The split must run while sBackupDays still lists all seven days; the next assignment
        ' narrows the default schedule to Sunday only, but the token list keeps all seven.
        sDayTokens = System.Text.RegularExpressions.Regex.Split(sBackupDays, ";")

        'Default values of SQL backup saving
        sBackupDays = "Sunday"

        'Default backup passed values
        bBackupSuccess = False
        dBackupDate = Now
        ' The last-backup date defaults to exactly one week before the moment of construction.
        dBackupDate = dBackupDate.AddDays(-7)
    End Sub

    ''' <summary>
    ''' Returns the key's text, or DefaultValue when the reader gives an empty string or throws.
    ''' When bLog is set it logs "Name = value" as a warning, and also reports it if bReport is set;
    ''' the failure path only logs, marking the value "(default)" or "Empty string".
    ''' </summary>
    Private Function ReadString(ByRef cfgAppSettings As SetReader, ByVal Name As String, _
        ByVal DefaultValue As String, ByVal bLog As Boolean, ByVal bReport As Boolean) As String
        Dim sMsg As String
        Dim sTmp As String
        Try
            sTmp = cfgAppSettings.GetValue(Name)
            ' An empty value counts as missing, so a key that is present with value="" still
            ' yields the default.
            If sTmp = String.Empty Then sTmp = DefaultValue
            sMsg = String.Format("  {0} = {1}", Name, sTmp)
            If bLog Then
                If bReport Then ReportWrite(LogEventType.Warning, sMsg)
                LogWrite(LogEventType.Warning, sMsg)
            End If
        Catch ex As Exception
            sTmp = DefaultValue
            sMsg = CStr(IIf(Len(DefaultValue) <> 0, String.Format("  {0} = {1} (default)", Name, DefaultValue), String.Format("  {0} = {1} (default)", Name, "Empty string")))
            If bLog Then LogWrite(LogEventType.Warning, sMsg)
        End Try
        Return sTmp
    End Function

    'Read value from key of list, check it at tokens list and return token's index
    'Return -1 if value not found, -2 in error case
    'If DefaultValue > -1 - default value (as a token's index) will be return 
    Private Function ReadValue(ByRef cfgAppSettings As SetReader, ByVal Name As String, _
        ByRef Tokens() As String, ByVal DefaultValue As Integer, _
        ByVal bLog As Boolean, ByVal bReport As Boolean) As Integer
        Dim i As Integer
        Dim sMsg As String
        ' iTmp starts at DefaultValue and is replaced only by a found index, so a failed match (i
        ' = -1) and an exception (i = -2) both return DefaultValue. For example, "yes" checked
        ' against False;True gives i = -1 and returns 0, which callers turn into False.
        Dim iTmp As Integer = DefaultValue
        Dim sConfValue As String
        Try
            sConfValue = Trim(cfgAppSettings.GetValue(Name))
            i = -1
            For iPos As Integer = LBound(Tokens) To UBound(Tokens)
                ' Both sides are trimmed and upper-cased, so " true " in the file matches the
                ' token "True".
                If UCase(Trim(sConfValue)) = UCase(Trim(Tokens(iPos))) Then
                    i = iPos
                    Exit For
                End If
            Next
            If i = -1 Then
                ' A value that matches no token is logged as an error, naming the default token
                ' that will be used in its place.
                sMsg = String.Format("  {0} = {1} (default) because {2} incorrect", Name, Tokens(DefaultValue), Name)
                If bLog Then
                    If bReport Then ReportWrite(LogEventType.SingleError, sMsg)
                    LogWrite(LogEventType.SingleError, sMsg)
                End If
            Else
                sMsg = String.Format("  {0} = {1}", Name, Tokens(i))
                If bLog Then
                    If bReport Then ReportWrite(LogEventType.Warning, sMsg)
                    LogWrite(LogEventType.Warning, sMsg)
                End If
            End If
        Catch ex As Exception
            sMsg = String.Format("  {0} = {1} (default)", Name, Tokens(DefaultValue))
            If bLog Then
                If bReport Then ReportWrite(LogEventType.Warning, sMsg)
                LogWrite(LogEventType.Warning, sMsg)
            End If
            ' The -2 marker keeps the check below from overwriting iTmp, so the default index is
            ' returned.
            i = -2
        End Try
        If i >= 0 Then iTmp = i
        Return iTmp
    End Function

    ''' <summary>
    ''' Returns False only when the outer Catch runs. A single bad value is corrected, logged and
    ''' replaced by its previous value, and the method still returns True. bLogValues turns on
    ''' per-key logging and bReportValues also copies those lines to the report.
    ''' </summary>
    Public Function ReadSettings(ByVal bLogValues As Boolean, ByVal bReportValues As Boolean) As Boolean
        Dim bReadSuccess As Boolean = True
        ' Each field is copied first. These copies are the fallback for each failed check and for
        ' the full rollback in the outer Catch.
        Dim bDebugLog__ As Boolean = bDebugLog
        Dim sProgramPath__ As String = sProgramPath
        Dim sSQLServer__ As String = sSQLServer
        Dim bSQLAuthorization__ As Boolean = bSQLAuthorization
        Dim sSQLUser__ As String = sSQLUser
        Dim sSQLPwd__ As String = sSQLPwd
        Dim sBackupFolder__ As String = sBackupFolder
        Dim sBackupDays__ As String = sBackupDays
        Dim sBackupTime__ As String = sBackupTime
        Dim bBackupSuccess__ As Boolean = bBackupSuccess
        Dim dBackupDate__ As DateTime = dBackupDate

        Try
            LogWrite(LogEventType.Information, "Read settings file: " & sSettingsName)
            If bReportValues Then ReportWrite(LogEventType.Information, "Read settings file: " & sSettingsName)
            Dim cfgAppSettings As New SetReader()

            Dim sSettingsFileName As String = sSettingsName
            'Check presence of settings file
            If Not IO.File.Exists(sSettingsFileName) Then
                Try
                    Dim SettingsFile As New System.IO.StreamWriter(sSettingsFileName)
                    SettingsFile.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                    SettingsFile.WriteLine("<configuration>")
                    SettingsFile.WriteLine("  <appSettings>")
                    SettingsFile.WriteLine("    <add key=""Dummy"" value="""" />")
                    SettingsFile.WriteLine("  </appSettings>")
                    SettingsFile.WriteLine("</configuration>")
                    SettingsFile.Close()
                Catch ex As Exception
                    LogWrite(LogEventType.SingleError, "Can't create settings file " & sSettingsFileName)
                    If bReportValues Then ReportWrite(LogEventType.SingleError, "Can't create settings file " & sSettingsFileName)
                End Try
            End If

            cfgAppSettings.loadFromConfig(sSettingsFileName)

            ' ReadValue is given default index 0, so it returns 0 or 1, and sBoolTokens maps that
            ' to "False" or "True"; a missing or unknown value therefore becomes False.
            bDebugLog = Convert.ToBoolean( _
                sBoolTokens( _
                ReadValue(cfgAppSettings, "Backup.DebugLog", sBoolTokens, 0, bLogValues, bReportValues) _
                ) _
            )
            sProgramPath = ReadString(cfgAppSettings, "Backup.Program", sProgramPath__, bLogValues, bReportValues)

            'SQL settings
            sSQLServer = ReadString(cfgAppSettings, "Backup.SQLServer", sSQLServer__, bLogValues, bReportValues)
            ' ReadString never returns Nothing unless the default itself was Nothing; this turns
            ' that case into an empty string.
            sSQLServer = CType(IIf(sSQLServer Is Nothing, "", sSQLServer), String)
            bSQLAuthorization = Convert.ToBoolean( _
                sBoolTokens( _
                ReadValue(cfgAppSettings, "Backup.SQLAuthorization", sBoolTokens, 0, bLogValues, bReportValues) _
                ) _
            )
            ' A True value is refused: it is logged as an error and the field goes back to its
            ' value from before this read.
            If bSQLAuthorization = True Then
                LogWrite(LogEventType.SingleError, "  *** SQL authorization doesn't supported")
                If bReportValues Then ReportWrite(LogEventType.SingleError, "  *** SQL authorization doesn't supported")
                bSQLAuthorization = bSQLAuthorization__
                LogWrite(LogEventType.Information, "  Backup.SQLAuthorization = " & bSQLAuthorization.ToString)
                If bReportValues Then ReportWrite(LogEventType.Information, "  Backup.SQLAuthorization = " & bSQLAuthorization.ToString)
            End If
            ' The current field is the default here, which still equals the snapshot because
            ' nothing has changed it yet.
            sSQLUser = ReadString(cfgAppSettings, "Backup.SQLUser", sSQLUser, bLogValues, bReportValues)
            ' The password is read with logging turned off so its text never reaches the log; a
            ' masked line is written in its place.
            sSQLPwd = ReadString(cfgAppSettings, "Backup.SQLPwd", sSQLPwd, False, False)
            If bLogValues Then
                If bReportValues Then ReportWrite(LogEventType.Warning, "  Backup.SQLPwd = ********")
                LogWrite(LogEventType.Warning, "  Backup.SQLPwd = ********")
            End If

            'Backup settings
            sBackupFolder = ReadString(cfgAppSettings, "Backup.BackupFolder", sBackupFolder__, bLogValues, bReportValues)
            sBackupFolder = CType(IIf(sBackupFolder Is Nothing, "", sBackupFolder), String)
            sBackupFolder = sBackupFolder.Trim
            ' An empty folder is accepted as it is; a folder that is not empty must already exist,
            ' otherwise the previous folder is restored.
            If sBackupFolder.Length > 0 Then
                If Not IO.Directory.Exists(sBackupFolder) Then
                    LogWrite(LogEventType.SingleError, "  *** Directory doesn't exists: " & sBackupFolder)
                    If bReportValues Then ReportWrite(LogEventType.SingleError, "  *** Directory doesn't exists: " & sBackupFolder)
                    sBackupFolder = sBackupFolder__
                    LogWrite(LogEventType.Information, "  Backup.BackupFolder = " & sBackupFolder__)
                    If bReportValues Then ReportWrite(LogEventType.Information, "  Backup.BackupFolder = " & sBackupFolder__)
                End If
            End If

            sBackupDays = ReadString(cfgAppSettings, "Backup.BackupDays", sBackupDays__, bLogValues, bReportValues)
            'NOTE: first token is default day on next alghorithm
            sBackupDays = CType(IIf(sBackupDays Is Nothing, "", sBackupDays), String)
            sBackupDays = sBackupDays.Trim
            ' Entries are separated by semicolons and trimmed; empty entries, as in
            ' "Monday;;Friday" or a trailing ";", are skipped. The first entry that is not a day
            ' name puts the whole string back to its previous value and stops the check, so
            ' "Monday;Fryday" is rejected as a whole.
            Dim TmpTokens() As String = System.Text.RegularExpressions.Regex.Split(sBackupDays, ";")
            If TmpTokens.Length > 0 Then
                For iToken As Integer = LBound(TmpTokens) To UBound(TmpTokens)
                    Dim sDay As String = TmpTokens(iToken).Trim
                    If sDay <> String.Empty Then
                        Dim bDayOK As Boolean = False
                        For iPos As Integer = LBound(sDayTokens) To UBound(sDayTokens)
                            If sDay.ToUpper = sDayTokens(iPos).ToUpper Then
                                bDayOK = True
                                Exit For
                            End If
                        Next
                        If Not bDayOK Then
                            LogWrite(LogEventType.SingleError, "  *** Wrong days string: " & sBackupDays)
                            If bReportValues Then ReportWrite(LogEventType.SingleError, "  *** Wrong days string: " & sBackupDays)
                            sBackupDays = sBackupDays__
                            LogWrite(LogEventType.Information, "  Backup.BackupDays = " & sBackupDays)
                            If bReportValues Then ReportWrite(LogEventType.Information, "  Backup.BackupDays = " & sBackupDays)
                            Exit For
                        End If
                    End If
                Next
            End If

            sBackupTime = ReadString(cfgAppSettings, "Backup.BackupTime", sBackupTime__, bLogValues, bReportValues).Trim
            sBackupTime = CType(IIf(sBackupTime Is Nothing, "", sBackupTime), String)
            sBackupTime = sBackupTime.Trim
            ' The whole value must be hh:mm:ss: hours 00-23, minutes and seconds 00-59.
            Dim expr As New System.Text.RegularExpressions.Regex("^([01][0-9]|2[0-3]):[0-5][0-9]:[0-5][0-9]$")
            ' For example, "23:59:00" passes, while "24:00:00" or "7:00:00" (a one-digit hour)
            ' fails, and the previous time is restored.
            Dim match As Boolean = expr.IsMatch(sBackupTime)
            If Not match Then
                LogWrite(LogEventType.SingleError, "  *** Wrong time string: " & sBackupTime)
                If bReportValues Then ReportWrite(LogEventType.SingleError, "  *** Wrong time string: " & sBackupTime)
                sBackupTime = sBackupTime__
                LogWrite(LogEventType.Information, "  Backup.BackupTime = " & sBackupTime)
                If bReportValues Then ReportWrite(LogEventType.Information, "  Backup.BackupTime = " & sBackupTime)
            End If

            ' Read the same way as DebugLog: any value other than a match for "True" gives False.
            bBackupSuccess = Convert.ToBoolean( _
                sBoolTokens( _
                ReadValue(cfgAppSettings, "Backup.BackupSuccess", sBoolTokens, 0, bLogValues, bReportValues) _
                ) _
            )
            Try
                ' The default is the previous date formatted with "g" in invariant culture. "g"
                ' has no seconds, so when the key is missing the date read back loses its seconds.
                Dim sDate As String = ReadString(cfgAppSettings, "Backup.BackupDate", dBackupDate__.ToString(sDateFormat, InvC), bLogValues, bReportValues)
                dBackupDate = DateTime.Parse(sDate, InvC)
            Catch ex As Exception
                ' Parse failed before any assignment, so dBackupDate still holds its old value;
                ' that value is logged, and then the snapshot is restored.
                LogWrite(LogEventType.SingleError, "  *** Wrong backup date string: " & CStr(dBackupDate))
                If bReportValues Then ReportWrite(LogEventType.SingleError, "  *** Wrong backup date string: " & CStr(dBackupDate))
                dBackupDate = dBackupDate__
                LogWrite(LogEventType.SingleError, "  Backup date string: " & dBackupDate.ToString)
                If bReportValues Then ReportWrite(LogEventType.SingleError, "  Backup date string: " & dBackupDate.ToString)
            End Try
        Catch ex As Exception
            ' Reached when an unguarded step throws, for example in loadFromConfig or a ReadValue
            ' index. Every field is restored from the snapshot, so no read is half applied.
            bReadSuccess = False

            bDebugLog = bDebugLog__
            sProgramPath = sProgramPath__
            sSQLServer = sSQLServer__
            bSQLAuthorization = bSQLAuthorization__
            sSQLUser = sSQLUser__
            sSQLPwd = sSQLPwd__
            sBackupFolder = sBackupFolder__
            sBackupDays = sBackupDays__
            sBackupTime = sBackupTime__
            bBackupSuccess = bBackupSuccess__
            dBackupDate = dBackupDate__

            If bLogValues Then
                LogWrite(LogEventType.SingleError, "Read settings exception - all default:" & ex.Message)
                LogWrite(LogEventType.Information, "  Backup.DebugLog = " & bDebugLog.ToString)
                LogWrite(LogEventType.Information, "  Backup.Program = " & sProgramPath)
                LogWrite(LogEventType.Information, "  Backup.SQLServer = " & sSQLServer)
                LogWrite(LogEventType.Information, "  Backup.SQLAuthorization = " & bSQLAuthorization.ToString)
                LogWrite(LogEventType.Information, "  Backup.SQLUser = " & sSQLUser)
                LogWrite(LogEventType.Information, "  Backup.SQLPwd = ********")
                LogWrite(LogEventType.Information, "  Backup.BackupDays = " & sBackupDays)
                LogWrite(LogEventType.Information, "  Backup.BackupTime = " & sBackupTime)
                LogWrite(LogEventType.Information, "  Backup.BackupSuccess = " & bBackupSuccess.ToString)
                LogWrite(LogEventType.Information, "  Backup.BackupDate = " & dBackupDate.ToString)
                If bReportValues Then
                    ReportWrite(LogEventType.SingleError, "Read settings exception - all default:" & ex.Message)
                    ReportWrite(LogEventType.Information, "  Backup.DebugLog = " & bDebugLog.ToString)
                    ReportWrite(LogEventType.Information, "  Backup.Program = " & sProgramPath)
                    ReportWrite(LogEventType.Information, "  Backup.SQLServer = " & sSQLServer)
                    ReportWrite(LogEventType.Information, "  Backup.SQLAuthorization = " & bSQLAuthorization.ToString)
                    ReportWrite(LogEventType.Information, "  Backup.SQLUser = " & sSQLUser)
                    ReportWrite(LogEventType.Information, "  Backup.SQLPwd = ********")
                    ReportWrite(LogEventType.Information, "  Backup.BackupDays = " & sBackupDays)
                    ReportWrite(LogEventType.Information, "  Backup.BackupTime = " & sBackupTime)
                    ReportWrite(LogEventType.Information, "  Backup.BackupSuccess = " & bBackupSuccess.ToString)
                    ReportWrite(LogEventType.Information, "  Backup.BackupDate = " & dBackupDate.ToString)
                End If
            End If
        End Try
        Return bReadSuccess
    End Function

    ''' <summary>
    ''' Loads the existing settings file, updates every key from the current fields and saves it.
    ''' Unlike ReadSettings, it does not create a missing file first. Booleans are written with
    ''' ToString as "True" or "False", which match sBoolTokens on the next read, and the password is
    ''' written as the field holds it.
    ''' </summary>
    Public Sub SaveSettings()
        Dim cfgAppSettings As New SetReader()
        Dim sConfigFileName As String = sSettingsName
        cfgAppSettings.loadFromConfig(sConfigFileName)

        cfgAppSettings.UpdateKey("Backup.DebugLog", bDebugLog.ToString)
        cfgAppSettings.UpdateKey("Backup.Program", sProgramPath)

        'SQL settings
        cfgAppSettings.UpdateKey("Backup.BackupFolder", sBackupFolder)
        cfgAppSettings.UpdateKey("Backup.SQLServer", sSQLServer)
        cfgAppSettings.UpdateKey("Backup.SQLAuthorization", bSQLAuthorization.ToString)
        cfgAppSettings.UpdateKey("Backup.SQLUser", sSQLUser)
        cfgAppSettings.UpdateKey("Backup.SQLPwd", sSQLPwd)

        'Backup settings
        cfgAppSettings.UpdateKey("Backup.BackupDays", sBackupDays)
        cfgAppSettings.UpdateKey("Backup.BackupTime", sBackupTime)

        'Backup results
        cfgAppSettings.UpdateKey("Backup.BackupSuccess", bBackupSuccess.ToString)
        ' The date uses the same "g" pattern and invariant culture that ReadSettings parses with,
        ' so it round-trips apart from seconds.
        cfgAppSettings.UpdateKey("Backup.BackupDate", dBackupDate.ToString(sDateFormat, InvC))

        cfgAppSettings.saveToConfig()
    End Sub
End Class
