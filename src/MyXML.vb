Imports System.Xml

''' <summary>
''' A settings file: a root element, an element under it, and in that one child element per value.
''' A file that does not exist yet starts as an empty document.
''' </summary>
Public Class MyXML
    Private mDoc As New XmlDocument
    Private mElement As XmlElement

    Public Sub New(ByVal sPath As String)
        mDoc.XmlResolver = Nothing
        If IO.File.Exists(sPath) Then mDoc.Load(sPath)
    End Sub

    Public Sub SelectDocumentElement(ByVal sName As String)
        If mDoc.DocumentElement Is Nothing OrElse mDoc.DocumentElement.Name <> sName Then
            mDoc.RemoveAll()
            mDoc.AppendChild(mDoc.CreateElement(sName))
        End If
        mElement = mDoc.DocumentElement
    End Sub

    Public Sub SelectElement(ByVal sName As String)
        mElement = GetElement(sName)
    End Sub

    Public Function GetValue(ByVal sName As String, ByVal sDefault As String) As String
        Dim oNode As XmlElement = mElement(sName)
        If oNode Is Nothing Then Return sDefault
        Return oNode.InnerText
    End Function

    Public Sub SetValue(ByVal sName As String, ByVal sValue As String)
        GetElement(sName).InnerText = sValue
    End Sub

    Public Sub Save(ByVal sPath As String)
        mDoc.Save(sPath)
    End Sub

    Private Function GetElement(ByVal sName As String) As XmlElement
        Dim oNode As XmlElement = mElement(sName)
        If oNode Is Nothing Then oNode = mElement.AppendChild(mDoc.CreateElement(sName))
        Return oNode
    End Function
End Class
