' Shared helpers for a server process, mainly writing timestamped lines to a log file and a report
' file, plus formatting of dates, sizes and file names, an MD5 hex digest, a fixed-size key and
' Win32 disk and error queries. LogPath and RptPath store the target paths in module fields and
' create the files, and FileLogWrite and ReportWrite later append to whatever those fields hold.
' Each writer serializes access with its own ReaderWriterLock, so the log and the report can be
' written at the same time from different threads. Until a path has been set, the writers' file
' errors are caught and the line is dropped.
Option Strict Off
Option Explicit On 

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text


Public Module Utilities


    Public Const MAX_PATH As Integer = 260
    Public Const BUFSIZE As Integer = 65535
    ''' <summary>
    ''' Timeout in milliseconds for acquiring rwl and rwl2 before a write.
    ''' </summary>
    Public Const iLockTime As Integer = 100


    Public Enum CryptoAction
        actionEncrypt = 0
        actionDecrypt = 1
    End Enum

    Public sDayTokens, sBoolTokens As String()

    ''' <summary>
    ''' Current targets of the write helpers; each is replaced by its setter function and read on
    ''' every write.
    ''' </summary>
    Private _LogPath, _HlpPath, _RptPath As String

    <DllImport("kernel32.dll", EntryPoint:="FormatMessage")> _
    Public Function FormatMessage(ByVal dwFlags As Integer, ByRef lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByRef lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetDiskFreeSpace", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Function GetDiskFreeSpace(ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Boolean
    End Function

    Dim bDebug As Boolean = False

    ''' <summary>
    ''' rwl serializes writers of the log file and rwl2 those of the report file.
    ''' </summary>
    Public rwl As New Threading.ReaderWriterLock
    Public rwl2 As New Threading.ReaderWriterLock

    Public Enum LogEventType
        Information = 1
        Warning = 2
        SingleError = 3
        ''' <summary>
        ''' Alias of SingleError, so both names give the same mark in GetMark.
        ''' </summary>
        [Error] = SingleError
        CriticalError = 4
    End Enum

    ''' <summary>
    ''' Maps an event type to the one-character tag put in square brackets in each line; any value
    ''' outside the enum, such as 0, gives "?".
    ''' </summary>
    Private Function GetMark(ByVal _let As LogEventType) As String
        Select Case _let
            Case LogEventType.Information
                GetMark = "i"
            Case LogEventType.Warning
                GetMark = "!"
            Case LogEventType.SingleError
                GetMark = "e"
            Case LogEventType.CriticalError
                GetMark = "x"
            Case Else
                GetMark = "?"
        End Select
    End Function

    ''' <summary>
    ''' Stores the new help path and opens it in append mode once, which creates the file if it does
    ''' not exist; open failures are swallowed, and the new path is returned either way.
    ''' </summary>
    Public Function HlpPath(ByVal path As String) As String

        Dim oldHlp As String
        oldHlp = _HlpPath
        _HlpPath = path
        Dim iFNumMain As Int32 = FreeFile( )
        Try
            FileOpen(iFNumMain, _HlpPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite )
            FileClose(iFNumMain)
        Catch ex As Exception
        End Try

        Return _HlpPath
    End Function

    ''' <summary>
    ''' Stores the new log path, creates the file if needed and appends a line of 80 asterisks to
    ''' separate this run from earlier entries; errors are swallowed and the new path is still
    ''' returned.
    ''' </summary>
    Public Function LogPath(ByVal path As String) As String

        Dim LogFilePath As String
        LogFilePath = _LogPath
        _LogPath = path
        Dim iFNumMain As Int32 = FreeFile( )
        Try
            FileOpen(iFNumMain, _LogPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite )
            Print(iFNumMain, Replace(Space(80), " ", "*") + vbCrLf)
            FileClose(iFNumMain)
        Catch ex As Exception
        End Try

        Return _LogPath
    End Function

    ''' <summary>
    ''' Appends one line "[time] [mark] msg" to the current log file.
    ''' </summary>
    Public Sub FileLogWrite(ByVal eventtype As LogEventType, ByVal msg As String)
        Dim iFNumMain As Int32 = FreeFile( )
        ' If the lock is not obtained within iLockTime, AcquireWriterLock throws; because this
        ' happens before the Try, the exception reaches the caller and no release is attempted.
        rwl.AcquireWriterLock(iLockTime)
        Try
            Try
                FileOpen(iFNumMain, _LogPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite )
                Dim szMsg As String = String.Format("[{0}] [{1}] {2}", Date.Now, GetMark(eventtype), msg)
                ' An empty message writes nothing, although the file was still opened; a Nothing
                ' message throws here and is handled by the Catch below.
                If Not msg.Length = 0 Then Print(iFNumMain, szMsg + vbCrLf)
                FileClose(iFNumMain)
            Catch ex As Exception
                FileClose(iFNumMain)
            End Try
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same event to the log file and then to the report file, each under its own lock.
    ''' </summary>
    Public Sub LogWrite(ByVal eventtype As LogEventType, ByVal msg As String)
        FileLogWrite(eventtype, msg)
        ReportWrite(eventtype, msg)
    End Sub

    ''' <summary>
    ''' Picks a fresh report file next to the given path, trying extension ".rpt" and then ".r01" to
    ''' ".r10" until one can be created and truncated; for "job.log" the first try is "job.rpt".
    ''' </summary>
    Public Function RptPath(ByVal _path As String) As String

        Dim oldRpt As String
        Dim i As Int32
        Dim sw As StreamWriter = Nothing
        oldRpt = _RptPath

        For i = 0 To 10
            Try
                _RptPath = IIf(i = 0, Path.ChangeExtension(_path, ".rpt"), Path.ChangeExtension(_path, ".r" & i.ToString("d2")))
                ' Opening with append False empties an existing file, so the chosen report always
                ' starts empty.
                sw = New StreamWriter(_RptPath, False)
                ' The Finally block still runs on Exit For, so the test writer is closed and only
                ' the path is kept.
                Exit For

            Catch ex As Exception
                ' A failed candidate clears the path, so if all eleven tries fail the function
                ' returns an empty string; the LogWrite call also tries the report, fails on the
                ' empty path and swallows that error.
                _RptPath = ""
                LogWrite(LogEventType.SingleError, "RptPath: " + ex.Message)
            Finally
                If Not sw Is Nothing Then sw.Close()
                sw = Nothing
            End Try
        Next

        Return _RptPath
    End Function

    ''' <summary>
    ''' Same line format and empty-message rule as FileLogWrite, but for the report file under rwl2.
    ''' </summary>
    Public Sub ReportWrite(ByVal eventtype As LogEventType, ByVal msg As String)
        Dim iFNumMain As Int32 = FreeFile( )
        rwl2.AcquireWriterLock(iLockTime)
        Try
            Try
                FileOpen(iFNumMain, _RptPath, OpenMode.Append, OpenAccess.Write, OpenShare.LockWrite )
                Dim szMsg As String = String.Format("[{0}] [{1}] {2}", Date.Now, GetMark(eventtype), msg)
                If Not msg.Length = 0 Then Print(iFNumMain, szMsg + vbCrLf)
                FileClose(iFNumMain)
            Catch ex As Exception
                FileClose(iFNumMain)
            End Try
        Finally
            rwl2.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text before the first null character, for example "abc" from "abc" &amp;
    ''' vbNullChar &amp; "xyz", or the whole string when there is none.
    ''' </summary>
    Public Function Trim0(ByVal sName As String) As String

        Dim iPlace As Integer
        iPlace = InStr(sName, vbNullChar)
        If iPlace > 0 Then
            Trim0 = Left(sName, iPlace - 1)
        Else
            Trim0 = sName
        End If

    End Function

    ''' <summary>
    ''' Replaces each of the nine characters : \ ? * / | &gt; &lt; and the double quote with "_", so
    ''' "a:b?c" becomes "a_b_c"; slashes are replaced too, so it is meant for a single name and not
    ''' a full path.
    ''' </summary>
    Public Function CorrectFileName(ByVal name As String) As String
        Dim sName As String = name
        sName = sName.Replace(":", "_")
        sName = sName.Replace("\", "_")
        sName = sName.Replace("?", "_")
        sName = sName.Replace("*", "_")
        sName = sName.Replace("/", "_")
        sName = sName.Replace("|", "_")
        sName = sName.Replace(">", "_")
        sName = sName.Replace("<", "_")
        sName = sName.Replace(Chr(34), "_")
        CorrectFileName = sName
    End Function

    ''' <summary>
    ''' Values above 1073741824 bytes are shown in Gbytes, the rest in Mbytes, with two decimals;
    ''' 1610612736 gives "1.50 Gbytes" and exactly 1073741824 gives "1024.00 Mbytes".
    ''' </summary>
    Public Function SizeString(ByVal lBytesSize As Long) As String
        Dim dTemp As Double
        If (lBytesSize > 1073741824) Then
            dTemp = lBytesSize / 1073741824.0F
            SizeString = dTemp.ToString("0.00") + " Gbytes"
        Else
            SizeString = (CDbl(lBytesSize / 1048576.0F).ToString("0.00")) + " Mbytes"
        End If
    End Function

    ''' <summary>
    ''' Free bytes are free clusters times sectors per cluster times bytes per sector; with 8
    ''' sectors of 512 bytes and 1000 free clusters the result is 4096000.
    ''' </summary>
    Public Function GetFreeSpace(ByRef sDrive As String) As Long
        Dim lSectorPerClust, lBytesPerSect, _
        lFreeClusters, lTotalClusters, lFreeBytes As Long

        Dim szDrive As String = sDrive + vbNullChar

        ' The Boolean result of the API call is stored here but replaced by the byte count below.
        GetFreeSpace = GetDiskFreeSpace(szDrive, lSectorPerClust, _
        lBytesPerSect, lFreeClusters, lTotalClusters)

        lFreeBytes = lSectorPerClust * lBytesPerSect
        GetFreeSpace = lFreeClusters * lFreeBytes
    End Function

    ''' <summary>
    ''' Formats as "yyyy-MM-dd HH:mm:ss" with zero padding and a 24-hour clock, so day 7 of month 3
    ''' at 9:05:02 gives "...-03-07 09:05:02"; on an exception it logs and returns "0".
    ''' </summary>
    Public Function SQLDateTime(ByVal dDate As Date) As String
        Try
            SQLDateTime = Year(dDate).ToString("D4") & "-" & _
            Month(dDate).ToString("D2") & "-" & _
            Day(dDate).ToString("D2") & _
            " " & Hour(dDate).ToString("D2") & ":" & _
            Minute(dDate).ToString("D2") & ":" & _
            Second(dDate).ToString("D2")
        Catch ex As Exception
            LogWrite(LogEventType.SingleError, "SQLiteDateTime: " & ex.Message)
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when the folder already exists (logged as an error) or was created, and 0 only
    ''' when CreateDirectory throws.
    ''' </summary>
    Public Function CreateFolder(ByVal sPath As String) As Integer
        If Directory.Exists(sPath) Then
            LogWrite(LogEventType.SingleError, "CreateFolder: Directory already exists:" + sPath)
            Return 1
        Else
            Try
                Dim di As DirectoryInfo = Directory.CreateDirectory(sPath)
            Catch e As Exception
                LogWrite(LogEventType.SingleError, "CreateFolder: " + e.Message)
                Return 0
            End Try
            Return 1
        End If
    End Function

    Public Function GetStrFromBufferA(ByVal sz As String) As String
        '**************************************************************
        'PURPOSE: Retrieves strings from a buffer by search for the first
        '       vbNullChar and returning the chars preceding it.
        'PARAMETERS:
        '       szBuffer - Null terminate buffer returned from API
        '                  function.
        'RETURNS: String value containing the characters preceding
        '           vbNullChar.
        '**************************************************************

        If InStr(sz, vbNullChar) Then
            ' A non-zero InStr result counts as True in the If above, so this runs only when a
            ' null character is present.
            GetStrFromBufferA = Left(sz, InStr(sz, vbNullChar) - 1)
        Else
            GetStrFromBufferA = sz
        End If
    End Function

    ''' <summary>
    ''' Asks Windows for the system text of a Win32 error code and throws when FormatMessage reports
    ''' that no characters were produced.
    ''' </summary>
    Public Function GetErrorMessage(ByVal errorCode As Integer) As String
        Dim FORMAT_MESSAGE_ALLOCATE_BUFFER As Integer = &H100 'It directs this API to allocate the buffer
        Dim FORMAT_MESSAGE_IGNORE_INSERTS As Integer = &H200 'It tells the API to ignore error inserts
        Dim FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000 'It specifies that the system error code is to be used

        Dim nDwflags As Integer
        Dim nMessageId As Integer = errorCode

        Dim nLanguageId As Integer
        Dim valBuf As IntPtr
        Dim valMsg As String
        Dim valArgs As IntPtr
        Dim nSize As Integer

        ' Together these flags make the call look up the code in the system message table,
        ' allocate the output buffer itself and leave any insert markers in the text unexpanded.
        nDwflags = (FORMAT_MESSAGE_ALLOCATE_BUFFER Or FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS)
        valBuf = IntPtr.Zero
        valArgs = IntPtr.Zero
        nSize = 255
        Dim n As Integer
        n = FormatMessage(nDwflags, valBuf, nMessageId, nLanguageId, valMsg, nSize, valArgs)
        If n = 0 Then
            Throw New Exception("Failed to format message for error code " & errorCode.ToString() & ". ")
        End If
        Return valMsg
    End Function

    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of the string and returns 32 lowercase hexadecimal
    ''' digits; the same text with other character codes gives a different digest.
    ''' </summary>
    Public Function MD5Hash(ByVal src As String) As String
        Dim encoder As System.Text.Encoder = System.Text.Encoding.Unicode.GetEncoder()
        ' Unicode strings are 2 bytes per character
        Dim unicodeText(src.Length * 2 - 1) As Byte
        encoder.GetBytes(src.ToCharArray(), 0, src.Length, _
                         unicodeText, 0, True)

        Dim md5Provider As MD5 = _
              New MD5CryptoServiceProvider()

        Dim result() As Byte = md5Provider.ComputeHash(unicodeText)

        'build the hex string
        Dim s As New System.Text.StringBuilder(2 + result.Length * 2)

        Dim b As Byte
        For Each b In result
            s.Append(b.ToString("x2"))
        Next b

        Return s.ToString()
    End Function

    ''' <summary>
    ''' Like SQLDateTime but with an English three-letter month name that does not depend on
    ''' culture, so day 7 of month 3 gives "...-Mar-07 hh:mm:ss".
    ''' </summary>
    Public Function WebDateTime(ByVal dDate As Date) As String
        Try
            WebDateTime = Year(dDate).ToString("D4") & "-"

            Select Case Month(dDate)
                Case 1
                    WebDateTime += "Jan-"
                Case 2
                    WebDateTime += "Feb-"
                Case 3
                    WebDateTime += "Mar-"
                Case 4
                    WebDateTime += "Apr-"
                Case 5
                    WebDateTime += "May-"
                Case 6
                    WebDateTime += "Jun-"
                Case 7
                    WebDateTime += "Jul-"
                Case 8
                    WebDateTime += "Aug-"
                Case 9
                    WebDateTime += "Sep-"
                Case 10
                    WebDateTime += "Oct-"
                Case 11
                    WebDateTime += "Nov-"
                Case 12
                    WebDateTime += "Dec-"
            End Select

            WebDateTime += Day(dDate).ToString("D2") & _
            " " & Hour(dDate).ToString("D2") & ":" & _
            Minute(dDate).ToString("D2") & ":" & _
            Second(dDate).ToString("D2")
        Catch ex As Exception
            LogWrite(LogEventType.SingleError, "WebDateTime: " & ex.Message)
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Returns False when DateTime.Parse throws for any reason, including an empty or Nothing
    ''' string; parsing follows the current culture.
    ''' </summary>
    Public Function isValidDate(ByVal strMyDateTime As String) As Boolean
        Dim myDateTime As DateTime
        isValidDate = True
        Try
            myDateTime = DateTime.Parse(strMyDateTime)
        Catch ex As Exception
            isValidDate = False
        End Try
    End Function

    ''' <summary>
    ''' Always returns 16 bytes: the first 16 characters as character codes, with missing positions
    ''' filled with spaces (32). Longer passwords are cut to 16 characters. An empty password gives
    ''' 16 spaces.
    ''' </summary>
    Public Function GetKeyByteArray(ByVal sPassword As String) As Byte()
        Dim lNumKeys As Integer
        Dim TempByteArray() As Byte
        Dim i, lLen, lLen2Pad As Integer

        lLen = sPassword.Length
        ' Under Option Strict Off the division result is rounded to an Integer, so for 24
        ' characters 1.5 becomes 2; the count can thus be larger than needed, which does no harm
        ' because only 16 bytes are copied out.
        lNumKeys = sPassword.Length / 16
        lLen2Pad = lLen Mod 16

        Dim KeyByteArray(15) As Byte 'maximum and default is 128 bit keys (AES)
        If Not lLen2Pad = 0 OrElse lLen = 0 Then
            lNumKeys += 1
            sPassword = sPassword.PadRight(16 * lNumKeys)
        End If

        ' The array has lNumKeys * 16 + 1 elements, all set to 32 before the password codes are
        ' copied over the start.
        ReDim TempByteArray(lNumKeys * 16)
        For i = 0 To (16 * lNumKeys)
            TempByteArray(i) = 32
        Next

        ' Only the original lLen characters are copied; for "abc" the bytes are 97, 98, 99
        ' followed by spaces.
        For i = 0 To lLen - 1
            TempByteArray(i) = Asc(Mid(sPassword, (i + 1), 1))
        Next

        For i = 0 To 15
            KeyByteArray(i) = TempByteArray(i)
        Next

        Return KeyByteArray

    End Function

End Module
