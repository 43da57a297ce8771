Imports System.Data.SqlClient
Imports System.IO

' A SQL Server stand-in of a test's own, on its own port and data folder, for the tests that kill sessions
' or detach databases; and an unpooled connection to it, opened as soon as it answers.
Public Module SqlStandIn

    Public Function Start(ByVal port As Integer, ByVal data As String) As Process
        Directory.CreateDirectory(data)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe")
        Return Process.Start(New ProcessStartInfo("mono", """" & exe & """ --port " & port & " --data """ & data & """") With {.UseShellExecute = False})
    End Function

    Public Function Open(ByVal port As Integer) As SqlConnection
        Dim c As New SqlConnection("integrated security=SSPI;Pooling=false;data source=127.0.0.1," & port)
        For i As Integer = 1 To 50
            Try
                c.Open()
                Exit For
            Catch ex As SqlException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Return c
    End Function

End Module
