' Reads a UI string table from an XML file in the application's Language folder into a two-level
' lookup, keyed by section element name and then by child element name. LoadLanguage must run
' before GetLanguage, which returns "NULL" for any missing section or key.
Imports System.Xml

Public Class ToolLanguage
    Private Shared UILanguage As Dictionary(Of String, Dictionary(Of String, String))

    Public Shared Language As String
    Public Shared Sub LoadLanguage(sLnName As String)
        If String.IsNullOrEmpty(sLnName) Then sLnName = "Chinese.xml"

        Dim sXmlPath As String = IO.Path.Combine(Application.StartupPath, "Language", sLnName)

        ' The table is rebuilt on each call, so loading another file discards the previous
        ' language entirely.
        UILanguage = New Dictionary(Of String, Dictionary(Of String, String))

        Dim xmlDoc As New XmlDocument()
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(sXmlPath)
        Dim xmlNode As XmlElement = xmlDoc.DocumentElement
        For Each element In xmlNode.ChildNodes
            Dim UIC As New Dictionary(Of String, String)
            UILanguage.Add(element.Name, UIC)

            For Each UI In element.ChildNodes
                ' Duplicate section or child names throw from Dictionary.Add, and a child without
                ' a value attribute fails when .Value is read.
                UIC.Add(UI.Name, UI.Attributes("value").Value)
            Next
        Next

    End Sub

    Public Shared Function GetLanguage(sElementKey As String, sNodeKey As String) As String
        If UILanguage.ContainsKey(sElementKey) Then
            Dim LanguageDic As Dictionary(Of String, String) = UILanguage.Item(sElementKey)
            If LanguageDic.ContainsKey(sNodeKey) Then
                Return LanguageDic.Item(sNodeKey)
            End If
        End If

        Return "NULL"
    End Function

End Class
