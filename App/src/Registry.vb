Imports Microsoft.Win32

''' <summary>
''' Reads and writes one named value under a key of a registry hive (used by GetBackupPath and
''' SetBackupPath). A missing key or value reads as Nothing.
''' </summary>
Class Registry

    Public Shared Sub ReadRegistry(ByVal hive As RegistryKey, ByVal sKey As String, ByVal sName As String, ByRef oValue As Object)
        oValue = Nothing
        Dim key As RegistryKey = hive.OpenSubKey(sKey)
        If key Is Nothing Then Return
        oValue = key.GetValue(sName)
        key.Close()
    End Sub

    Public Shared Sub WriteRegistry(ByVal hive As RegistryKey, ByVal sKey As String, ByVal sName As String, ByVal oValue As Object)
        Dim key As RegistryKey = hive.CreateSubKey(sKey)
        key.SetValue(sName, oValue)
        key.Close()
    End Sub

End Class
