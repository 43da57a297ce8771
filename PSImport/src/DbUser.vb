''' <summary>
''' One RALVAVAN user account from PCSecretary's UserTable and, once matched, the user's own
''' pcsec(UserId) database.
''' </summary>
Public Class DbUser
    Public UserId As Long
    Public Email As String
    Public FirstName As String
    Public LastName As String
    Public DB As DBase
End Class
