' Reads and writes a child element's text under the first node of a given name in an XML file
' loaded at construction, saving the whole file after each write.
Imports System.Xml

Public Class XmlOperation
    Dim xmlDoc As XmlDocument = New XmlDocument
    Public XmlFilePath As String = Nothing

    Sub New(ByVal XmlFilePath As String)
        Me.XmlFilePath = XmlFilePath
        xmlDoc.Load(Me.XmlFilePath)
    End Sub

    Function GetElement(ByVal Node As String, ByVal Element As String) As String
        On Error GoTo ErrorHandler
        Dim temppointer As XmlNode
        temppointer = xmlDoc.SelectSingleNode("//" + Node)
        GetElement = temppointer.SelectSingleNode(Element).InnerText
        Exit Function
ErrorHandler:
        ' Any failure, including a missing node or child, returns "$" instead of raising.
        GetElement = "$"
    End Function

    Function SaveElement(ByVal Node As String, ByVal Element As String, ByVal Value As String) As Boolean
        On Error GoTo ErrorHandler
        Dim temppointer As XmlNode
        temppointer = xmlDoc.SelectSingleNode("//" + Node)
        temppointer.SelectSingleNode(Element).InnerText = Value
        xmlDoc.Save(XmlFilePath)
        SaveElement = True
        Exit Function
ErrorHandler:
        ' If only the save fails, the edit stays in memory.
        SaveElement = False
    End Function
End Class
