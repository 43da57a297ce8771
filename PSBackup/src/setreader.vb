Imports System.Xml

Public Class SetReader
    Public Sub New()

    End Sub

    Private xmlDoc As XmlDocument
    Private sFileName As String

    Public Sub loadFromConfig(ByVal sFile As String)
        xmlDoc = New XmlDocument
        ' No resolver means external DTDs and entities are not fetched while loading.
        xmlDoc.XmlResolver = Nothing
        Try
            ' sFileName is set only after a successful load, so later saves write to the file that
            ' was read; a failed load clears it.
            xmlDoc.Load(sFile)
            sFileName = sFile
        Catch ex As Exception
            sFileName = Nothing
            LogWrite(LogEventType.SingleError, ex.Message)
        End Try

    End Sub

    Public Function KeyExists(ByVal strKey As String) As Boolean
        ' Verify key
        Dim settingsNode As XmlNode
        ' Every lookup in this class requires a configuration/appSettings node; children without
        ' attributes, such as comments, and entries without a key, such as <clear/>, are skipped.
        settingsNode = xmlDoc.SelectSingleNode("configuration/appSettings")

        For Each childNode As XmlNode In settingsNode
            If Not childNode.Attributes Is Nothing Then
                If childNode.Attributes("key")?.Value = strKey Then
                    Return True
                End If
            End If
        Next
        Return False

    End Function


    Public Sub AddKey(ByVal strKey As String, ByVal strValue As String)
        Dim settingsNode As XmlNode
        Dim xmlElem As XmlElement
        settingsNode = xmlDoc.SelectSingleNode("configuration/appSettings")

        If KeyExists(strKey) Then ' my key exist so what about updating it
            Call UpdateKey(strKey, strValue)
            Exit Sub
        End If

        xmlElem = settingsNode.SelectSingleNode("*[@key]")
        If Not xmlElem Is Nothing Then
            ' The first entry is cloned as a template so the new entry keeps the same element name
            ' and key and value attributes.
            xmlElem = xmlElem.Clone
        Else
            xmlElem = xmlDoc.CreateElement("add")
        End If

        xmlElem.SetAttribute("key", strKey)
        xmlElem.SetAttribute("value", strValue)
        ' Only AddKey saves immediately; UpdateKey and DeleteKey change the document in memory
        ' until saveToConfig is called.
        settingsNode.AppendChild(xmlElem)
        Try
            xmlDoc.Save(sFileName)
        Catch ex As Exception
            LogWrite(LogEventType.SingleError, ex.Message)
        End Try
    End Sub

    Public Sub DeleteKey(ByVal strKey As String)
        ' Verify key
        If Not KeyExists(strKey) Then Exit Sub

        Dim settingsNode As XmlNode
        settingsNode = xmlDoc.SelectSingleNode("configuration/appSettings")
        Dim n As XmlNode

        ' Backwards by index: removing a node ends a For Each over the live list.
        For i As Integer = settingsNode.ChildNodes.Count - 1 To 0 Step -1
            Dim childNode As XmlNode = settingsNode.ChildNodes(i)
            If Not childNode.Attributes Is Nothing Then
                If childNode.Attributes("key")?.Value = strKey Then
                    n = settingsNode.RemoveChild(childNode)
                End If
            End If
        Next

    End Sub

    Public Sub UpdateKey(ByVal strKey As String, ByVal newValue As String)
        ' AddKey and UpdateKey call each other only when the key's presence differs from what they
        ' handle, so they cannot loop.
        If Not KeyExists(strKey) Then
            Call AddKey(strKey, newValue)
            Exit Sub
        End If
        ' Verify key
        Dim settingsNode As XmlNode
        settingsNode = xmlDoc.SelectSingleNode("configuration/appSettings")

        ' Every entry with a matching key is updated, not only the first.
        For Each childNode As XmlNode In settingsNode
            If Not childNode.Attributes Is Nothing Then
                If childNode.Attributes("key")?.Value = strKey Then
                    childNode.Attributes("value").Value = newValue
                End If
            End If
        Next

    End Sub

    Public Sub saveToConfig()
        Try
            xmlDoc.Save(sFileName)
        Catch ex As Exception
            LogWrite(LogEventType.SingleError, ex.Message)
        End Try

    End Sub

    Public Function GetValue(ByVal strKey As String) As String
        ' Get value from Key
        Dim settingsNode As XmlNode
        settingsNode = xmlDoc.SelectSingleNode("configuration/appSettings")

        For Each childNode As XmlNode In settingsNode
            If Not childNode.Attributes Is Nothing Then
                If childNode.Attributes("key")?.Value = strKey Then
                    ' The first matching entry wins, and keys are compared case-sensitively.
                    Return childNode.Attributes("value").Value
                End If
            End If
        Next

        ' A missing key and a key with an empty value both return "".
        Return ""
    End Function

End Class
