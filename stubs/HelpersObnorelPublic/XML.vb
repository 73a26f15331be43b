' Stand-in for the maker's helper library HelpersObnorelPublic (not available): XML.Converts, only the members the project calls.
Namespace HelpersObnorelPublic.XML
    Public Class Converts
        Public Shared Function IndentXML(ByVal xml As String) As String
            Dim doc As XDocument = XDocument.Parse(xml)
            If doc.Declaration IsNot Nothing Then
                Return doc.Declaration.ToString() & vbCrLf & doc.ToString()
            End If
            Return doc.ToString()
        End Function
    End Class
End Namespace
