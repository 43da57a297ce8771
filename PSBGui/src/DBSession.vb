''' <summary>
''' Plain record of public fields describing one database session, with no behavior of its own.
''' </summary>
Public Class DBSession

    Public spid As Short
    Public ecid As Short
    Public status As String
    Public loginame As String
    Public hostname As String
    Public blk As String
    Public dbname As String
    Public cmd As String
    Public request_id As Integer

End Class
