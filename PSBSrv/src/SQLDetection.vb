Imports System.Data.SqlClient

''' <summary>
''' Tells whether a local SQL Server can be used: the default instance "(local)" (SQL 2000 or MSDE)
''' or the named instance "(local)\SQLExpress". An instance counts as installed when a connection
''' with Windows authentication opens; any failure gives False, never an exception.
''' Public in PSBSrv's assembly beside Utilities, so PSBackup and PSImport both use it.
''' </summary>
Public Class SQLDetection
    Public Shared Function isSQL2000Installed() As Boolean
        Return CanConnect("(local)")
    End Function

    Public Shared Function isSQLExpressInstalled() As Boolean
        Return CanConnect("(local)\SQLExpress")
    End Function

    Private Shared Function CanConnect(ByVal sServer As String) As Boolean
        Try
            Using sql As New SqlConnection("integrated security=SSPI;connect timeout=5;data source=" + sServer + ";")
                sql.Open()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
