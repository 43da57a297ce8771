' Holds the backup service's settings in public fields, gives them defaults in the constructor,
' and loads or stores them as Backup.* keys of an XML appSettings file through SetReader.
' ReadSettings first snapshots each setting field, then reads each key through ReadString for free
' text or ReadValue for tokens matched against the Utilities lists. It validates the folder, days,
' time and date and puts back the previous value when an entry is bad. Any exception escaping that
' sequence restores all snapshots and returns False. The constructor must run before ReadSettings,
' because it fills Utilities.sBoolTokens and sDayTokens, which the validation reads.
Imports System.Text.RegularExpressions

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
    ''' The invariant culture plus the "g" pattern give culture-independent date text, so the string
    ''' SaveSettings writes is one ReadSettings can parse under any machine locale.
    ''' </summary>
    Private InvC As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
    Private sDateFormat As String = "g"

    Public Sub New()
        MyBase.New()
        bDebugLog = False
        sProgramPath = ""
        ' A relative name, so the file is looked up in the process's current directory.
        sSettingsName = "PSBSrv.exe.config"
        sSQLServer = "@"
        bSQLAuthorization = False
        sSQLUser = System.Environment.UserName
        sSQLPwd = ""
        ' The default schedule covers all seven days, and this same string becomes sDayTokens
        ' below, the list ReadSettings accepts day names from.
        sBackupDays = "Sunday;Monday;Tuesday;Wednesday;Thursday;Friday;Saturday"
        sBackupTime = "00:00:00"
        Dim sDatPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Ralvavan Saved Files\SQL backup\"
        sBackupFolder = sDatPath
        ' A token's index is what ReadValue returns, so index 0 is False and 1 is True, and
        ' Convert.ToBoolean of the token turns the index back into a Boolean.
        Utilities.sBoolTokens = System.Text.RegularExpressions.Regex.Split("False;True", ";")
        Utilities.sDayTokens = System.Text.RegularExpressions.Regex.Split(sBackupDays, ";")
        bBackupSuccess = False
        ' The last backup date starts seven days before construction time.
        dBackupDate = Now
        dBackupDate = dBackupDate.AddDays(-7)
    End Sub

    ''' <summary>
    ''' Returns the key's value, or DefaultValue when the key yields an empty string or reading
    ''' throws. It logs "Name = value" at Warning level only when bLog is set, and tags only the
    ''' exception fallback with (default).
    ''' </summary>
    Private Function ReadString(ByRef cfgAppSettings As SetReader, ByVal Name As String, ByVal DefaultValue As String, ByVal bLog As Boolean) As String
        Dim S As String
        Dim SV As String
        Try
            SV = cfgAppSettings.GetValue(Name)
            If SV = String.Empty Then
                SV = DefaultValue
            End If
            S = String.Format("  {0} = {1}", Name, SV)
            If bLog Then Utilities.LogWrite(Utilities.LogEventType.Warning, S)
        Catch Ex As Exception
            SV = DefaultValue
            ' An empty default is shown as the words Empty string, so the log line does not end
            ' with a bare equals sign.
            S = IIf(Len(DefaultValue) <> 0, String.Format("  {0} = {1} (default)", Name, DefaultValue), String.Format("  {0} = {1} (default)", Name, "Empty string"))
            If bLog Then Utilities.LogWrite(Utilities.LogEventType.Warning, S)
        End Try
        ReadString = SV
    End Function

    ''' <summary>
    ''' Maps the key's text to the index of the matching entry in Tokens, trimmed and
    ''' case-insensitive; for example, " true " against {False, True} gives 1. DefaultValue must be
    ''' a valid index into Tokens, since it is also used to print the log line.
    ''' </summary>
    Private Function ReadValue(ByRef cfgAppSettings As SetReader, ByVal Name As String, ByRef Tokens() As String, ByVal DefaultValue As Integer, ByVal bLog As Boolean) As Integer
        Dim i As Integer
        Dim iValue As Integer
        Dim S As String
        Dim SV As String

        ReadValue = DefaultValue
        Try
            SV = Trim(cfgAppSettings.GetValue(Name))
            iValue = -1
            For i = LBound(Tokens) To UBound(Tokens)
                If UCase(Trim(SV)) = UCase(Trim(Tokens(i))) Then
                    iValue = i
                    Exit For
                End If
            Next i
            If iValue = -1 Then
                S = String.Format("  {0} = {1} (default) because {2} incorrect", Name, Tokens(DefaultValue), Name)
                If bLog Then Utilities.LogWrite(Utilities.LogEventType.SingleError, S)
            Else
                S = String.Format("  {0} = {1}", Name, Tokens(iValue))
                If bLog Then Utilities.LogWrite(Utilities.LogEventType.Warning, S)
            End If
        Catch ex As Exception
            S = String.Format("  {0} = {1} (default)", Name, Tokens(DefaultValue))
            If bLog Then Utilities.LogWrite(Utilities.LogEventType.Warning, S)
            ' -2 marks the exception path, as distinct from -1 for no match.
            iValue = -2
        End Try
        ' Both negative markers leave the DefaultValue assigned at the start.
        If iValue >= 0 Then ReadValue = iValue
    End Function

    ''' <summary>
    ''' Returns True unless an exception escapes the field-by-field reads. A per-field validation
    ''' failure logs an error and reverts only that field, but still returns True. bLogValues
    ''' switches the per-key log lines, and the password is only ever logged masked.
    ''' </summary>
    Function ReadSettings(ByVal bLogValues As Boolean) As Boolean
        Dim myReader As SetReader, fname As String, i As Integer
        Dim bResult As Boolean
        Dim bDebugLog_old As Boolean, sProgramPath_old As String
        Dim sSQLServer_old As String, bSQLAuthorization_old As Boolean
        Dim sSQLUser_old As String, sSQLPwd_old As String
        Dim sBackupFolder_old As String, sBackupDays_old As String
        Dim sBackupTime_old As String, bBackupSuccess_old As Boolean
        Dim dBackupDate_old As DateTime

        ReadSettings = True
        ' запоминаем значения, если что не так - вернем
        bDebugLog_old = bDebugLog
        sSQLServer_old = sSQLServer
        bSQLAuthorization_old = bSQLAuthorization
        sSQLUser_old = sSQLUser
        sSQLPwd_old = sSQLPwd
        sBackupFolder_old = sBackupFolder
        sBackupDays_old = sBackupDays
        sBackupTime_old = sBackupTime
        bBackupSuccess_old = bBackupSuccess
        dBackupDate_old = dBackupDate
        sProgramPath_old = sProgramPath

        Try
            Utilities.LogWrite(Utilities.LogEventType.Information, "Read settings file: " & sSettingsName)
            ' чтение файла с настройками
            myReader = New SetReader
            fname = sSettingsName
            ' A missing file is created with a minimal appSettings section holding one placeholder
            ' key, so loadFromConfig has a file to open. If creation fails, this is only logged
            ' and loading goes on.
            If Not System.IO.File.Exists(fname) Then
                Try
                    Dim s As System.IO.StreamWriter
                    s = New System.IO.StreamWriter(fname)
                    s.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                    s.WriteLine("<configuration>")
                    s.WriteLine("  <appSettings>")
                    s.WriteLine("    <add key=""Dummy"" value="""" />")
                    s.WriteLine("  </appSettings>")
                    s.WriteLine("</configuration>")
                    s.Close()
                Catch ex As Exception
                    Utilities.LogWrite(Utilities.LogEventType.SingleError, "Can't create settings file " & fname)
                End Try
            End If
            myReader.loadFromConfig(fname)
            ' прочитать глобальную настройку
            bDebugLog = System.Convert.ToBoolean(Utilities.sBoolTokens(ReadValue(myReader, "Backup.DebugLog", Utilities.sBoolTokens, 0, bLogValues)))
            sProgramPath = ReadString(myReader, "Backup.Program", sProgramPath, bLogValues)
            sSQLServer = ReadString(myReader, "Backup.SQLServer", sSQLServer, bLogValues)
            sSQLServer = IIf(sSQLServer Is Nothing, "", sSQLServer)
            bSQLAuthorization = System.Convert.ToBoolean(Utilities.sBoolTokens(ReadValue(myReader, "Backup.SQLAuthorization", Utilities.sBoolTokens, 0, bLogValues)))
            ' A True value is rejected: it is logged as an error and replaced by the value held
            ' before this read.
            If bSQLAuthorization = True Then
                Utilities.LogWrite(Utilities.LogEventType.SingleError, "  *** SQL authorization doesn't supported")
                bSQLAuthorization = bSQLAuthorization_old
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.SQLAuthorization = " & bSQLAuthorization.ToString)
            End If
            sSQLUser = ReadString(myReader, "Backup.SQLUser", sSQLUser, bLogValues)
            ' Read with logging off so the password text never reaches the log; a masked line is
            ' written instead.
            sSQLPwd = ReadString(myReader, "Backup.SQLPwd", sSQLPwd, False)
            If bLogValues Then Utilities.LogWrite(Utilities.LogEventType.Warning, "  Backup.SQLPwd = ***")
            sBackupFolder = ReadString(myReader, "Backup.BackupFolder", sBackupFolder, bLogValues)
            sBackupFolder = IIf(sBackupFolder Is Nothing, "", sBackupFolder)
            sBackupFolder = sBackupFolder.Trim
            ' An empty folder is accepted as is, while a non-empty one must already exist or the
            ' previous folder is restored.
            If sBackupFolder.Length > 0 Then
                If Not System.IO.Directory.Exists(sBackupFolder) Then
                    Utilities.LogWrite(Utilities.LogEventType.SingleError, "  *** Directory doesn't exists: " & sBackupFolder)
                    sBackupFolder = sBackupFolder_old
                    Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.BackupFolder = " & sBackupFolder_old)
                End If
            End If

            sBackupDays = ReadString(myReader, "Backup.BackupDays", sBackupDays, bLogValues)
            sBackupDays = IIf(sBackupDays Is Nothing, "", sBackupDays)
            sBackupDays = sBackupDays.Trim
            ' Each trimmed, non-empty item must equal a day token, ignoring case. For example,
            ' "monday; Friday" passes, while "Mon" restores the previous string and stops
            ' checking. Empty items from doubled or trailing semicolons are skipped.
            Dim sDayList() As String = Regex.Split(sBackupDays, ";")
            Dim sDayItem As String
            Dim bFound As Boolean
            If sDayList.Length > 0 Then
                For i = LBound(sDayList) To UBound(sDayList)
                    sDayItem = sDayList(i).Trim
                    If sDayItem <> String.Empty Then
                        bFound = False
                        For iToken As Integer = LBound(Utilities.sDayTokens) To UBound(Utilities.sDayTokens)
                            If sDayItem.ToUpper = Utilities.sDayTokens(iToken).ToUpper Then
                                bFound = True
                                Exit For
                            End If
                        Next iToken
                        If bFound = False Then
                            Utilities.LogWrite(Utilities.LogEventType.SingleError, "  *** Wrong days string: " & sBackupDays)
                            sBackupDays = sBackupDays_old
                            Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.BackupDays = " & sBackupDays)
                            Exit For
                        End If
                    End If
                Next i
            End If

            sBackupTime = ReadString(myReader, "Backup.BackupTime", sBackupTime, bLogValues)
            sBackupTime = sBackupTime.Trim
            sBackupTime = IIf(sBackupTime Is Nothing, "", sBackupTime)
            sBackupTime = sBackupTime.Trim
            Dim rePattern As Regex
            ' Expects the whole value as HH:MM:SS, for example 02:30:00 (hours 00-23).
            rePattern = New Regex("^([01][0-9]|2[0-3]):[0-5][0-9]:[0-5][0-9]$")
            ' A failed match restores the previous time; bResult is used only for this check.
            bResult = rePattern.IsMatch(sBackupTime)
            If bResult = False Then
                Utilities.LogWrite(Utilities.LogEventType.SingleError, "  *** Wrong time string: " & sBackupTime)
                sBackupTime = sBackupTime_old
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.BackupTime = " & sBackupTime)
            End If

            bBackupSuccess = System.Convert.ToBoolean(Utilities.sBoolTokens(ReadValue(myReader, "Backup.BackupSuccess", Utilities.sBoolTokens, 0, bLogValues)))
            Dim sDate As String
            Try
                ' The current date, formatted with the same pattern, is the default, so a missing
                ' key parses back to the current value minus the seconds the short "g" pattern
                ' drops.
                sDate = ReadString(myReader, "Backup.BackupDate", dBackupDate.ToString(sDateFormat, InvC), bLogValues)
                ' A parse failure is caught right here, so a bad date reverts only dBackupDate and
                ' ReadSettings still returns True.
                dBackupDate = DateTime.Parse(sDate, InvC)
            Catch ex As Exception
                Utilities.LogWrite(Utilities.LogEventType.SingleError, "  *** Wrong backup date string: " & dBackupDate)
                dBackupDate = dBackupDate_old
                Utilities.LogWrite(Utilities.LogEventType.SingleError, "  Backup date string: " & dBackupDate.ToString)
            End Try
        Catch ex As Exception
            ' Reached only for exceptions the inner Try blocks do not handle, such as
            ' loadFromConfig failing. Every field goes back to its snapshot and, when logging, the
            ' restored values are listed.
            ReadSettings = False
            ' вернем старые значения
            bDebugLog = bDebugLog_old
            sProgramPath = sProgramPath_old
            sSQLServer = sSQLServer_old
            bSQLAuthorization = bSQLAuthorization_old
            sSQLUser = sSQLUser_old
            sSQLPwd = sSQLPwd_old
            sBackupFolder = sBackupFolder_old
            sBackupDays = sBackupDays_old
            sBackupTime = sBackupTime_old
            bBackupSuccess = bBackupSuccess_old
            dBackupDate = dBackupDate_old
            If bLogValues Then
                Utilities.LogWrite(Utilities.LogEventType.SingleError, "Read settings exception - all default:" & ex.Message)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.DebugLog = " & bDebugLog.ToString)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.Program = " & sProgramPath)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.SQLServer = " & sSQLServer)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.SQLAuthorization = " & bSQLAuthorization.ToString)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.SQLUser = " & sSQLUser)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.SQLPwd = ***")
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.BackupDays = " & sBackupDays)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.BackupTime = " & sBackupTime)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.BackupSuccess = " & bBackupSuccess.ToString)
                Utilities.LogWrite(Utilities.LogEventType.Information, "  Backup.BackupDate = " & dBackupDate.ToString)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads the current file, overwrites each Backup.* key with the matching field, and saves.
    ''' Unlike ReadSettings, it neither creates a missing file nor catches exceptions, so failures
    ''' reach the caller.
    ''' </summary>
    Sub SaveSettings()
        Dim myReader As SetReader, f As String
        myReader = New SetReader
        f = sSettingsName
        myReader.loadFromConfig(f)

        myReader.UpdateKey("Backup.DebugLog", bDebugLog.ToString)
        myReader.UpdateKey("Backup.Program", sProgramPath)
        myReader.UpdateKey("Backup.BackupFolder", sBackupFolder)
        myReader.UpdateKey("Backup.SQLServer", sSQLServer)
        myReader.UpdateKey("Backup.SQLAuthorization", bSQLAuthorization.ToString)
        myReader.UpdateKey("Backup.SQLUser", sSQLUser)
        myReader.UpdateKey("Backup.SQLPwd", sSQLPwd)
        myReader.UpdateKey("Backup.BackupDays", sBackupDays)
        myReader.UpdateKey("Backup.BackupTime", sBackupTime)
        myReader.UpdateKey("Backup.BackupSuccess", bBackupSuccess.ToString)
        ' Written in the invariant "g" form that ReadSettings parses back with the same culture.
        myReader.UpdateKey("Backup.BackupDate", dBackupDate.ToString(sDateFormat, InvC))

        myReader.saveToConfig()
    End Sub
End Class
