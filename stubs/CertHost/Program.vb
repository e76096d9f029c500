' Stand-in for what the signing library's host machine provides (stubs/): the user's signing
' certificate, which really sits on the user's token, and a timestamp authority.
'   CertHost install    makes a self-signed certificate like an ICP-Brasil A3 one (policy 2.16.76.1.2.3.1,
'                       e-mail and holder data 2.16.76.1.3.1 in the subject alternative name) and puts
'                       it with its key into CurrentUser\My and trusted into CurrentUser\Root, replacing
'                       the one put there before; prints its thumbprint.
'   CertHost tsa PORT   answers RFC 3161 requests on http://127.0.0.1:PORT/ with tokens signed by its own
'                       certificate, through BouncyCastle's TSP generator.
Imports System.Formats.Asn1
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Tsp
Imports Org.BouncyCastle.Utilities.Collections

''' <summary>
''' Picks one of two routines from the arguments, and each makes a fresh 2048-bit RSA key and a
''' self-signed certificate. Install returns the thumbprint for Main to print, while RunTsa never
''' returns and answers requests one at a time.
''' </summary>
Module Program
    Const SubjectName As String = "CN=MARIA DA SILVA STANDIN:12345678909, OU=Certificado A3 (stand-in), O=ICP-Brasil (stand-in), C=BR"

    Sub Main(args As String())
        If args.Length = 1 AndAlso args(0) = "install" Then
            Console.WriteLine(Install())
        ElseIf args.Length = 2 AndAlso args(0) = "tsa" Then
            RunTsa(CInt(args(1)))
        Else
            Console.Error.WriteLine("usage: CertHost install | CertHost tsa PORT")
            Environment.Exit(2)
        End If
    End Sub

    Function Install() As String
        Using rsa = Global.System.Security.Cryptography.RSA.Create(2048)
            Dim request As New CertificateRequest(SubjectName, rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.NonRepudiation, True))
            Dim w As New AsnWriter(AsnEncodingRules.DER)
            w.PushSequence()
            w.PushSequence()
            w.WriteObjectIdentifier("2.16.76.1.2.3.1")
            w.PopSequence()
            w.PopSequence()
            request.CertificateExtensions.Add(New X509Extension("2.5.29.32", w.Encode(), False))
            ' Holder data: birth date (ddMMyyyy), CPF, NIS, RG and its issuer.
            Dim holder = "15031980" & "12345678909" & "00000000000" & "000000000000000" & "SSPSP "
            Dim explicit0 As New Asn1Tag(TagClass.ContextSpecific, 0, True)
            w = New AsnWriter(AsnEncodingRules.DER)
            w.PushSequence()
            w.WriteCharacterString(UniversalTagNumber.IA5String, "maria.silva@example.com", New Asn1Tag(TagClass.ContextSpecific, 1))
            w.PushSequence(explicit0)
            w.WriteObjectIdentifier("2.16.76.1.3.1")
            w.PushSequence(explicit0)
            w.WriteOctetString(Text.Encoding.ASCII.GetBytes(holder))
            w.PopSequence(explicit0)
            w.PopSequence(explicit0)
            w.PopSequence()
            request.CertificateExtensions.Add(New X509Extension("2.5.29.17", w.Encode(), False))
            Dim made = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(2))
            ' The key is persisted as exportable in the user's store, whereas an A3 key stays on
            ' its token.
            Dim withKey = X509CertificateLoader.LoadPkcs12(made.Export(X509ContentType.Pkcs12), Nothing, X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.Exportable)
            For Each name In {StoreName.My, StoreName.Root}
                Using store As New X509Store(name, StoreLocation.CurrentUser)
                    store.Open(OpenFlags.ReadWrite)
                    For Each old In store.Certificates.Find(X509FindType.FindBySubjectDistinguishedName, SubjectName, False)
                        store.Remove(old)
                    Next
                    store.Add(If(name = StoreName.My, withKey, X509CertificateLoader.LoadCertificate(made.RawData)))
                End Using
            Next
            Return made.Thumbprint
        End Using
    End Function

    Sub RunTsa(port As Integer)
        Using rsa = Global.System.Security.Cryptography.RSA.Create(2048)
            Dim request As New CertificateRequest("CN=Carimbo do Tempo (stand-in), O=TSA (stand-in), C=BR", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.8")}, True))
            request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.NonRepudiation, True))
            Dim tsaCert = DotNetUtilities.FromX509Certificate(request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(2)))
            Dim generator As New TimeStampTokenGenerator(DotNetUtilities.GetRsaKeyPair(rsa).Private, tsaCert, TspAlgorithms.Sha256, "2.999.1")
            generator.SetCertificates(CollectionUtilities.CreateStore({tsaCert}))
            Dim responder As New TimeStampResponseGenerator(generator, TspAlgorithms.Allowed)
            Dim listener As New HttpListener
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Console.WriteLine($"Timestamp authority stand-in on http://127.0.0.1:{port}/")
            ' Serials restart at 1 on each run, under a new signing key, so they repeat across
            ' runs, unlike a real authority's unique serial numbers.
            Dim serial As Long = 0
            Do
                Dim ctx = listener.GetContext()
                Try
                    If ctx.Request.HttpMethod <> "POST" OrElse ctx.Request.ContentType <> "application/timestamp-query" Then
                        ctx.Response.StatusCode = 415
                    Else
                        Dim body As New IO.MemoryStream
                        ctx.Request.InputStream.CopyTo(body)
                        serial += 1
                        Dim reply = responder.Generate(New TimeStampRequest(body.ToArray()), Org.BouncyCastle.Math.BigInteger.ValueOf(serial), DateTime.UtcNow).GetEncoded()
                        ctx.Response.ContentType = "application/timestamp-reply"
                        ctx.Response.OutputStream.Write(reply, 0, reply.Length)
                    End If
                Catch ex As Exception
                    ctx.Response.StatusCode = 400
                End Try
                Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.PathAndQuery} -> {ctx.Response.StatusCode}")
                ctx.Response.Close()
            Loop
        End Using
    End Sub
End Module
