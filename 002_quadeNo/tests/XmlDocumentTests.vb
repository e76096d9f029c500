''' <summary>
''' Checks that NodePath returns a string path unchanged and wraps an integer index in braces.
''' </summary>
Public Class XmlDocumentTests
    <Fact>
    Public Sub NodePathKeepsAStringAndBracesAnIndex()
        Dim doc As New quadeNo.XmlDocument
        Assert.Equal("root\item", doc.NodePath("root\item"))
        Assert.Equal("{2}", doc.NodePath(2))
    End Sub
End Class
