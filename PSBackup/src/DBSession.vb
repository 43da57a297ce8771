' Represents a Human SQL Running Session: sp_who
' Status of SQL Statement, Who is running, From Where, SQL Cmd
Public Class DBSession
    ''' <summary>
    ''' Plain holder of one session row, filled by the caller. spid and ecid are 16-bit.
    ''' </summary>
    Public spid As Int16
    Public ecid As Int16
    Public status As String
    Public loginame As String
    Public hostname As String
    Public blk As String
    Public dbname As String
    Public cmd As String
    Public request_id As Integer
End Class
