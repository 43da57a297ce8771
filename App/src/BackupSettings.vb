' Holds the backup service's settings, loads them from an XML appSettings file through SetReader
' and writes them back. The constructor sets starting values. ReadSettings takes the current field
' values as fallbacks, creates a minimal file if none exists, reads and checks each key with
' ReadString and ReadValue, and puts every fallback back if an exception escapes. SaveSettings
' writes the fields back, removing each server key together with its folder key when that server
' is empty. Messages go out through four events: R ones when reporting is on, L ones otherwise,
' and ReadString raises both when logging and reporting.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Math
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Configuration

Public Class BackupSettings
''' <summary>
''' Copied from the bRptValues argument of the last ReadSettings call and kept afterwards, so
''' ErrorEvent keeps routing SetReader errors to the R or L events by that choice.
''' </summary>
Private bReportValues As Boolean = False
Public bDebugLog As Boolean = False
Public sProgramPath As String
Public sSettingsName As String
Public sSQLServer As String
Public sSQL2005Server As String
Public sVistaServer As String
Public sBackupFolder As String
Public sBackup2005Folder As String
Public sBackupVistaFolder As String
Public sBackupDays As String
Public sBackupTime As String
Public bBackupSuccess As Boolean
Public dBackupDate As Date
''' <summary>
''' Accepted day names, filled in the constructor from the full week list. Each BackupDays entry
''' must match one of these, ignoring case.
''' </summary>
Public sDayTokens() As String
''' <summary>
''' Index 0 is "False" and index 1 is "True". ReadValue returns an index into this array, and the
''' caller turns the token back into a Boolean with Convert.ToBoolean.
''' </summary>
Public sBoolTokens() As String
''' <summary>
''' The invariant culture and the "g" pattern are used both when the backup date is written and when
''' it is parsed, so the text reads back the same on any machine culture. "g" keeps hours and
''' minutes but drops seconds.
''' </summary>
Private InvC As CultureInfo = Globalization.CultureInfo.InvariantCulture
Private sDateFormat As String = "g"

    Public Sub New()
        bDebugLog = False
        sProgramPath = ""
        sSettingsName = "PSBSrv.exe.config"
        sSQLServer = ""
        sSQL2005Server = ""
        sVistaServer = ""
        sBackupDays = "Sunday;Monday;Tuesday;Wednesday;Thursday;Friday;Saturday"
        sBackupTime = "00:00:00"
        sBackupFolder = ""
        sBackup2005Folder = ""
        sBackupVistaFolder = ""
        sBoolTokens = Regex.Split("False;True", ";")
        ' The order matters: the day tokens are split from the seven-day list before sBackupDays
        ' is narrowed to the single default "Sunday".
        sDayTokens = Regex.Split(sBackupDays, ";")
        sBackupDays = "Sunday"
        bBackupSuccess = False
        ' The starting last-backup date is one week before the moment of construction.
        dBackupDate = Now
        dBackupDate = dBackupDate.AddDays(-7)
    End Sub

''' <summary>
''' Returns the configured text, or DefaultValue when the key gives empty text or GetValue throws.
''' When bLog is set, a found value raises LInfoEvent, plus RInfoEvent if bReport is also set. A
''' thrown read raises only LInfoEvent.
''' </summary>
Private Function ReadString(ByRef cfgAppSettings As SetReader, ByVal Name As String, ByVal DefaultValue As String, ByVal bLog As Boolean, ByVal bReport As Boolean) As String
Dim sValue As String
Dim sLogString As String

        Try
            sValue = cfgAppSettings.GetValue(Name)
            ' VB string equality treats Nothing as equal to String.Empty, so a Nothing result also
            ' falls back to the default here.
            If sValue = String.Empty Then sValue = DefaultValue

            sLogString = String.Format("  {0} = {1}", Name, sValue)
            If bLog Then
                If bReport Then
                    RaiseEvent RInfoEvent(sLogString)
                End If
                RaiseEvent LInfoEvent(sLogString)
            End If
        Catch ex As Exception
            sValue = DefaultValue
            ' The log text shows "Empty string" instead of a blank when the default has zero
            ' length. Len also gives 0 for Nothing.
            sLogString = CStr(IIf(Len(DefaultValue) <> 0, String.Format("  {0} = {1} (default)", Name, DefaultValue), String.Format("  {0} = {1} (default)", Name, "Empty string")))
            If bLog Then
                RaiseEvent LInfoEvent(sLogString)
            End If
        End Try

        ReadString = sValue

    End Function

''' <summary>
''' Maps a setting's text to the index of the first token it matches, trimmed and ignoring case, and
''' otherwise returns DefaultValue. DefaultValue must be a valid index into Tokens, because the log
''' messages index with it. For example, with the bool tokens, " true" becomes "TRUE", matches
''' "True" at index 1, and returns 1. "yes" matches nothing and returns the default 0.
''' </summary>
Private Function ReadValue(ByRef cfgAppSettings As SetReader, ByVal Name As String, ByRef Tokens() As String, ByVal DefaultValue As Integer, ByVal bLog As Boolean, ByVal bReport As Boolean) As Integer
Dim iReadValue As Integer, iToken As Integer, iValue As Integer
Dim sValue As String
Dim sLogString As String

        iReadValue = DefaultValue
        Try
            sValue = Trim(cfgAppSettings.GetValue(Name))
            iValue = -1
            For iToken = LBound(Tokens) To UBound(Tokens)
                If UCase(Trim(sValue)) = UCase(Trim(Tokens(iToken))) Then
                    iValue = iToken
                    Exit For
                End If
            Next

            If iValue = -1 Then
                sLogString = String.Format("  {0} = {1} (default) because {2} incorrect", Name, Tokens(DefaultValue), Name)
                If bLog Then
                    If bReport Then
                        RaiseEvent RErrorEvent(sLogString)
                    Else
                        RaiseEvent LErrorEvent(sLogString)
                    End If
                End If
                ' Leaves the Try with iValue still -1, so the check below keeps DefaultValue.
                Exit Try
            End If

            sLogString = String.Format("  {0} = {1}", Name, Tokens(iValue))
            If bLog Then
                If bReport Then
                    RaiseEvent RInfoEvent(sLogString)
                Else
                    RaiseEvent LInfoEvent(sLogString)
                End If
            End If
        Catch ex As Exception
            sLogString = String.Format("  {0} = {1} (default)", Name, Tokens(DefaultValue))
            If bLog Then
                If bReport Then
                    RaiseEvent RInfoEvent(sLogString)
                Else
                    RaiseEvent LInfoEvent(sLogString)
                End If
            End If
            ' -2 marks a failed read. Only a non-negative iValue replaces DefaultValue, so both -1
            ' and -2 return the default.
            iValue = -2
        End Try

        If iValue >= 0 Then iReadValue = iValue
        ReadValue = iReadValue

    End Function

    ''' <summary>
    ''' Attached to SetReader's ErrorEvent in ReadSettings. It prefixes the source and raises an R
    ''' or L error depending on the last reporting choice.
    ''' </summary>
    Public Sub ErrorEvent(ByVal source As String, ByVal message As String)
        If bReportValues Then
            RaiseEvent RErrorEvent(source & ": " & message)
        Else
            RaiseEvent LErrorEvent(source & ": " & message)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when an exception escapes the per-setting handling. In that case every
    ''' field is reset to its value from before the call. Bad individual values are replaced one by
    ''' one, and the result is still True.
    ''' </summary>
    Public Function ReadSettings(ByVal bLogValues As Boolean, ByVal bRptValues As Boolean) As Boolean
Dim bReturn As Boolean = True

        ' These snapshots act as the fallbacks. On the first call after New they are the
        ' constructor values. On later calls they are whatever the previous read or the caller
        ' left in the fields.
        Dim sSQLDefault As String = sSQLServer
        Dim sSQL2005Default As String = sSQL2005Server
        Dim sVistaDefault As String = sVistaServer
        Dim sBackupDefault As String = sBackupFolder
        Dim sBackup2005Default As String = sBackup2005Folder
        Dim sBackupVistaDefault As String = sBackupVistaFolder
        Dim sBackupDaysDefault As String = sBackupDays
        Dim sBackupTimeDefault As String = sBackupTime
        Dim bBackupSuccessDefault As Boolean = bBackupSuccess
        Dim dBackupDateDefault As DateTime = dBackupDate
        Dim bDebugLogDefault As Boolean = bDebugLog
        Dim sProgramPathDefault As String = sProgramPath

        ' Stored before the SetReader exists, so ErrorEvent routes any SetReader errors by this
        ' call's choice.
        bReportValues = bRptValues

        Try
            ' The header goes to the R event when reporting, and to the L event only when logging
            ' is on.
            If bReportValues Then
                RaiseEvent RInfoEvent("Read settings file: " & sSettingsName)
            ElseIf bLogValues Then
                RaiseEvent LInfoEvent("Read settings file: " & sSettingsName)
            End If

            Dim cfgAppSettings As SetReader = New SetReader
            AddHandler cfgAppSettings.ErrorEvent, AddressOf ErrorEvent

            'Read I/O settings
            Dim sSetupFilePath As String = sSettingsName
            ' A missing file is replaced by a minimal configuration whose appSettings holds one
            ' Dummy key, so loadFromConfig has a file to open. If creating it fails, the error is
            ' only reported and the read goes on.
            If Not File.Exists(sSetupFilePath) Then
                Try
                    Dim sw As New StreamWriter(sSetupFilePath)
                    sw.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
                    sw.WriteLine("<configuration>")
                    sw.WriteLine("  <appSettings>")
                    sw.WriteLine("    <add key=""Dummy"" value="""" />")
                    sw.WriteLine("  </appSettings>")
                    sw.WriteLine("</configuration>")
                    sw.Close()
                Catch ex As Exception
                    If bReportValues Then
                        RaiseEvent RErrorEvent("Can't create settings file " & sSetupFilePath)
                    Else
                        RaiseEvent LErrorEvent("Can't create settings file " & sSetupFilePath)
                    End If
                End Try
            End If
            cfgAppSettings.loadFromConfig(sSetupFilePath)

            ' A missing or unknown value gives index 0, which is False.
            bDebugLog = Convert.ToBoolean(sBoolTokens(ReadValue(cfgAppSettings, "Backup.DebugLog", sBoolTokens, 0, bLogValues, bReportValues)))
            sProgramPath = ReadString(cfgAppSettings, "Backup.Program", sProgramPathDefault, bLogValues, bReportValues)

            sSQLServer = ReadString(cfgAppSettings, "Backup.SQLServer", sSQLDefault, bLogValues, bReportValues)
            ' ReadString can return Nothing only when its default is Nothing, and this turns that
            ' into an empty string.
            sSQLServer = CStr(IIf(sSQLServer Is Nothing, "", sSQLServer))
            sSQL2005Server = ReadString(cfgAppSettings, "Backup.SQL2005Server", sSQL2005Default, bLogValues, bReportValues)
            sSQL2005Server = CStr(IIf(sSQL2005Server Is Nothing, "", sSQL2005Server))
            sVistaServer = ReadString(cfgAppSettings, "Backup.VistaServer", sVistaDefault, bLogValues, bReportValues)
            sVistaServer = CStr(IIf(sVistaServer Is Nothing, "", sVistaServer))

            sBackupFolder = ReadString(cfgAppSettings, "Backup.BackupFolder", sBackupDefault, bLogValues, bReportValues)
            sBackupFolder = CStr(IIf(sBackupFolder Is Nothing, "", sBackupFolder))
            sBackupFolder = sBackupFolder.Trim
            ' An empty folder is kept as is without a check. A folder that does not exist is
            ' reported and replaced by the snapshot value, which is not checked again. These
            ' messages are raised even when bLogValues is False.
            If sBackupFolder.Length > 0 Then
                If Not Directory.Exists(sBackupFolder) Then
                    If bReportValues Then
                        RaiseEvent RErrorEvent("  *** Directory doesn't exists: " & sBackupFolder)
                    Else
                        RaiseEvent LErrorEvent("  *** Directory doesn't exists: " & sBackupFolder)
                    End If
                    sBackupFolder = sBackupDefault
                    If bReportValues Then
                        RaiseEvent RInfoEvent("  Backup.BackupFolder = " & sBackupDefault)
                    Else
                        RaiseEvent LInfoEvent("  Backup.BackupFolder = " & sBackupDefault)
                    End If
                End If
            End If

            sBackup2005Folder = ReadString(cfgAppSettings, "Backup.Backup2005Folder", sBackup2005Default, bLogValues, bReportValues)
            sBackup2005Folder = CStr(IIf(sBackupFolder Is Nothing, "", sBackup2005Folder))
            sBackup2005Folder = sBackup2005Folder.Trim
            If sBackup2005Folder.Length > 0 Then
                If Not Directory.Exists(sBackup2005Folder) Then
                    If bReportValues Then
                        RaiseEvent RErrorEvent("  *** Directory doesn't exists: " & sBackup2005Folder)
                    Else
                        RaiseEvent LErrorEvent("  *** Directory doesn't exists: " & sBackup2005Folder)
                    End If
                    sBackup2005Folder = sBackup2005Default
                    If bReportValues Then
                        RaiseEvent RInfoEvent("  Backup.Backup2005Folder = " & sBackup2005Default)
                    Else
                        RaiseEvent LInfoEvent("  Backup.Backup2005Folder = " & sBackup2005Default)
                    End If
                End If
            End If

            sBackupVistaFolder = ReadString(cfgAppSettings, "Backup.BackupVistaFolder", sBackupVistaDefault, bLogValues, bReportValues)
            sBackupVistaFolder = CStr(IIf(sBackupFolder Is Nothing, "", sBackupVistaFolder))
            sBackupVistaFolder = sBackupVistaFolder.Trim
            If sBackupVistaFolder.Length > 0 Then
                If Not Directory.Exists(sBackupVistaFolder) Then
                    If bReportValues Then
                        RaiseEvent RErrorEvent("  *** Directory doesn't exists: " & sBackupVistaFolder)
                    Else
                        RaiseEvent LErrorEvent("  *** Directory doesn't exists: " & sBackupVistaFolder)
                    End If
                    sBackupVistaFolder = sBackupVistaDefault
                    If bReportValues Then
                        RaiseEvent RInfoEvent("  Backup.BackupVistaFolder = " & sBackupVistaDefault)
                    Else
                        RaiseEvent LInfoEvent("  Backup.BackupVistaFolder = " & sBackupVistaDefault)
                    End If
                End If
            End If

            sBackupDays = ReadString(cfgAppSettings, "Backup.BackupDays", sBackupDaysDefault, bLogValues, bReportValues)
            sBackupDays = CStr(IIf(sBackupDays Is Nothing, "", sBackupDays))
            sBackupDays = sBackupDays.Trim
            Dim ok As Boolean, iok As Integer
            Dim elem As String

            Dim aDayTokens() As String
            Dim iday As Integer

            ' Splits on ";" and checks each trimmed, non-empty entry against the day tokens, so
            ' blank entries from a trailing ";" are skipped. For example, "monday; Friday;" passes
            ' and is stored unchanged, while "Mon;Tue" fails on "Mon" and the whole string reverts
            ' to the snapshot value.
            aDayTokens = Regex.Split(sBackupDays, ";")
            If aDayTokens.Length > 0 Then
                For iday = LBound(aDayTokens) To UBound(aDayTokens)
                    elem = aDayTokens(iday)
                    elem = elem.Trim
                    If elem <> String.Empty Then
                        'check if the string is not one of the tokens
                        ok = False
                        For iok = LBound(sDayTokens) To UBound(sDayTokens)
                            If elem.ToUpper = sDayTokens(iok).ToUpper Then
                                'no problem
                                ok = True
                                Exit For
                            End If
                        Next iok
                        If ok = False Then
                            'string had something that was unknown
                            If bReportValues Then
                                RaiseEvent RErrorEvent("  *** Wrong days string: " & sBackupDays)
                            Else
                                RaiseEvent LErrorEvent("  *** Wrong days string: " & sBackupDays)
                            End If
                            sBackupDays = sBackupDaysDefault
                            If bReportValues Then
                                RaiseEvent RInfoEvent("  Backup.BackupDays = " & sBackupDays)
                            Else
                                RaiseEvent LInfoEvent("  Backup.BackupDays = " & sBackupDays)

                            End If
                            ' Stops at the first bad entry, so only one error and one fallback
                            ' message are raised.
                            Exit For
                        End If
                    End If
                Next
            End If

            sBackupTime = ReadString(cfgAppSettings, "Backup.BackupTime", sBackupTimeDefault, bLogValues, bReportValues).Trim
            sBackupTime = CStr(IIf(sBackupTime Is Nothing, "", sBackupTime))
            sBackupTime = sBackupTime.Trim

            'Regular expression for time
            Dim re As Regex = New Regex("^([01][0-9]|2[0-3]):[0-5][0-9]:[0-5][0-9]$")
            Dim bTimeOk As Boolean
            ' The whole value must be hh:mm:ss with hours 00-23 and minutes and seconds 00-59. For
            ' example, "23:30:00" passes. The value is kept as text.
            bTimeOk = re.IsMatch(sBackupTime)
            ' A time that does not match is replaced by the snapshot value, which is not matched
            ' again.
            If bTimeOk = False Then
                If bReportValues Then
                    RaiseEvent RErrorEvent("  *** Wrong time string: " & sBackupTime)
                Else
                    RaiseEvent LErrorEvent("  *** Wrong time string: " & sBackupTime)
                End If
                'use default
                sBackupTime = sBackupTimeDefault
                If bReportValues Then
                    RaiseEvent RInfoEvent("  Backup.BackupTime = " & sBackupTime)
                Else
                    RaiseEvent LInfoEvent("  Backup.BackupTime = " & sBackupTime)
                End If
            End If

            ' Read the same way as DebugLog: anything other than a case-insensitive "True" or
            ' "False" gives False.
            bBackupSuccess = Convert.ToBoolean(sBoolTokens(ReadValue(cfgAppSettings, "Backup.BackupSuccess", sBoolTokens, 0, bLogValues, bReportValues)))

            Dim sLastRun As String
            Try
                ' The fallback is the snapshot date formatted with the same pattern and culture as
                ' SaveSettings uses, so a missing key still produces text that Date.Parse can
                ' read. A value that fails to parse lands in the Catch below.
                sLastRun = ReadString(cfgAppSettings, "Backup.BackupDate", dBackupDateDefault.ToString(sDateFormat, InvC), bLogValues, bReportValues)
                dBackupDate = Date.Parse(sLastRun, InvC)
            Catch ex As Exception
                If bReportValues Then
                    ' The date shown here is the one held before this read, because the failed
                    ' parse did not assign dBackupDate.
                    RaiseEvent RErrorEvent("  *** Wrong backup date string: " & CStr(dBackupDate))
                Else
                    RaiseEvent LErrorEvent("  *** Wrong backup date string: " & CStr(dBackupDate))
                End If
                dBackupDate = dBackupDateDefault
                If bReportValues Then
                    RaiseEvent RErrorEvent("  Backup date string: " & dBackupDate.ToString)
                Else
                    RaiseEvent LErrorEvent("  Backup date string: " & dBackupDate.ToString)
                End If
            End Try

        Catch ex As Exception
            'defaults
            bReturn = False
            ' Reached for exceptions not handled inside, such as failures while constructing or
            ' loading the SetReader. Every field returns to its snapshot, including any already
            ' replaced earlier in this call. The list of values is raised only when bLogValues is
            ' set.
            bDebugLog = bDebugLogDefault
            sProgramPath = sProgramPathDefault
            sSQLServer = sSQLDefault
            sSQL2005Server = sSQL2005Default
            sVistaServer = sVistaDefault
            sBackupFolder = sBackupDefault
            sBackup2005Folder = sBackup2005Default
            sBackupVistaFolder = sBackupVistaDefault
            sBackupDays = sBackupDaysDefault
            sBackupTime = sBackupTimeDefault
            bBackupSuccess = bBackupSuccessDefault
            dBackupDate = dBackupDateDefault

            If bLogValues Then
                If bReportValues Then
                    RaiseEvent RErrorEvent("Read settings exception - all default:" & ex.Message)
                    RaiseEvent RInfoEvent("  Backup.DebugLog = " & bDebugLog.ToString)
                    RaiseEvent RInfoEvent("  Backup.Program = " & sProgramPath)
                    RaiseEvent RInfoEvent("  Backup.SQLServer = " & sSQLServer)
                    RaiseEvent RInfoEvent("  Backup.SQL2005Server = " & sSQL2005Server)
                    RaiseEvent RInfoEvent("  Backup.VistaServer = " & sVistaServer)
                    RaiseEvent RInfoEvent("  Backup.BackupFolder = " & sBackupFolder)
                    RaiseEvent RInfoEvent("  Backup.Backup2005Folder = " & sBackup2005Folder)
                    RaiseEvent RInfoEvent("  Backup.BackupVistaFolder = " & sBackupVistaFolder)
                    RaiseEvent RInfoEvent("  Backup.BackupDays = " & sBackupDays)
                    RaiseEvent RInfoEvent("  Backup.BackupTime = " & sBackupTime)
                    RaiseEvent RInfoEvent("  Backup.BackupSuccess = " & bBackupSuccess.ToString)
                    RaiseEvent RInfoEvent("  Backup.BackupDate = " & dBackupDate.ToString)
                Else
                    RaiseEvent LErrorEvent("Read settings exception - all default:" & ex.Message)
                    RaiseEvent LInfoEvent("  Backup.DebugLog = " & bDebugLog.ToString)
                    RaiseEvent LInfoEvent("  Backup.Program = " & sProgramPath)
                    RaiseEvent LInfoEvent("  Backup.SQLServer = " & sSQLServer)
                    RaiseEvent LInfoEvent("  Backup.SQL2005Server = " & sSQL2005Server)
                    RaiseEvent LInfoEvent("  Backup.VistaServer = " & sVistaServer)
                    RaiseEvent LInfoEvent("  Backup.BackupFolder = " & sBackupFolder)
                    RaiseEvent LInfoEvent("  Backup.Backup2005Folder = " & sBackup2005Folder)
                    RaiseEvent LInfoEvent("  Backup.BackupVistaFolder = " & sBackupVistaFolder)
                    RaiseEvent LInfoEvent("  Backup.BackupDays = " & sBackupDays)
                    RaiseEvent LInfoEvent("  Backup.BackupTime = " & sBackupTime)
                    RaiseEvent LInfoEvent("  Backup.BackupSuccess = " & bBackupSuccess.ToString)
                    RaiseEvent LInfoEvent("  Backup.BackupDate = " & dBackupDate.ToString)
                End If
            End If
        End Try

        ReadSettings = bReturn

    End Function

    ''' <summary>
    ''' Loads the file named by sSettingsName without creating it, updates or deletes each key, and
    ''' then calls saveToConfig. No handler is attached to the reader's ErrorEvent here, and there
    ''' is no Try block, so any exception reaches the caller.
    ''' </summary>
    Public Sub SaveSettings()
        Dim cfgAppSettings As SetReader = New SetReader

        Dim sSetupFilePath As String = sSettingsName
        cfgAppSettings.loadFromConfig(sSetupFilePath)

        cfgAppSettings.UpdateKey("Backup.DebugLog", bDebugLog.ToString)
        cfgAppSettings.UpdateKey("Backup.Program", sProgramPath)
        ' An empty server name removes both the server key and its folder key, even when the
        ' folder field holds a path.
        If sSQLServer = "" Then
            cfgAppSettings.DeleteKey("Backup.SQLServer")
            cfgAppSettings.DeleteKey("Backup.BackupFolder")
        Else
            cfgAppSettings.UpdateKey("Backup.SQLServer", sSQLServer)
            cfgAppSettings.UpdateKey("Backup.BackupFolder", sBackupFolder)
        End If
        If sSQL2005Server = "" Then
            cfgAppSettings.DeleteKey("Backup.SQL2005Server")
            cfgAppSettings.DeleteKey("Backup.Backup2005Folder")
        Else
            cfgAppSettings.UpdateKey("Backup.SQL2005Server", sSQL2005Server)
            cfgAppSettings.UpdateKey("Backup.Backup2005Folder", sBackup2005Folder)
        End If
        If sVistaServer = "" Then
            cfgAppSettings.DeleteKey("Backup.VistaServer")
            cfgAppSettings.DeleteKey("Backup.BackupVistaFolder")
        Else
            cfgAppSettings.UpdateKey("Backup.VistaServer", sVistaServer)
            cfgAppSettings.UpdateKey("Backup.BackupVistaFolder", sBackupVistaFolder)
        End If

        cfgAppSettings.UpdateKey("Backup.BackupDays", sBackupDays)
        cfgAppSettings.UpdateKey("Backup.BackupTime", sBackupTime)
        cfgAppSettings.UpdateKey("Backup.BackupSuccess", bBackupSuccess.ToString)
        ' Uses the same "g" pattern and invariant culture that ReadSettings parses with, so the
        ' saved date reads back to the minute.
        cfgAppSettings.UpdateKey("Backup.BackupDate", dBackupDate.ToString(sDateFormat, InvC))
        cfgAppSettings.saveToConfig()

    End Sub

#Region "EventDefinitions"
    ''' <summary>
    ''' The R and L pairs carry the same messages. Which of them ReadSettings and ErrorEvent raise
    ''' depends on the reporting flag passed to ReadSettings.
    ''' </summary>
    Public Event RErrorEvent(ByVal description As String)
    Public Event LErrorEvent(ByVal description As String)
    Public Event RInfoEvent(ByVal description As String)
    Public Event LInfoEvent(ByVal description As String)
#End Region


End Class
