Imports System.Formats.Asn1
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own signer, while the fixture
''' and its timestamp process are shared by the whole class.
''' </summary>
Public Class SignerTests
    Implements IClassFixture(Of HostFixture)

    Private ReadOnly host As HostFixture
    ''' <summary>
    ''' Sign and Check read their results back through getters on this same instance, so each getter
    ''' reports the last call made on it.
    ''' </summary>
    Private ReadOnly signer As New dorleTro.Signer
    ''' <summary>
    ''' The fixed content signed by most tests; the detached test changes one number in it to get
    ''' content that no longer matches.
    ''' </summary>
    Private Shared ReadOnly Content As Byte() = Text.Encoding.UTF8.GetBytes("Receita: dipirona 500 mg")

    Public Sub New(host As HostFixture)
        Me.host = host
    End Sub

    ''' <summary>
    ''' Signs Content synchronously with SHA256 as both the signature digest and the timestamp
    ''' digest. A Nothing thumbprint falls back to the fixture's certificate, and an empty tsa means
    ''' no timestamp is requested.
    ''' </summary>
    Private Function Sign(include As X509IncludeOption, detached As Boolean, Optional policy As String = "", Optional tsa As String = "", Optional thumbprint As String = Nothing) As Boolean
        Dim data = Content
        signer.CAdES_Sign(If(thumbprint, host.Thumbprint), include, data, detached, policy, "SHA256", tsa, "SHA256", "", "", True)
        ' The synchronous call must already be finished on return; only CAdES_SignAsync needs
        ' polling.
        Assert.True(signer.SignFinished())
        Return signer.SignSuccess()
    End Function

    ''' <summary>
    ''' The details come back through a ByRef string that is parsed into info, so every check, even
    ''' a failing one, must produce well-formed XML or LoadXml throws.
    ''' </summary>
    Private Function Check(data As Byte(), signature As String, certificate As String, ByRef info As XmlDocument) As Boolean
        Dim signInfo As String = ""
        Check = signer.CAdES_CheckSignature(data, signature, certificate, signInfo)
        info = New XmlDocument
        info.LoadXml(signInfo)
    End Function

    ''' <summary>
    ''' Gives Nothing when the XPath matches nothing, which lets tests assert an absent attribute
    ''' with Assert.Null.
    ''' </summary>
    Private Shared Function Attribute(doc As XmlDocument, xpath As String) As String
        Return doc.SelectSingleNode(xpath)?.Value
    End Function

    <Fact>
    Public Sub GetCertificatesShowsTheA3CertificateAndItsHolder()
        Dim doc As New XmlDocument
        doc.LoadXml(signer.GetCertificates())
        ' Selecting by the fixture's thumbprint keeps other certificates in the store from
        ' affecting the assertions.
        Dim cert = doc.SelectSingleNode($"/Certificates/Certificate[@Thumbprint='{host.Thumbprint}']")
        Assert.Equal("ICP-Brasil A3", cert.Attributes("ICPBR").Value)
        ' The expected Document is the eleven digits after the colon in Name, grouped three,
        ' three, three and two.
        Assert.Equal("123.456.789-09", cert.Attributes("Document").Value)
        Assert.Equal("MARIA DA SILVA STANDIN:12345678909", cert.Attributes("Name").Value)
    End Sub

    <Fact>
    Public Sub GetCertificatesGivesACertificateWithoutHolderDataAnEmptyDocument()
        ' Every certificate put into the store is collected here, so the Finally removes all of
        ' them and not only the last one.
        Dim added As New X509Certificate2Collection
        Dim xml As String
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            Try
                ' Store order is not fixed, so certificates are added until one is listed after the holder's.
                Dim listed As String()
                ' The loop ends once any added certificate sits after the holder's in the listing;
                ' an unlisted one gives -1 from IndexOf and never counts.
                Do
                    ' The running count makes each subject distinct: "SEM DOCUMENTO 0", then "SEM
                    ' DOCUMENTO 1", and so on.
                    added.Add(SelfSignedSigner("SEM DOCUMENTO " & added.Count))
                    store.Add(added(added.Count - 1))
                    xml = signer.GetCertificates()
                    listed = ListTests.Ids(xml, "Thumbprint")
                Loop Until added.Cast(Of X509Certificate2).Any(Function(c) Array.IndexOf(listed, c.Thumbprint) > Array.IndexOf(listed, host.Thumbprint))
                ' Both arrays come from the same children in the same order, so a certificate's
                ' position in listed is also its position in documents.
                Dim documents = ListTests.Ids(xml, "Document")
                For Each cert As X509Certificate2 In added
                    ' Every added certificate must get an empty Document, not only the one listed
                    ' after the holder's.
                    Assert.Equal("", documents(Array.IndexOf(listed, cert.Thumbprint)))
                Next
            Finally
                ' Removal sits in Finally so the user's store is restored even when an assertion
                ' fails.
                store.RemoveRange(added)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub GetCertificatesListsACertificateWhoseHolderDataBreaksItsCharacterSet()
        ' A subject alternative name whose PrintableString holds an "@", which that type does not allow.
        Dim san As New AsnWriter(AsnEncodingRules.DER)
        san.PushSequence()
        ' The outer sequence holds one context-specific [0] entry, carrying a type identifier and
        ' an explicit [0] value.
        san.PushSequence(New Asn1Tag(TagClass.ContextSpecific, 0, True))
        san.WriteObjectIdentifier("2.16.76.1.4.2.2.2")
        san.PushSequence(New Asn1Tag(TagClass.ContextSpecific, 0, True))
        ' The value goes in as already-encoded bytes, so the writer performs no character-set
        ' check on it.
        san.WriteEncodedValue(New Byte() {&H13, 3, &H53, &H50, &H40})
        san.PopSequence(New Asn1Tag(TagClass.ContextSpecific, 0, True))
        ' Each pop must name the same tag as its matching push, or AsnWriter throws.
        san.PopSequence(New Asn1Tag(TagClass.ContextSpecific, 0, True))
        san.PopSequence()
        ' A GUID in the name keeps the subject unique between runs; the extension is marked
        ' non-critical.
        Dim cert = SelfSignedSigner("SAN ILEGIVEL " & Guid.NewGuid().ToString("N"), New X509Extension("2.5.29.17", san.Encode(), False))
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            store.Add(cert)
            Try
                ' Runs on a task with a ten-second limit, so a listing that hangs on the bad data
                ' fails the test instead of blocking it.
                Dim listing = Task.Run(Function() signer.GetCertificates())
                Assert.True(listing.Wait(TimeSpan.FromSeconds(10)))
                ' The certificate must still be listed even though its holder data cannot be read.
                Assert.Contains(cert.Thumbprint, ListTests.Ids(listing.Result, "Thumbprint"))
            Finally
                store.Remove(cert)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ShowCertificateReturnsAtOnceWithoutWindows()
        ' Nothing is asserted: the test passes when the call returns without throwing or waiting
        ' on a window.
        signer.ShowCertificate(host.Thumbprint, 1)
    End Sub

    <Fact>
    Public Sub GetPoliciesReadsTheNamedFileElseTheOneBesideTheLibrary()
        Dim doc As New XmlDocument
        ' A missing file falls back to the policy file beside the library, which supplies the
        ' default policy checked below.
        doc.LoadXml(signer.GetPolicies("no-such-file.xml"))
        Assert.Equal("CAdES-BES-SCv2", Attribute(doc, "/Policies/Policy/@ID"))
        Assert.Equal("SHA256", Attribute(doc, "/Policies/Policy/@HashAlgorithm"))
        Dim file = Path.GetTempFileName()
        ' The root element is named P and the hash attribute is HashAlg, unlike in the default
        ' file; the Policy child is still listed.
        IO.File.WriteAllText(file, "<?xml version=""1.0""?><P><Policy ID=""X"" Description=""Outra"" HashAlg=""SHA512""/></P>")
        doc.LoadXml(signer.GetPolicies(file))
        Assert.Equal("Outra", Attribute(doc, "/Policies/Policy/@Description"))
        ' XMLDefinition is the Policy element serialized again, with a space before "/>", not the
        ' file's text as written.
        Assert.Equal("<Policy ID=""X"" Description=""Outra"" HashAlg=""SHA512"" />", Attribute(doc, "/Policies/Policy/@XMLDefinition"))
    End Sub

    <Fact>
    Public Sub SignAttachedWithThePolicyAndCheckIt()
        ' The XMLDefinition of the first listed policy is the form CAdES_Sign takes as its policy
        ' argument.
        Dim policy As String = signer.GetPoliciesList()(0).XMLDefinition
        Assert.True(Sign(X509IncludeOption.EndCertOnly, False, policy), signer.SignErrorMsg())
        Assert.Equal("Assinado com sucesso.", signer.SignStatusMsg())
        ' With the certificate embedded in the signature, SignCertificate is empty; the None test
        ' below shows the other case.
        Assert.Equal("", signer.SignCertificate())
        ' A five-minute window either way allows for clock differences and run time.
        Assert.InRange(signer.SignDate(), Now.AddMinutes(-5), Now.AddMinutes(5))
        ' The policy's signing-certificate-v2 attribute holds the certificate's hash, issuer and serial.
        Dim cms As New SignedCms
        cms.Decode(Convert.FromBase64String(signer.SignSignature()))
        Dim cert = cms.SignerInfos(0).Certificate
        Dim attr = cms.SignerInfos(0).SignedAttributes.Cast(Of CryptographicAttributeObject).Single(Function(a) a.Oid.Value = "1.2.840.113549.1.9.16.2.47")
        ' Reads the attribute value, then its list of certificate IDs, then the first ESSCertIDv2.
        ' Its hash algorithm is the SHA256 default and so is omitted under DER, which makes the
        ' hash the first field.
        Dim essCertId = New AsnReader(attr.Values(0).RawData, AsnEncodingRules.DER).ReadSequence().ReadSequence().ReadSequence()
        Assert.Equal(SHA256.HashData(cert.RawData), essCertId.ReadOctetString())
        Dim issuerSerial = essCertId.ReadSequence()
        ' IssuerSerial holds GeneralNames, whose directoryName choice is tagged [4]; the Name
        ' inside must equal the certificate's issuer bytes.
        Assert.Equal(cert.IssuerName.RawData, issuerSerial.ReadSequence().ReadSequence(New Asn1Tag(TagClass.ContextSpecific, 4)).ReadEncodedValue().ToArray())
        Assert.Equal(cert.SerialNumberBytes.ToArray(), issuerSerial.ReadIntegerBytes().ToArray())

        Dim info As XmlDocument = Nothing
        ' Nothing is passed as data because the signature is attached, and an empty certificate
        ' because it is embedded.
        Assert.True(Check(Nothing, signer.SignSignature(), "", info))
        Assert.Equal("1", Attribute(info, "/Signatures/Signature/@Status"))
        Assert.Equal("maria.silva@example.com", Attribute(info, "/Signatures/Signature/@Email"))
        Assert.Equal("1", Attribute(info, "/Signatures/Signature/CertificatesChain/@Status"))
        ' -1 marks a signature with no timestamp at all, while 0 marks a token that does not
        ' verify, as the timestamp test below shows.
        Assert.Equal("-1", Attribute(info, "/Signatures/Signature/Timestamp/@Status"))
    End Sub

    <Fact>
    Public Sub DetachedNeedsTheContentAndTamperedContentFails()
        ' Detached with ExcludeRoot: the signature lacks the content, so the check has to be given
        ' it.
        Assert.True(Sign(X509IncludeOption.ExcludeRoot, True), signer.SignErrorMsg())
        Dim info As XmlDocument = Nothing
        Assert.True(Check(Content, signer.SignSignature(), "", info))
        Dim tampered = Text.Encoding.UTF8.GetBytes("Receita: dipirona 900 mg")
        ' Changing 500 to 900 makes the check return False with Status 0, and the details still
        ' parse.
        Assert.False(Check(tampered, signer.SignSignature(), "", info))
        Assert.Equal("0", Attribute(info, "/Signatures/Signature/@Status"))
    End Sub

    <Fact>
    Public Sub IncludeNoneReturnsTheCertificateApartAndTheCheckNeedsIt()
        ' With None the certificate is left out of the signature; SignCertificate returns it as
        ' XML, and its text is what the check needs.
        Assert.True(Sign(X509IncludeOption.None, False), signer.SignErrorMsg())
        Dim cert As New XmlDocument
        cert.LoadXml(signer.SignCertificate())
        Assert.Equal(host.Thumbprint, Attribute(cert, "/Certificate/@Thumbprint"))
        Dim info As XmlDocument = Nothing
        ' Without the certificate given apart, the check of the same signature fails.
        Assert.False(Check(Nothing, signer.SignSignature(), "", info))
        Assert.True(Check(Nothing, signer.SignSignature(), cert.DocumentElement.InnerText, info))
    End Sub

    <Fact>
    Public Sub AnUnknownThumbprintFails()
        ' The thumbprint matches nothing in the store, so signing fails before any signature is
        ' produced and SignSignature stays empty.
        Assert.False(Sign(X509IncludeOption.EndCertOnly, False, thumbprint:="00FF"))
        Assert.Contains("O certificado selecionado não está mais disponível.", signer.SignErrorMsg())
        Assert.Equal("", signer.SignSignature())
    End Sub

    <Fact>
    Public Async Function SignAsyncAndCheckAsyncArePolled() As Task
        ' Returns at once and uses SHA384. The loops below poll every 50 ms up to one 30-second
        ' deadline shared by the signing and the check.
        signer.CAdES_SignAsync(host.Thumbprint, X509IncludeOption.EndCertOnly, Content, False, "", "SHA384", "", "", "", "", True)
        Dim until = Now.AddSeconds(30)
        Do Until signer.SignFinished() OrElse Now > until
            Await Task.Delay(50)
        Loop
        Assert.True(signer.SignSuccess(), signer.SignErrorMsg())
        signer.CAdES_CheckSignatureAsync(Nothing, signer.SignSignature(), "")
        ' Status 2 means the check is still running; the loop leaves on any other value or at the
        ' deadline, and 1 is the value expected.
        Do While signer.CheckSignatureStatus() = 2 AndAlso Now < until
            Await Task.Delay(50)
        Loop
        Assert.Equal(1, signer.CheckSignatureStatus())
        Assert.Contains("Status=""1""", signer.CheckSignatureInfo())
    End Function

    <Fact>
    Public Sub ATimestampIsAddedAndReported()
        ' The timestamp comes from the fixture's authority process on its free port.
        Assert.True(Sign(X509IncludeOption.EndCertOnly, False, tsa:=host.TsaUrl), signer.SignErrorMsg())
        Dim info As XmlDocument = Nothing
        Assert.True(Check(Nothing, signer.SignSignature(), "", info))
        Assert.Equal("1", Attribute(info, "/Signatures/Signature/Timestamp/@Status"))
        Assert.Equal("Carimbo do Tempo (stand-in)", Attribute(info, "/Signatures/Signature/Timestamp/@Signer"))
        Assert.True(IsDate(Attribute(info, "/Signatures/Signature/Timestamp/@Date")))
        ' The token, moved onto another signature, does not stamp that one.
        Dim stamped As New SignedCms
        stamped.Decode(Convert.FromBase64String(signer.SignSignature()))
        ' A second signature, made with the default policy and no timestamp, receives the first
        ' one's token.
        Assert.True(Sign(X509IncludeOption.EndCertOnly, False, signer.GetPoliciesList()(0).XMLDefinition), signer.SignErrorMsg())
        Dim other As New SignedCms
        other.Decode(Convert.FromBase64String(signer.SignSignature()))
        ' The first unsigned attribute value of the stamped signature, its token, is copied
        ' unchanged onto the new signer info.
        other.SignerInfos(0).AddUnsignedAttribute(stamped.SignerInfos(0).UnsignedAttributes(0).Values(0))
        ' The signature still checks True; only its Timestamp reports Status 0 and no Date,
        ' because the token was issued for another signature.
        Assert.True(Check(Nothing, Convert.ToBase64String(other.Encode()), "", info))
        Assert.Equal("0", Attribute(info, "/Signatures/Signature/Timestamp/@Status"))
        Assert.Null(Attribute(info, "/Signatures/Signature/Timestamp/@Date"))
    End Sub

    <Fact>
    Public Sub TheSignatureFailsWhenTheTimestampAuthorityIsDown()
        ' FreePort returns a port that was free a moment before, so nothing listens there; a
        ' failed timestamp request fails the whole signature.
        Assert.False(Sign(X509IncludeOption.EndCertOnly, False, tsa:=$"http://127.0.0.1:{HostFixture.FreePort()}/"))
        Assert.Contains("Carimbo de tempo:", signer.SignErrorMsg())
    End Sub

    <Fact>
    Public Async Function SetProxySendsTheTimestampRequestThroughTheProxy() As Task
        Dim proxy As New TcpListener(IPAddress.Loopback, 0)
        proxy.Start()
        ' A one-shot proxy: it accepts one connection, keeps the request line and answers 502, so
        ' the timestamp request fails at once.
        Dim requestLine = Task.Run(Function()
                                       Using client = proxy.AcceptTcpClient(), stream = client.GetStream()
                                           Dim line = New StreamReader(stream).ReadLine()
                                           Dim reply = Text.Encoding.ASCII.GetBytes("HTTP/1.1 502 Bad Gateway" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                                           stream.Write(reply, 0, reply.Length)
                                           Return line
                                       End Using
                                   End Function)
        signer.SetProxy("127.0.0.1", CType(proxy.LocalEndpoint, IPEndPoint).Port, "", "")
        Assert.False(Sign(X509IncludeOption.EndCertOnly, False, tsa:=host.TsaUrl))
        ' A client sending through an HTTP proxy puts the absolute URL in the request line, which
        ' shows the request went through the proxy.
        Assert.Equal($"POST {host.TsaUrl} HTTP/1.1", Await requestLine)
        Assert.Contains("Carimbo de tempo:", signer.SignErrorMsg())
        proxy.Stop()
    End Function

    <Fact>
    Public Sub ExportZipsTheContentAndTheSignatureWithItsCertificate()
        ' Detached with None, so the export is given both the content and the certificate apart
        ' from the signature.
        Assert.True(Sign(X509IncludeOption.None, True), signer.SignErrorMsg())
        Dim cert As New XmlDocument
        cert.LoadXml(signer.SignCertificate())
        Dim zipName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        Dim data = Content
        ' The zip holds the content under the given name and the signature under that name plus
        ' ".p7s".
        signer.CAdES_Export(zipName, "receita.txt", "Abcdef1!", data, signer.SignSignature(), cert.DocumentElement.InnerText)
        Using zip = Ionic.Zip.ZipFile.Read(zipName)
            ' Extracting with the wrong password must throw.
            Assert.ThrowsAny(Of Exception)(Sub() zip("receita.txt").ExtractWithPassword(New MemoryStream, "wrong"))
            Dim read = Function(name As String)
                           Dim ms As New MemoryStream
                           zip(name).ExtractWithPassword(ms, "Abcdef1!")
                           Return ms.ToArray()
                       End Function
            Assert.Equal(Content, read("receita.txt"))
            ' Decoded as detached over Content; the single certificate found in the .p7s shows the
            ' export put the separately given certificate into it.
            Dim p7s As New SignedCms(New ContentInfo(Content), True)
            p7s.Decode(read("receita.txt.p7s"))
            Assert.Equal(host.Thumbprint, p7s.Certificates.Cast(Of X509Certificate2).Single().Thumbprint)
            ' Every entry, content and signature alike, must use WinZip AES-256.
            Assert.All(zip.Entries, Sub(entry) Assert.Equal(Ionic.Zip.EncryptionAlgorithm.WinZipAes256, entry.Encryption))
        End Using
    End Sub

    <Fact>
    Public Sub ExportRefusesAWeakPasswordAndEmptyArguments()
        Dim data = Content, empty As Byte() = {}, cert = ""
        ' Record.Exception returns Nothing when no exception is thrown, so a call that succeeds
        ' makes .Message throw and fails the test.
        Dim export = Function(zip As String, name As String, pwd As String, bytes As Byte(), sig As String) Record.Exception(Sub() signer.CAdES_Export(zip, name, pwd, bytes, sig, cert)).Message
        ' This password differs from the accepted one only by its lowercase first letter.
        Assert.StartsWith("A senha deve ter", export("a.zip", "a.txt", "abcdef1!", data, "x"))
        ' A path of one space counts as missing; each empty argument below is tested alone and
        ' gives its own message.
        Assert.Equal("O arquivo de destino deve ser informado.", export(" ", "a.txt", "Abcdef1!", data, "x"))
        Assert.Equal("O nome do arquivo com o conteúdo deve ser informado.", export("a.zip", "", "Abcdef1!", data, "x"))
        Assert.Equal("O conteúdo informado está vazio.", export("a.zip", "a.txt", "Abcdef1!", empty, "x"))
        Assert.Equal("A assinatura informada está vazia.", export("a.zip", "a.txt", "Abcdef1!", data, ""))
    End Sub

    <Fact>
    Public Sub TheChainCheckPassesForTheTrustedCertificateAndFailsForAnUntrustedOne()
        Dim chainInfo As String = ""
        ' The fixture's certificate as loaded from the current user's store.
        Dim trusted = GetStoreCertificate(host.Thumbprint)
        Assert.True(signer.CheckCertificateChain(trusted, chainInfo))
        Assert.Contains("Status=""1""", chainInfo)
        Assert.Contains("Build: True", signer.GetChainInfo(host.Thumbprint))

        ' A fresh self-signed certificate that chains to no trusted root, so the chain check
        ' returns False and reports error codes.
        Dim untrusted = SelfSignedSigner("Untrusted signer " & Guid.NewGuid().ToString("N"))
        Assert.False(signer.CheckCertificateChain(untrusted, chainInfo))
        Assert.Contains("<Error Code=", chainInfo)
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            store.Add(untrusted)
            Try
                ' Once in the store it can be selected, but signing stops at chain validation.
                Assert.False(Sign(X509IncludeOption.EndCertOnly, False, thumbprint:=untrusted.Thumbprint))
                Assert.Contains("A cadeia do certificado digital selecionado não foi validada.", signer.SignErrorMsg())
            Finally
                store.Remove(untrusted)
            End Try
        End Using
    End Sub

    ''' <summary>A self-signed certificate with the signing key usages, holder data only in the extension given, its key kept.</summary>
    Private Shared Function SelfSignedSigner(name As String, Optional extension As X509Extension = Nothing) As X509Certificate2
        Using key = RSA.Create(2048)
            Dim request As New CertificateRequest("CN=" & name, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.NonRepudiation, True))
            If extension IsNot Nothing Then request.CertificateExtensions.Add(extension)
            ' Valid from a day before to a day after now, so small clock differences never make it
            ' not yet valid.
            Dim created = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(1))
            ' The PKCS#12 round trip with PersistKeySet keeps the private key on disk, so the
            ' certificate still signs once it is added to the store.
            Return X509CertificateLoader.LoadPkcs12(created.Export(X509ContentType.Pkcs12), Nothing, X509KeyStorageFlags.PersistKeySet)
        End Using
    End Function

    Private Shared Function GetStoreCertificate(thumbprint As String) As X509Certificate2
        Using store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            ' validOnly is False, so untrusted certificates are found too; the (0) index throws
            ' when no certificate has that thumbprint.
            Return store.Certificates.Find(X509FindType.FindByThumbprint, thumbprint, False)(0)
        End Using
    End Function

    <Fact>
    Public Sub XTransformCanonicalizesAndXHashDigestsIt()
        ' The input has extra spaces and an empty-element tag, which canonicalization normalizes.
        Dim xml = "<a  b=""1"" ><c/></a>"
        Dim canonical = signer.XTransform(xml)
        ' Canonical output drops the extra spaces and writes the empty element as a start tag and
        ' an end tag.
        Assert.Equal("<a b=""1""><c></c></a>", Text.Encoding.UTF8.GetString(canonical))
        ' XHash is the Base64 MD5 of the canonical bytes, not of the input string.
        Assert.Equal(Convert.ToBase64String(MD5.HashData(canonical)), signer.XHash(xml))
        Assert.StartsWith("Valor inválido.", Assert.ThrowsAny(Of Exception)(Function() signer.XTransform("<a>")).Message)
    End Sub

    <Fact>
    Public Sub FileNameIsTheLibrary()
        ' Only the file name is compared, since the directory depends on where the test runs.
        Assert.Equal("dorleTro.dll", Path.GetFileName(signer.FileName()))
    End Sub
End Class
