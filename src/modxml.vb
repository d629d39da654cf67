' Helpers for building an XmlDocument: creating child elements under a parent, optionally with
' text content, and replacing the degree sign in text before it is written.
Imports system.Xml
Module modxml

    Public Sub createXMLInnerTextNode(ByRef doc As XmlDocument, ByRef parentnode As XmlNode, ByVal name As String, ByVal data As String)
        Dim nd As XmlNode = doc.CreateElement(name)
        nd.InnerText = data
        parentnode.AppendChild(nd)
    End Sub

    Public Function createXMLNewNode(ByRef doc As XmlDocument, ByRef parentnode As XmlNode, ByVal name As String) As XmlNode
        Dim nd As XmlNode = doc.CreateElement(name)
        parentnode.AppendChild(nd)
        Return nd
    End Function

    ''' <summary>
    ''' Empty input returns an empty string; every degree sign becomes an apostrophe, and other
    ''' characters are copied unchanged.
    ''' </summary>
    Public Function formatstringforXML(ByVal source As String) As String
        Dim t As String = ""
        If source <> "" Then
            For i As Integer = 0 To source.Length - 1
                Dim s As String = source.Substring(i, 1)
                If s = "°" Then
                    t = t & "'"
                Else
                    t = t & source.Substring(i, 1)
                End If
            Next
        End If
        Return t
    End Function

End Module
