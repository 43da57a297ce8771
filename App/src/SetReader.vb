' Edits the appSettings entries of an XML configuration file held in memory. loadFromConfig must
' run first, because it creates the document and records the path that later saves write to. Every
' lookup scans the children of configuration/appSettings and matches on the key attribute. AddKey
' and UpdateKey hand off to each other depending on whether the key exists, and only AddKey's
' new-entry path saves on its own. Deletions and updates of existing keys stay in memory until
' saveToConfig, and load and save failures are reported through ErrorEvent instead of being
' thrown.
Imports System
Imports System.Xml

Public Class SetReader

    ''' <summary>
    ''' The subject names the failing method as "SetReader.method", and the description is the
    ''' caught exception's message.
    ''' </summary>
    Public Event ErrorEvent(ByVal subject As String, ByVal description As String)
    Private xmlDoc As XmlDocument
    Private sFileName As String

    Public Sub loadFromConfig(ByVal sFile As String)
        xmlDoc = New XmlDocument
        ' With no resolver, the load fetches no external DTDs or entities that the file refers to.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(sFile)
            ' The path is stored only after a successful load; a failed load clears it, so a later
            ' save fails instead of writing the empty document over the last file that loaded.
            sFileName = sFile
        Catch e As Exception
            sFileName = Nothing
            RaiseEvent ErrorEvent("SetReader.loadFromConfig", e.Message)
        End Try
    End Sub

    Public Function KeyExists(ByVal strKey As String) As Boolean
        Dim root As XmlNode = xmlDoc.SelectSingleNode("configuration/appSettings")
        Dim childNode As XmlNode
        For Each childNode In root
            ' Nodes without attributes, such as comments, and entries without a key, such as
            ' <clear/>, are skipped; the first entry whose key
            ' matches decides the result.
            If Not childNode.Attributes Is Nothing Then
                If childNode.Attributes("key")?.Value = strKey Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Sub AddKey(ByVal strKey As String, ByVal strValue As String)
        Dim root As XmlNode = xmlDoc.SelectSingleNode("configuration/appSettings")
        ' An existing key is updated in place, so AddKey never creates a duplicate, and that path
        ' does not save.
        If KeyExists(strKey) Then
            UpdateKey(strKey, strValue)
            Return
        End If
        Dim xmlElem As XmlElement
        ' Cloning the first keyed entry keeps its element name and other attributes. For example,
        ' next to <add key="a" value="1"/>, adding b with 2 yields <add key="b" value="2"/>.
        xmlElem = root.SelectSingleNode("*[@key]")
        If Not xmlElem Is Nothing Then
            xmlElem = xmlElem.Clone()
        Else
            xmlElem = xmlDoc.CreateElement("add")
        End If
        xmlElem.SetAttribute("key", strKey)
        xmlElem.SetAttribute("value", strValue)
        root.AppendChild(xmlElem)
        Try
            xmlDoc.Save(sFileName)
        Catch e As Exception
            RaiseEvent ErrorEvent("SetReader.AddKey", e.Message)
        End Try
    End Sub

    Public Sub DeleteKey(ByVal strKey As String)
        ' Every entry with the key is removed, not only the first, and the file is unchanged until
        ' saveToConfig.
        If KeyExists(strKey) Then
            Dim root As XmlNode = xmlDoc.SelectSingleNode("configuration/appSettings")
            Dim childNode As XmlNode
            ' Backwards by index: removing a node ends a For Each over the live list.
            For i As Integer = root.ChildNodes.Count - 1 To 0 Step -1
                childNode = root.ChildNodes(i)
                If Not childNode.Attributes Is Nothing Then
                    If childNode.Attributes("key")?.Value = strKey Then
                        root.RemoveChild(childNode)
                    End If
                End If
            Next
        End If
    End Sub

    Public Sub UpdateKey(ByVal strKey As String, ByVal newValue As String)
        If Not KeyExists(strKey) Then
            ' AddKey calls back here only when the key exists, so this hand-off cannot loop.
            AddKey(strKey, newValue)
        Else
            Dim root As XmlNode = xmlDoc.SelectSingleNode("configuration/appSettings")
            Dim childNode As XmlNode
            ' Every entry with this key gets the new value, unlike GetValue, which reads only the
            ' first match.
            For Each childNode In root
                If Not childNode.Attributes Is Nothing Then
                    If childNode.Attributes("key")?.Value = strKey Then
                        childNode.Attributes("value").Value = newValue
                    End If
                End If
            Next
        End If
    End Sub

    Public Sub saveToConfig()
        Try
            xmlDoc.Save(sFileName)
        Catch e As Exception
            RaiseEvent ErrorEvent("SetReader.saveToConfig", e.Message)
        End Try
    End Sub

    Public Function GetValue(ByVal strKey As String) As String
        Dim root As XmlNode = xmlDoc.SelectSingleNode("configuration/appSettings")
        Dim childNode As XmlNode
        For Each childNode In root
            If Not childNode.Attributes Is Nothing Then
                If childNode.Attributes("key")?.Value = strKey Then
                    Return childNode.Attributes("value").Value
                End If
            End If
        Next
        ' A missing key and a stored empty value give the same result.
        Return ""
    End Function


End Class
