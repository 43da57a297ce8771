Imports System
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.Cryptography

''' <summary>
''' Progress sink for long work; IsAborting lets the worker poll for a cancel request between steps.
''' </summary>
Public Interface IProgressCallback

    Sub Begin(ByVal minimum As Integer, ByVal maximum As Integer)

    Sub Begin()

    Sub SetRange(ByVal minimum As Integer, ByVal maximum As Integer)

    Sub SetText(ByVal text As String)

    Sub StepTo(ByVal val As Integer)

    Sub Increment(ByVal val As Integer)

    ReadOnly Property IsAborting() As Boolean

    Sub EndOfWork()

    Property Parameter() As Object

End Interface

Public Module Utilities

    Public Enum CryptoAction
        actionEncrypt
        actionDecrypt
    End Enum

    Public Enum FolderOwner
        FT_MyDocuments
        FT_SharedApp
    End Enum

    Public Enum FolderType
        FT_LogFolder
        FT_SettingsFolder
    End Enum

    Public Enum LogEventType
        Information = 1
        Warning = 2
        SingleError = 3
        CriticalError = 4
    End Enum

    Public Const MAX_PATH As Integer = 260
    Public Const BUFSIZE As Integer = 65535
    ''' <summary>
    ''' This differs from sRalvavanFolder only in letter case; the folder builders use
    ''' sRalvavanFolder, and Windows paths ignore case.
    ''' </summary>
    Public Const sDefaultRalvavanFolder As String = "RALVAVAN Saved Files"
    Public Const sDefaultBackupFolder As String = "SQL backup"
    ''' <summary>
    ''' Timeout in milliseconds for AcquireWriterLock on the log and report locks.
    ''' </summary>
    Public Const iLockTime As Integer = 100

    Public sRalvavanFolder As String = "Ralvavan Saved Files"
    Public sSettingsFolder As String = "Personal Settings"
    ''' <summary>
    ''' The log and settings folders share a default name, so both folder types resolve to the same
    ''' directory unless one name is changed.
    ''' </summary>
    Public sLogFolder As String = "Personal Settings"
    Public ldir As String = String.Empty

    Private _LogPath As String
    Private _HlpPath As String

    Private _RptPath As String
    Private bDebug As Boolean = False

    ''' <summary>
    ''' rwl serialises writes to the log file, and rwl2 serialises writes to the report file.
    ''' </summary>
    Public rwl As New System.Threading.ReaderWriterLock()
    Public rwl2 As New System.Threading.ReaderWriterLock()

    ''' <summary>
    ''' Maps each event type to the one-character mark shown in every log and report line; unknown
    ''' values give "?".
    ''' </summary>
    Function GetMark(ByVal _let As LogEventType) As String
        Select Case _let

            Case LogEventType.Information
                Return "i"
            Case LogEventType.Warning
                Return "!"
            Case LogEventType.SingleError
                Return "e"
            Case LogEventType.CriticalError
                Return "x"
            Case Else
                Return "?"
        End Select

    End Function

    ''' <summary>
    ''' Opening in append mode creates an empty file if it is missing. Open failures are ignored,
    ''' and the new path is returned anyway.
    ''' </summary>
    Function HlpPath(ByVal path As String) As String
        Dim oldHlp As String = _HlpPath
        _HlpPath = path

        Dim filehlp As Integer = FreeFile()

        Try
            FileOpen(filehlp, _HlpPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite)
            FileClose(filehlp)
        Catch e As Exception

        End Try

        Return _HlpPath
    End Function

    Function LogPath(ByVal path As String) As String
        Dim oldLog As String = _LogPath
        _LogPath = path

        Dim fileLog As Integer = FreeFile()

        Try

            FileOpen(fileLog, _LogPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite)
            ' Appends a row of 80 asterisks to mark where the log was set again.
            Print(fileLog, Replace(Space(80), " ", "*") + vbCrLf)
            FileClose(fileLog)
        Catch e As Exception

        End Try

        Return _LogPath
    End Function

    Public Sub FileLogWrite(ByVal eventtype As LogEventType, ByVal msg As String)
        Dim fileLog As Integer = FreeFile()
        ' A timeout throws before the Try, so no line is written and the exception reaches the
        ' caller.
        rwl.AcquireWriterLock(iLockTime)

        Try
            FileOpen(fileLog, _LogPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite)

            ' The timestamp uses the current culture's format, and the mark comes from GetMark, as
            ' in "[<time>] [e] text".
            Dim log_msg As String = String.Format("[{0}] [{1}] {2}", DateTime.Now, GetMark(eventtype), msg)
            ' An empty message writes nothing; any non-zero length counts as True.
            If msg.Length Then
                Print(fileLog, log_msg + vbCrLf)
            End If

            FileClose(fileLog)
        Catch e As Exception
            FileClose(fileLog)
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub

    Public Sub LogWrite(ByVal eventtype As LogEventType, ByVal msg As String)
        FileLogWrite(eventtype, msg)
    End Sub

    ''' <summary>
    ''' Cuts the string at the first null character, as left in fixed Win32 buffers; a string
    ''' without one is returned unchanged.
    ''' </summary>
    Function Trim0(ByVal sName As String) As String
        Dim sPos As Integer
        Dim retval As String

        sPos = InStr(sName, vbNullChar)
        If sPos > 0 Then
            retval = Left$(sName, sPos - 1)
        Else
            retval = sName
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Replaces each character that Windows forbids in file names with "_", so "a:b?c" becomes
    ''' "a_b_c".
    ''' </summary>
    Function CorrectFileName(ByVal name As String) As String
        Dim o As String
        Dim ret As String
        o = name
        ret = o.Replace(":", "_")
        ret = ret.Replace("\", "_")
        ret = ret.Replace("?", "_")
        ret = ret.Replace("*", "_")
        ret = ret.Replace("/", "_")
        ret = ret.Replace("|", "_")
        ret = ret.Replace(">", "_")
        ret = ret.Replace("<", "_")
        ret = ret.Replace("""", "_")
        Return ret
    End Function
    ''' <summary>
    ''' Sizes above 1073741824 bytes (2^30) are shown in gigabytes, others in megabytes, with two
    ''' decimals. For example, 1073741824 gives "1024.00 Mbytes" and 2147483648 gives "2.00 Gbytes".
    ''' </summary>
    Public Function SizeString(ByVal lBytesSize As Long) As String
        Dim GB As Double
        Dim MB As Double

        If (lBytesSize > 1073741824) Then

            GB = lBytesSize / 1073741824.0F
            Return GB.ToString("0.00") + " Gbytes"
        Else
            MB = lBytesSize / 1048576.0F
            Return MB.ToString("0.00") + " Mbytes"
        End If

    End Function
    <DllImport("kernel32.dll", EntryPoint:="GetDiskFreeSpace", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Function GetDiskFreeSpace(ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Boolean
    End Function
    Public Function GetFreeSpace(ByRef sDrive As String) As Long
        Dim sektor, BytesPerSektor, FreeOnDisk, TotalOnDisk, SpaceOnDisk As Long
        Dim FreeBytes As Double
        Dim str As String

        str = sDrive & vbNullChar

        GetFreeSpace = GetDiskFreeSpace(str, sektor, BytesPerSektor, FreeOnDisk, TotalOnDisk)

        ' Free bytes are sectors per cluster × bytes per sector × free clusters, for example 8 ×
        ' 512 × 1000 = 4096000.
        SpaceOnDisk = sektor * BytesPerSektor
        FreeBytes = SpaceOnDisk * FreeOnDisk
        GetFreeSpace = FreeBytes
    End Function
    ''' <summary>
    ''' Builds year-month-day hour:minute:second with zero-padded fields and a 24-hour clock, so the
    ''' result does not depend on culture. It returns "0" on failure.
    ''' </summary>
    Public Function SQLDateTime(ByVal dDate As Date) As String
        Try
            Dim sDate As String
            sDate = dDate.Year.ToString("D4") + "-" + dDate.Month.ToString("D2") + "-" + dDate.Day.ToString("D2") + " " + dDate.Hour.ToString("D2") + ":" + dDate.Minute.ToString("D2") + ":" + dDate.Second.ToString("D2")
            Return sDate
        Catch e As Exception
            LogWrite(LogEventType.SingleError, "SQLiteDateTime: " + e.Message)
            Return "0"
        End Try

    End Function
    ''' <summary>
    ''' Returns 1 when the folder exists afterwards, including when it already existed, which is
    ''' still logged as an error. Returns 0 when creation fails.
    ''' </summary>
    Public Function CreateFolder(ByVal sPath As String) As Integer
        If Directory.Exists(sPath) Then
            LogWrite(LogEventType.SingleError, "CreateFolder: Directory already exists:" + sPath)
            Return 1
        End If

        Try
            Dim di As DirectoryInfo = Directory.CreateDirectory(sPath)
        Catch e As Exception

            LogWrite(LogEventType.SingleError, "CreateFolder: " + e.Message)
            Return 0
        End Try

        Return 1
    End Function
    Public Function GetStrFromBufferA(ByVal sz As String) As String
        ' InStr returns 0 when there is no null character, and If treats any non-zero position as
        ' True.
        If InStr(sz, vbNullChar) Then
            GetStrFromBufferA = Left$(sz, InStr(sz, vbNullChar) - 1)
        Else
            GetStrFromBufferA = sz
        End If

    End Function
    <DllImport("kernel32.dll", EntryPoint:="FormatMessage")> _
    Public Function FormatMessage(ByVal dwFlags As Int32, ByRef lpSource As IntPtr, ByVal dwMessageId As Int32, ByVal dwLanguageId As Int32, ByRef lpBuffer As String, ByVal nSize As Int32, ByRef Arguments As IntPtr) As Int32
    End Function
    Public Function GetErrorMessage(ByVal errorCode As Integer) As String

        Dim FORMAT_MESSAGE_ALLOCATE_BUFFER As Int32 = &H100
        Dim FORMAT_MESSAGE_IGNORE_INSERTS As Int32 = &H200
        Dim FORMAT_MESSAGE_FROM_SYSTEM As Int32 = &H1000

        Dim messageSize As Int32 = 255
        Dim lpMsgBuf As String = ""
        Dim dwFlags As Int32 = FORMAT_MESSAGE_ALLOCATE_BUFFER Or FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS
        ' ---------------------- Parameters ----------------------
        ' lpSource n/a
        Dim lpSource As IntPtr = IntPtr.Zero
        ' lpArguments
        Dim lpArguments As IntPtr = IntPtr.Zero

        ' -------------------------------------------------------------

        Dim retVal As Int32 = FormatMessage(dwFlags, lpSource, errorCode, 0, lpMsgBuf, messageSize, lpArguments)
        ' FormatMessage returns the number of characters written, so 0 means no text was produced.
        If 0 = retVal Then
            Throw New System.Exception("Failed to format message for error code " & errorCode.ToString() & ". ")
        End If

        Return lpMsgBuf
    End Function

    Public Function MD5Hash(ByVal src As String) As String

        Dim encoder As Encoder = Encoding.Unicode.GetEncoder()

        ' Create a buffer large enough to hold the string 
        Dim unicodeText As Byte() = New Byte(src.Length * 2 - 1) {}
        encoder.GetBytes(src.ToCharArray(), 0, src.Length, unicodeText, 0, True)

        ' Now that we have a byte array we can ask the CSP to hash it 
        Dim md5Csp As MD5 = New MD5CryptoServiceProvider()
        Dim result As Byte() = md5Csp.ComputeHash(unicodeText)

        ' Build the final string by converting each byte 
        ' into hex and appending it to a StringBuilder 
        Dim sb As StringBuilder = New StringBuilder(2 + result.Length * 2)

        Dim c As Byte
        For Each c In result

            ' "x2" gives two lowercase hex digits per byte, so 16 bytes become 32 characters.
            sb.Append(c.ToString("x2"))
        Next

        'and return it 
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Uses the same layout as SQLDateTime, but with a three-letter English month name between the
    ''' dashes. It returns "0" on failure.
    ''' </summary>
    Public Function WebDateTime(ByVal dDate As Date) As String
        Try
            Dim sDate As String
            sDate = dDate.Year.ToString("D4") + "-"
            Select Case dDate.Month
                Case 1
                    sDate = sDate + "Jan" + "-"
                Case 2
                    sDate = sDate + "Feb" + "-"
                Case 3
                    sDate = sDate + "Mar" + "-"
                Case 4
                    sDate = sDate + "Apr" + "-"
                Case 5
                    sDate = sDate + "May" + "-"
                Case 6
                    sDate = sDate + "Jun" + "-"
                Case 7
                    sDate = sDate + "Jul" + "-"
                Case 8
                    sDate = sDate + "Aug" + "-"
                Case 9
                    sDate = sDate + "Sep" + "-"
                Case 10
                    sDate = sDate + "Oct" + "-"
                Case 11
                    sDate = sDate + "Nov" + "-"
                Case 12
                    sDate = sDate + "Dec" + "-"

            End Select

            sDate = sDate + dDate.Day.ToString("D2") + " " + dDate.Hour.ToString("D2") + ":" + dDate.Minute.ToString("D2") + ":" + dDate.Second.ToString("D2")
            Return sDate
        Catch e As Exception
            LogWrite(LogEventType.SingleError, "WebDateTime: " + e.Message)
            Return "0"
        End Try


    End Function

    ''' <summary>
    ''' Any string that DateTime.Parse accepts under the current culture counts as valid; the parsed
    ''' value is discarded.
    ''' </summary>
    Function isValidDate(ByVal strMyDateTime As String) As Boolean
        Dim bIsValidDate As Boolean = True ' assume it will succeed
        Try
            ' try parsing the 'strMyDateTime' parameter
            ' If it succeeds, then it is a date/time string
            ' If it fails, then it is not a date/time string

            Dim dtm As DateTime = DateTime.Parse(strMyDateTime)
        Catch ex As Exception
            bIsValidDate = False ' assumption is wrong, set it back to false
        End Try
        Return bIsValidDate
    End Function
    '================================================
    ' Function: GetKeyByteArray (utility function)
    ' Input: Password string.
    ' Output: Byte array
    ' Description: Convert a password to a byte array
    '              16 characters long
    '================================================
    Function GetKeyByteArray(ByVal sPassword As String) As Byte()

        ' The result is always 16 bytes: the ANSI codes of the first 16 characters, padded with
        ' spaces when the password is shorter. An empty password gives 16 spaces.
        Dim iLenPassword As Integer
        'Length of the password
        Dim iLenByteArrayKeys As Integer
        'Length of the return array
        Dim i As Integer
        Dim bArrayKeys() As Byte
        'Array to hold the keys
        Dim bArrayPassword() As Byte
        'Temporary array to hold the password

        iLenPassword = sPassword.Length

        ' get the length of the key
        iLenByteArrayKeys = iLenPassword / 16

        ' Determine if a fractional block of size 16
        If (iLenPassword Mod 16) OrElse iLenPassword = 0 Then
            ' Block is partial, so add one to the length.
            ' Pad out the final array.
            iLenByteArrayKeys = iLenByteArrayKeys + 1

            sPassword = sPassword.PadRight(16 * iLenByteArrayKeys)
        End If

        ' resize the array to the array length,
        ' plus one byte for a trailing null
        ReDim bArrayPassword(iLenByteArrayKeys * 16)

        For i = 0 To 16 * iLenByteArrayKeys

            ' Padd the PW with spaces
            bArrayPassword(i) = Asc(" ")
        Next

        For i = 0 To iLenPassword - 1
            ' convert PW to byte array
            bArrayPassword(i) = Asc(Mid$(sPassword, i + 1, 1))
        Next

        ' now size the final array
        ReDim bArrayKeys(15)

        ' and return it
        For i = 0 To 15
            bArrayKeys(i) = bArrayPassword(i)
        Next

        Return bArrayKeys

    End Function
    ''' <summary>
    ''' Hashes ASCII bytes and returns uppercase hex. The ASCII encoder turns characters outside
    ''' ASCII into "?", so such texts can share a hash. The result never matches MD5Hash for the
    ''' same non-empty input.
    ''' </summary>
    Function MD5Hash2(ByVal src As String) _
    As String

        Dim encoder As Text.Encoder = Text.Encoding.ASCII.GetEncoder

        ' Create a buffer large enough to hold the string  
        Dim unicodeText(src.Length - 1) As Byte
        encoder.GetBytes(src.ToCharArray, 0, _
          src.Length, unicodeText, 0, True)

        ' Now that we have a byte array we can ask the CSP to hash it  
        Dim md5Csp As New _
          System.Security.Cryptography.MD5CryptoServiceProvider
        Dim result As Byte() = md5Csp.ComputeHash(unicodeText)

        ' Build the final string by converting each byte  
        ' into hex and appending it to a StringBuilder  
        Dim sb As New System.Text.StringBuilder(1 + result.Length)

        Dim c As Byte
        For Each c In result

            sb.Append(c.ToString("X2"))
        Next

        ' and return it  
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Sends the same line to both the log and the report file.
    ''' </summary>
    Public Sub RLogWrite(ByVal eventtype As LogEventType, ByVal msg As String)
        FileLogWrite(eventtype, msg)
        ReportWrite(eventtype, msg)
    End Sub


    ''' <summary>
    ''' Tries name.rpt, then name.r01 up to name.r10, and keeps the first that can be created. An
    ''' existing file is truncated. If all eleven attempts fail, it returns an empty string.
    ''' </summary>
    Public Function RptPath(ByVal _path As String) As String
        Dim oldRpt As String = _RptPath

        Dim writer As StreamWriter = Nothing
        Dim i As Integer = 0
        For i = 0 To 10
            Try

                ' ChangeExtension replaces any existing extension, so "run.log" becomes "run.rpt",
                ' or "run.r01" on the second try.
                _RptPath = IIf(i = 0, Path.ChangeExtension(_path, ".rpt"), Path.ChangeExtension(_path, ".r" + i.ToString("d2")))

                writer = New StreamWriter(_RptPath, False)

                Exit For
            Catch e As Exception
                _RptPath = ""
                LogWrite(LogEventType.SingleError, "RptPath: " + e.Message)
            Finally
                ' The Finally also runs after Exit For, so the probe file is closed before
                ' ReportWrite reopens it in append mode.
                If writer IsNot Nothing Then
                    writer.Close()
                End If
                writer = Nothing
            End Try

        Next


        Return _RptPath
    End Function

    Public Sub ReportWrite(ByVal eventtype As LogEventType, ByVal msg As String)
        Dim fileRpt As Integer = FreeFile()
        ' This has the same lock behaviour as FileLogWrite. When _RptPath is empty, the open fails
        ' and the message is silently dropped.
        rwl2.AcquireWriterLock(iLockTime)

        Try
            FileOpen(fileRpt, _RptPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite)

            Dim log_msg As String = String.Format("[{0}] [{1}] {2}", DateTime.Now, GetMark(eventtype), msg)
            If (msg.Length) Then
                Print(fileRpt, log_msg + vbCrLf)
            End If

            FileClose(fileRpt)
        Catch e As Exception
            FileClose(fileRpt)
        Finally
            rwl2.ReleaseWriterLock()
        End Try
    End Sub
    ''' <summary>
    ''' Builds owner\sRalvavanFolder\(log or settings folder)\ and leaves it, with a trailing
    ''' backslash, in the shared ldir, where callers read it. A missing owner is still created by
    ''' the nested CreateDirectory calls. After a failure, ldir may hold a partial path.
    ''' </summary>
    Public Function BuildSpecialFolder(ByVal owner As String, ByVal type As FolderType) As Boolean
        Try

            If Directory.Exists(owner) Then
                If Not Directory.Exists(owner) Then

                    Directory.CreateDirectory(owner)
                End If
            End If


            ldir = owner

            If Not ldir.EndsWith("\") Then
                ldir = ldir + "\"
            End If

            ldir = ldir + sRalvavanFolder

            If Not Directory.Exists(ldir) Then
                Directory.CreateDirectory(ldir)
            End If
            ldir = ldir + "\"

            Select Case type
                Case FolderType.FT_LogFolder
                    ldir = ldir + sLogFolder
                Case FolderType.FT_SettingsFolder
                    ldir = ldir + sSettingsFolder
                Case Else
                    LogWrite(LogEventType.SingleError, "BuildSpecialFolder: wrong folder type = " + type.ToString)
                    Return False
            End Select

            If Not Directory.Exists(ldir) Then
                Directory.CreateDirectory(ldir)
            End If
            ldir = ldir + "\"


        Catch e As Exception
            LogWrite(LogEventType.SingleError, "BuildSpecialFolder: " + e.ToString)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Builds owner\sRalvavanFolder\SQL backup\sqlDesc\ into ldir. sqlDesc is used unchanged, so
    ''' backslashes in it add deeper levels, and an empty one stops at the backup folder.
    ''' </summary>
    Public Function BuildBackupFolder(ByVal owner As String, ByVal sqlDesc As String) As Boolean
        Try

            If Directory.Exists(owner) Then
                If Not Directory.Exists(owner) Then

                    Directory.CreateDirectory(owner)
                End If
            End If


            ldir = owner

            If ldir.EndsWith("\") = False Then
                ldir = ldir + "\"
            End If

            ldir = ldir + sRalvavanFolder

            If Not Directory.Exists(ldir) Then
                Directory.CreateDirectory(ldir)
            End If
            If ldir.EndsWith("\") = False Then
                ldir = ldir + "\"
            End If

            ldir = ldir + sDefaultBackupFolder

            If Not Directory.Exists(ldir) Then
                Directory.CreateDirectory(ldir)
            End If
            If ldir.EndsWith("\") = False Then
                ldir = ldir + "\"
            End If

            ldir = ldir + sqlDesc

            If ldir.EndsWith("\") = False Then
                ldir = ldir + "\"
            End If

            If Not Directory.Exists(ldir) Then
                Directory.CreateDirectory(ldir)
            End If

        Catch e As Exception
            LogWrite(LogEventType.SingleError, "BuildBackupFolder: " + e.ToString)
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Reads the "Path" value under LocalMachine. It returns an empty string when the value is
    ''' absent or the read fails, and failures are logged, not thrown.
    ''' </summary>
    Public Function GetBackupPath() As String
        Dim strPath As Object = Nothing
        Dim sRet As String = String.Empty
        Try
            Registry.ReadRegistry(Microsoft.Win32.Registry.LocalMachine, "Software\Ralvavan\PCSecretary\BackupFolder", "Path", strPath)

            If (strPath Is Nothing) Then
                Return sRet
            End If

            sRet = strPath.ToString()
            LogWrite(LogEventType.Information, "Found Backup path: " + strPath.ToString)
            Return sRet
        Catch e As Exception
            LogWrite(LogEventType.SingleError, "GetBackupPath: " + e.Message)
        End Try

        Return sRet
    End Function
    ''' <summary>
    ''' Returns the path written, or an empty string if writing under LocalMachine fails.
    ''' </summary>
    Public Function SetBackupPath(ByVal Path As String) As String
        Dim strPath As Object = Path
        Dim sRet As String = String.Empty
        Try
            Registry.WriteRegistry(Microsoft.Win32.Registry.LocalMachine, "Software\Ralvavan\PCSecretary\BackupFolder", "Path", strPath)
            sRet = strPath.ToString()
            LogWrite(LogEventType.Information, "Set backup path: " + strPath.ToString)

            Return sRet
        Catch e As Exception
            LogWrite(LogEventType.SingleError, "GetBackupPath: " + e.Message)
        End Try

        Return sRet
    End Function


    ''' <summary>
    ''' Matches other processes by name and returns the first one other than this process that runs
    ''' from this program's file, or Nothing.
    ''' </summary>
    Function RunningInstance() As Process
        Dim current As Process = Process.GetCurrentProcess()
        Dim processes As Process() = Process.GetProcessesByName(current.ProcessName)
        Dim proc As Process
        For Each proc In processes
            'Ignore the current process

            If proc.Id <> current.Id Then
                ' Forward slashes are turned into backslashes to match the module path form; the
                ' comparison is case-sensitive.
                If Reflection.Assembly.GetExecutingAssembly().Location.Replace("/", "\") = proc.MainModule.FileName Then


                    Return proc
                End If
            End If
        Next

        Return Nothing
    End Function

End Module
