Imports System.Xml

''' <summary>
''' Checks the option lists the signer returns by comparing the ID attribute of each child of the
''' root, in document order.
''' </summary>
Public Class ListTests
    Private ReadOnly signer As New dorleTro.Signer

    ''' <summary>
    ''' SignerTests reuses this; a child without the attribute makes .Value throw on Nothing.
    ''' </summary>
    Friend Shared Function Ids(xml As String, attribute As String) As String()
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return doc.DocumentElement.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.Attributes(attribute).Value).ToArray()
    End Function

    <Fact>
    Public Sub GetHashAlgsListsTheThreeDigests()
        Assert.Equal({"SHA256", "SHA384", "SHA512"}, Ids(signer.GetHashAlgs(), "ID"))
    End Sub

    <Fact>
    Public Sub GetCertIncOptsListsTheIncludeOptionsByNumber()
        Assert.Equal({"0", "1", "2", "3"}, Ids(signer.GetCertIncOpts(), "ID"))
    End Sub
End Class
