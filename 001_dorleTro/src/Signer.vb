' Lists signing certificates from the current user's personal store and produces CMS (CAdES)
' signatures over caller-supplied bytes. A signature can carry signed attributes built from a
' policy XML and an unsigned timestamp token fetched over HTTP. The class also verifies signatures
' and certificate chains, canonicalizes and hashes XML, and packs content plus signature into an
' AES-encrypted zip. Most results go back to COM callers as XML strings. Signing writes its
' outcome into private fields that the Sign* getters expose, so a caller of CAdES_SignAsync polls
' SignFinished and then reads the rest; verification works the same way through
' CheckSignatureStatus and CheckSignatureInfo. DER structures from certificate extensions and
' timestamp tokens are turned into XML by GetDERXML and ProcessDERTag and then read by child
' position.
Imports System.Formats.Asn1
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml

''' <summary>
''' Classe utilizada para realizar as assinaturas
''' </summary>
<Runtime.InteropServices.Guid("A2F45C3D-AF0B-4764-86E6-E4AE82C2B996")>
<Runtime.InteropServices.ComVisible(True)>
Public Class Signer
    Implements ISigner
    ''' <summary>
    ''' Proxy settings stored by SetProxy and read only when CAdES_SetTimeStamp builds its HTTP
    ''' client; an empty host means the request goes out directly.
    ''' </summary>
    Dim proxyHost As String
    Dim proxyPort As Integer
    Dim proxyUser As String
    Dim proxyPwd As String
    ''' <summary>
    ''' Outcome of the last signing run, written by CAdES_Sign through the private properties and
    ''' read by the Sign* getters. An instance holds one result at a time, so a second signing call
    ''' on the same instance overwrites the values of the first.
    ''' </summary>
    Dim myStatusMsg As String
    Dim mySignature As String
    Dim myCertificate As String
    Dim mySignatureDate As Date
    Dim myFinished As Boolean
    Dim mySuccess As Boolean
    Dim myErrorMsg As String
    ''' <summary>
    ''' Outcome of the last CAdES_CheckSignatureAsync call: status 2 while it runs, then 1 or 0,
    ''' with the XML report held in mySignatureCheckInfo.
    ''' </summary>
    Dim mySignatureCheckStatus As Byte
    Dim mySignatureCheckInfo As String
    ''' <summary>
    ''' Retorna uma lista de certificados digitais disponíveis.
    ''' </summary>
    ''' <returns>Coleção ArrayList de objetos CxCertificateInfo com as informações do certificado digital</returns>
    Public Function GetCertificatesList() As ArrayList
        ' Each Find narrows the previous collection, so a listed certificate must be inside its
        ' validity period now and must pass both key-usage searches. For each survivor, a
        ' throwaway XML node lets SetCertificateSubjectAlternativeData pull out the Document
        ' value. Name, issuer, thumbprint, ICP label and document are then wrapped in a
        ' CxCertificateInfo.
        Dim certificates As New ArrayList
        Dim certificateICPBR As String
        Dim x509Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        ' OpenExistingOnly makes Open fail instead of creating the store when it does not exist.
        x509Store.Open(OpenFlags.OpenExistingOnly)
        Dim oCertificateCollection As X509Certificate2Collection = x509Store.Certificates
        ' validOnly is False in every Find, so listing does no chain building; trust is checked
        ' only later, by CheckCertificateChain, when the caller asks for it.
        oCertificateCollection = oCertificateCollection.Find(X509FindType.FindByTimeValid, Now(), False)
        oCertificateCollection = oCertificateCollection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
        oCertificateCollection = oCertificateCollection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.NonRepudiation, False)
        For Each x509 In oCertificateCollection
            certificateICPBR = GetICPBrasilInfo(x509)
            Dim certificateDocument As String = ""
            Dim xmlDoc As New XmlDocument
            ' The temporary document has the shape Certs/Cert, so once certNode is appended,
            ' ChildNodes(0).ChildNodes(0) below is that same node.
            xmlDoc.AppendChild(xmlDoc.CreateElement("Certs"))
            Dim certNode As XmlElement = xmlDoc.CreateElement("Cert")
            SetCertificateSubjectAlternativeData(x509, xmlDoc, certNode)
            xmlDoc.ChildNodes(0).AppendChild(certNode)
            ' The Document attribute exists only when the subject alternative name contained the
            ' identification field that SetCertificateSubjectAlternativeData decodes; otherwise
            ' the document stays an empty string.
            If xmlDoc.ChildNodes(0).ChildNodes(0).Attributes("Document") IsNot Nothing Then
                certificateDocument = xmlDoc.ChildNodes(0).ChildNodes(0).Attributes("Document").Value
            End If
            ' GetNameInfo with False gives the subject's simple name and with True the issuer's,
            ' so the first two constructor arguments are subject and issuer.
            certificates.Add(New CxCertificateInfo(x509.GetNameInfo(X509NameType.SimpleName, False), x509.GetNameInfo(X509NameType.SimpleName, True), x509.Thumbprint, certificateICPBR, certificateDocument))
        Next
        x509Store.Close()
        Return certificates
    End Function
    ''' <summary>
    ''' Verifica a conformidade do certificado dgital com o padrão ICP-Brasil.
    ''' </summary>
    ''' <param name="currentCertificate">Certificado digital.</param>
    ''' <returns></returns>
    Private Shared Function GetICPBrasilInfo(currentCertificate As X509Certificate2) As String
        Dim icpBR As String = ""
        Try
            For Each extension In currentCertificate.Extensions
                If extension.Oid.Value = "2.5.29.32" Then
                    Dim policiesXml As New XmlDocument
                    GetDERXML(extension.RawData, AsnEncodingRules.DER, policiesXml)
                    ' n is typed Object here, so childnodes, name and innertext are late-bound
                    ' calls resolved at run time, which is why their lowercase spelling works.
                    For Each n In policiesXml.ChildNodes(0).ChildNodes(0)
                        If n.childnodes(0).name = [Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.ObjectIdentifier) Then
                            If n.childnodes(0).innertext Like "2.16.76.1.2.1.*" Then
                                icpBR = "ICP-Brasil A1"
                            ElseIf n.childnodes(0).innertext Like "2.16.76.1.2.2.*" Then
                                icpBR = "ICP-Brasil A2"
                            ElseIf n.childnodes(0).innertext Like "2.16.76.1.2.3.*" Then
                                icpBR = "ICP-Brasil A3"
                            ElseIf n.childnodes(0).innertext Like "2.16.76.1.2.4.*" Then
                                icpBR = "ICP-Brasil A4"
                            End If
                            ' The first recognised policy wins; later policies in the same
                            ' extension are not examined.
                            If icpBR <> "" Then Exit For
                        End If
                    Next
                    ' Only the first policies extension is inspected, whether or not it produced a
                    ' label.
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Any parse failure is reported as "", the same as a certificate without an ICP-Brasil
            ' policy.
            icpBR = ""
        End Try
        Return icpBR
    End Function
    ''' <summary>
    ''' Retorna uma lista de certificados digitais disponíveis.
    ''' </summary>
    ''' <returns>String em formato XML com as informações dos certificados digitais disponíveis.</returns>
    Public Function GetCertificates() As String Implements ISigner.GetCertificates
        ' Serializes GetCertificatesList as <Certificates><Certificate Name Issuer Thumbprint
        ' ICPBR Document/></Certificates>. The Thumbprint value is what ShowCertificate,
        ' CAdES_Sign and GetChainInfo take back to find the certificate again.
        Dim certs As ArrayList = GetCertificatesList()
        If certs Is Nothing Then Return ""
        Dim xmlDoc As New XmlDocument
        Dim lc As Long
        xmlDoc.AppendChild(xmlDoc.CreateElement("Certificates"))
        Dim node As XmlNode, atr As XmlAttribute
        For lc = 0 To certs.Count - 1
            node = xmlDoc.CreateElement("Certificate")
            atr = xmlDoc.CreateAttribute("Name")
            ' certs(lc) comes out of an ArrayList as Object, so Name and the other properties are
            ' resolved late-bound on the CxCertificateInfo instance.
            atr.Value = certs(lc).Name
            node.Attributes.Append(atr)
            atr = xmlDoc.CreateAttribute("Issuer")
            atr.Value = certs(lc).Issuer
            node.Attributes.Append(atr)
            atr = xmlDoc.CreateAttribute("Thumbprint")
            atr.Value = certs(lc).Thumbprint
            node.Attributes.Append(atr)
            atr = xmlDoc.CreateAttribute("ICPBR")
            atr.Value = certs(lc).ICPBR
            node.Attributes.Append(atr)
            atr = xmlDoc.CreateAttribute("Document")
            atr.Value = certs(lc).Document
            node.Attributes.Append(atr)
            xmlDoc.ChildNodes(0).AppendChild(node)
        Next
        ' The string has no XML declaration; with no qualifying certificate it is just the empty
        ' Certificates element.
        Return xmlDoc.InnerXml
    End Function
    ''' <summary>
    ''' Exibe as informações do certificado de acordo com o thumbprint informado.
    ''' </summary>
    ''' <param name="thumbPrint"></param>
    ''' <param name="hWnd"></param>
    Public Sub ShowCertificate(thumbPrint As String, Optional hWnd As Long = 0) Implements ISigner.ShowCertificate
        ' Looks the certificate up through GetCertificate with its default filters, so only a
        ' certificate that GetCertificatesList would offer can be shown. A nonzero hWnd is passed
        ' as the owner window handle of the dialog. Any exception, including one caused by a
        ' thumbprint that no longer matches, is swallowed, so a failure gives no feedback.
        Try
            ' X509Certificate2UI exists only on Windows; elsewhere the call returns without doing
            ' anything.
            If Not OperatingSystem.IsWindows Then Return
            If hWnd = 0 Then
                X509Certificate2UI.DisplayCertificate(GetCertificate(thumbPrint))
            Else
                X509Certificate2UI.DisplayCertificate(GetCertificate(thumbPrint), New IntPtr(hWnd))
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Retorna os metadados de uma política de assimatura a partir das configurações a partir de um arquivo XML
    ''' </summary>
    ''' <param name="PoliciesFileName">Arquivo xml com as configurações.</param>
    ''' <returns></returns>
    Public Function GetPoliciesList(Optional PoliciesFileName As String = "") As ArrayList
        ' Loads a policies file and returns one CxPolicyInfo per child of its root element; a
        ' missing file gives an empty list, not an error.
        Dim xmlDoc As New XmlDocument
        Dim policies As New ArrayList
        ' An empty or nonexistent path falls back to Policies.xml in the directory of the
        ' executing assembly, the same location FileName reports.
        If Not FileIO.FileSystem.FileExists(PoliciesFileName) Then PoliciesFileName = IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "Policies.xml")
        If FileIO.FileSystem.FileExists(PoliciesFileName) Then
            xmlDoc.Load(PoliciesFileName)
            ' ChildNodes(1) is the second top-level node, so the file is expected to have
            ' something, normally the XML declaration, before the root element. Each child of the
            ' root must carry ID, Description and HashAlg attributes.
            For lc = 0 To xmlDoc.ChildNodes(1).ChildNodes.Count - 1
                ' The policy element's OuterXml is kept whole; CAdES_Sign later receives this
                ' string as policyXML, and CAdES_SetPolicy reads HashAlg from its root.
                policies.Add(New CxPolicyInfo(xmlDoc.ChildNodes(1).ChildNodes(lc).Attributes("ID").Value, xmlDoc.ChildNodes(1).ChildNodes(lc).Attributes("Description").Value, xmlDoc.ChildNodes(1).ChildNodes(lc).Attributes("HashAlg").Value, xmlDoc.ChildNodes(1).ChildNodes(lc).OuterXml))
            Next lc
        End If
        Return policies
    End Function
    ''' <summary>
    ''' Retorna os metadados de uma política de assimatura a partir das configurações a partir de um arquivo XML
    ''' </summary>
    ''' <param name="PoliciesFileName">Arquivo xml com as configurações.</param>
    ''' <returns></returns>
    Public Function GetPolicies(Optional PoliciesFileName As String = "") As String Implements ISigner.GetPolicies
        ' Flattens the policy list to XML for COM callers. XMLDefinition holds each policy's full
        ' XML escaped inside an attribute value, so a caller can pass it back unchanged as the
        ' policyXML argument of CAdES_Sign.
        Dim policiesInfo As ArrayList = GetPoliciesList(PoliciesFileName)
        If policiesInfo Is Nothing Then Return ""
        Dim xmlDoc As New XmlDocument
        Dim lc As Long
        xmlDoc.AppendChild(xmlDoc.CreateElement("Policies"))
        Dim node As XmlNode, atr As XmlAttribute
        For lc = 0 To policiesInfo.Count - 1
            node = xmlDoc.CreateElement("Policy")
            atr = xmlDoc.CreateAttribute("ID")
            ' policiesInfo(lc) is Object from the ArrayList, so ID and the other properties are
            ' resolved late-bound.
            atr.Value = policiesInfo(lc).ID
            node.Attributes.Append(atr)
            atr = xmlDoc.CreateAttribute("Description")
            atr.Value = policiesInfo(lc).Description
            node.Attributes.Append(atr)
            atr = xmlDoc.CreateAttribute("XMLDefinition")
            atr.Value = policiesInfo(lc).XMLDefinition
            node.Attributes.Append(atr)
            atr = xmlDoc.CreateAttribute("HashAlgorithm")
            atr.Value = policiesInfo(lc).HashAlgorithm
            node.Attributes.Append(atr)
            xmlDoc.ChildNodes(0).AppendChild(node)
        Next
        Return xmlDoc.InnerXml
    End Function
    ''' <summary>
    ''' Retorna as opções de certificado incluído na assinatura.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCertIncOpts() As String Implements ISigner.GetCertIncOpts
        ' Builds the fixed list of the four X509IncludeOption values with descriptions. Each ID
        ' holds the enum's number (None 0, ExcludeRoot 1, EndCertOnly 2, WholeChain 3), and that
        ' number is the certInclude byte CAdES_Sign expects.
        Dim xmlDoc As New XmlDocument
        xmlDoc.AppendChild(xmlDoc.CreateElement("Options"))
        Dim node As XmlNode = xmlDoc.CreateElement("Option")
        Dim atr As XmlAttribute = xmlDoc.CreateAttribute("ID")
        ' Assigning the enum to the string Value stores its numeric form, "0" in this case.
        atr.Value = X509IncludeOption.None
        node.Attributes.Append(atr)
        atr = xmlDoc.CreateAttribute("Description")
        atr.Value = "Nenhuma informação de cadeia X.509 é incluída"
        node.Attributes.Append(atr)
        xmlDoc.ChildNodes(0).AppendChild(node)
        '
        node = xmlDoc.CreateElement("Option")
        atr = xmlDoc.CreateAttribute("ID")
        atr.Value = X509IncludeOption.ExcludeRoot
        node.Attributes.Append(atr)
        atr = xmlDoc.CreateAttribute("Description")
        atr.Value = "A cadeia X.509 inteira é incluída, exceto o certificado raiz"
        node.Attributes.Append(atr)
        xmlDoc.ChildNodes(0).AppendChild(node)
        '
        node = xmlDoc.CreateElement("Option")
        atr = xmlDoc.CreateAttribute("ID")
        atr.Value = X509IncludeOption.EndCertOnly
        node.Attributes.Append(atr)
        atr = xmlDoc.CreateAttribute("Description")
        atr.Value = "Somente o certificado final é incluído nas informações de cadeia X.509"
        node.Attributes.Append(atr)
        xmlDoc.ChildNodes(0).AppendChild(node)
        '
        node = xmlDoc.CreateElement("Option")
        atr = xmlDoc.CreateAttribute("ID")
        atr.Value = X509IncludeOption.WholeChain
        node.Attributes.Append(atr)
        atr = xmlDoc.CreateAttribute("Description")
        atr.Value = "A cadeia X.509 inteira é incluída"
        node.Attributes.Append(atr)
        xmlDoc.ChildNodes(0).AppendChild(node)
        Return xmlDoc.InnerXml
    End Function
    ''' <summary>
    ''' Retorna os algorítimos de criptografia disponíveis.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetHashAlgs() As String Implements ISigner.GetHashAlgs
        ' Offers "SHA256", "SHA384" and "SHA512". GetHashOIDObj, GetHashAlgorithmNameObj and
        ' GetHashObj compare names case-insensitively against these, so each ID is a valid hashAlg
        ' or hashAlgTSA argument.
        Dim xmlDoc As New XmlDocument
        xmlDoc.AppendChild(xmlDoc.CreateElement("Algs"))
        Dim node As XmlNode = xmlDoc.CreateElement("Alg")
        Dim atr As XmlAttribute = xmlDoc.CreateAttribute("ID")
        atr.Value = HashAlgorithmName.SHA256.Name
        node.Attributes.Append(atr)
        xmlDoc.ChildNodes(0).AppendChild(node)
        node = xmlDoc.CreateElement("Alg")
        atr = xmlDoc.CreateAttribute("ID")
        atr.Value = HashAlgorithmName.SHA384.Name
        node.Attributes.Append(atr)
        xmlDoc.ChildNodes(0).AppendChild(node)
        node = xmlDoc.CreateElement("Alg")
        atr = xmlDoc.CreateAttribute("ID")
        atr.Value = HashAlgorithmName.SHA512.Name
        node.Attributes.Append(atr)
        xmlDoc.ChildNodes(0).AppendChild(node)
        Return xmlDoc.InnerXml
    End Function
    ''' <summary>
    ''' Retorna um certificado digital
    ''' </summary>
    ''' <param name="certThumbprint">Thumbprint do certificado digital.</param>
    ''' <param name="checkAll">Verifica se o certificado deve ser validado.</param>
    ''' <returns>Certificado digital</returns>
    Private Shared Function GetCertificate(certThumbprint As String, Optional ByVal checkAll As Boolean = False) As X509Certificate2
        ' Linear search of the current user's personal store. With checkAll False the same three
        ' filters as GetCertificatesList apply; with True every certificate is searched, which
        ' lets GetChainInfo report on expired ones. Returns Nothing when nothing matches, and
        ' callers test for that.
        Dim foundCertificate As X509Certificate2 = Nothing
        Dim x509Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        x509Store.Open(OpenFlags.OpenExistingOnly)
        Dim oCertificateCollection As X509Certificate2Collection = x509Store.Certificates
        If Not checkAll Then
            oCertificateCollection = oCertificateCollection.Find(X509FindType.FindByTimeValid, Now(), False)
            oCertificateCollection = oCertificateCollection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
            oCertificateCollection = oCertificateCollection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.NonRepudiation, False)
        End If
        For Each x509 In oCertificateCollection
            ' The comparison ignores case, so "ab12..." and "AB12..." match, but spaces or
            ' separators are not removed, so the argument must be the bare hex string that
            ' Thumbprint produces.
            If UCase(x509.Thumbprint) = UCase(certThumbprint) Then
                foundCertificate = x509
                Exit For
            End If
        Next
        x509Store.Close()
        Return foundCertificate
    End Function
    ''' <summary>
    ''' Executa a assinatura de dados
    ''' </summary>
    ''' <param name="certThumbprint">Thumbprint do certificado digital</param>
    ''' <param name="certInclude">Informações de cadeia X.509 a serem incluídas</param>
    ''' <param name="bytesData">O conteúdo a ser assinado</param>
    ''' <param name="detached">Indica se a saída deve incluir apenas para assinatura</param>
    ''' <param name="policyXML">String xml com a configuração de uma política de assinatura</param>
    ''' <param name="hashAlg">The digest algorithm used.</param>
    ''' <param name="urlTSA">URL para solicitar um token de carimbo de tempo</param>
    ''' <param name="hashAlgTSA">Hash algorítm para ser aplicado no carimbo de tempo.</param>
    ''' <param name="userNameTSA">Nome de usuário para obter um token de carimbo de tempo</param>
    ''' <param name="pwdTSA">Senha para obter um token de carimbo de tempo</param>
    ''' <param name="chainCheck">Verifica a cadeia de certificados digitais.</param>
    Public Sub CAdES_Sign(certThumbprint As String, ByVal certInclude As Byte, ByRef bytesData As Byte(),
                       detached As Boolean, policyXML As String, hashAlg As String,
                       urlTSA As String, hashAlgTSA As String, userNameTSA As String, pwdTSA As String,
                       chainCheck As Boolean) Implements ISigner.CAdES_Sign
        ' The steps run in order: find the certificate, optionally validate its chain, build a
        ' CmsSigner with digest, signing time and policy attributes, compute and check the
        ' signature, optionally add a timestamp, then encode it as Base64. Nothing is returned.
        ' The outcome lands in Signature, Certificate, SignatureDate, Success, ErrorMsg and
        ' StatusMsg, with StatusMsg updated at each step so a poller can show progress. Exceptions
        ' from the main block become ErrorMsg text.
        Dim signerCertificate As X509Certificate2 = Nothing
        Dim cmsSigner As CmsSigner
        Dim contentInfo As ContentInfo
        Dim isSuccess As Boolean
        Dim certDescription As String
        Dim resultMsg As String = ""
        Dim cmsSigned As SignedCms
        Dim lc As Long
        ' The parameterless Pkcs9SigningTime constructor captures the current time here; the same
        ' object goes into the signed attributes and is later reported as SignatureDate, so the
        ' two agree.
        Dim signTime As New Pkcs9SigningTime
        Dim chainInfo As String = ""
        Dim certVerification As Boolean
        '
        Finished = False
        Signature = ""
        Certificate = ""
        SignatureDate = #1/1/1000#
        StatusMsg = "Iniciando."
        Try
            ' OID 1.2.840.113549.1.7.1 is the PKCS#7 data content type. With detached True the
            ' encoded CMS leaves the content out, and a verifier must supply bytesData again.
            contentInfo = New ContentInfo(New Oid("1.2.840.113549.1.7.1"), bytesData)
            cmsSigned = New SignedCms(contentInfo, detached)
            ' The filtered lookup returns Nothing for a certificate that has expired or left the
            ' store, which leads to the "not available" message further down.
            signerCertificate = GetCertificate(certThumbprint)
            If signerCertificate IsNot Nothing Then
                ' The description opens a bracket, and each status message that uses it appends
                ' the closing "]".
                certDescription = signerCertificate.GetNameInfo(X509NameType.SimpleName, False) & " [" & signerCertificate.GetNameInfo(X509NameType.SimpleName, True)
                If chainCheck Then
                    StatusMsg = "Validando a cadeia de certificados: " & vbNewLine & certDescription & "]"
                    ' On failure chainInfo holds the CertificatesChain XML that the else branch
                    ' below turns into a readable message.
                    certVerification = CheckCertificateChain(signerCertificate, chainInfo)
                Else
                    certVerification = True
                End If
                '
                If certVerification Then
                    StatusMsg = "Preparando assinatura com o certificado: " & vbNewLine & certDescription & "]"
                    ' The signer is identified by issuer and serial number. An unrecognised
                    ' hashAlg falls back to SHA-256 through GetHashOIDObj.
                    cmsSigner = New CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, signerCertificate) With {.DigestAlgorithm = GetHashOIDObj(hashAlg)}
                    cmsSigner.SignedAttributes.Add(signTime)
                    ' The certInclude byte is widened to X509IncludeOption; the valid values are
                    ' the IDs listed by GetCertIncOpts.
                    cmsSigner.IncludeOption = certInclude
                    ' Policy attributes join the signed attributes after the signing time. They
                    ' must be added before ComputeSignature, because signed attributes are covered
                    ' by the signature.
                    If policyXML <> "" Then
                        StatusMsg = "Aplicando política."
                        CAdES_SetPolicy(cmsSigner, policyXML)
                    End If
                    StatusMsg = "Assinando com o certificado: " & vbNewLine & certDescription & "]"
                    ' With silent False the platform may show a PIN or confirmation prompt for the
                    ' private key.
                    cmsSigned.ComputeSignature(cmsSigner, False)
                    ' An empty signature value on the last signer is reported as a cancelled
                    ' operation instead of being encoded.
                    If cmsSigned.SignerInfos.Count > 0 AndAlso cmsSigned.SignerInfos(cmsSigned.SignerInfos.Count - 1).GetSignature.Length = 0 Then
                        Throw New Exception("A operação foi cancelada pelo usuário.")
                    End If
                    ' With None the CMS carries no certificate, so verifying it directly would
                    ' fail to find the signer's key. A decoded copy gets the certificate attached
                    ' only for CheckSignature and is then discarded, so cmsSigned stays without
                    ' it. The certificate is handed back separately through Certificate.
                    If certInclude = X509IncludeOption.None Then
                        Dim csPurge = New SignedCms(contentInfo, detached)
                        '
                        csPurge.Decode(cmsSigned.Encode)
                        For lc = 0 To csPurge.SignerInfos.Count
                            If csPurge.SignerInfos.Count = 1 Then Exit For
                            If Not csPurge.SignerInfos(lc).SignerIdentifier.MatchesCertificate(signerCertificate) Then
                                csPurge.RemoveSignature(lc)
                            End If
                        Next
                        csPurge.AddCertificate(signerCertificate)
                        csPurge.CheckSignature(False)
                        csPurge = Nothing
                    Else
                        ' verifySignatureOnly False checks the signature value and also validates
                        ' the signer certificate; a failure throws into the Catch below.
                        cmsSigned.CheckSignature(False)
                    End If
                    '
                    If urlTSA <> "" Then
                        StatusMsg = "Aplicando carimbo de tempo."
                        ' Blocks until the timestamp request ends; the awaits inside
                        ' CAdES_SetTimeStamp use ConfigureAwait(False), so this Wait does not need
                        ' the calling thread to resume them. The result is "" on success. Error
                        ' text makes the run fail even though the signature itself was computed.
                        With CAdES_SetTimeStamp(cmsSigned, urlTSA, hashAlgTSA, userNameTSA, pwdTSA)
                            .Wait()
                            resultMsg = .Result
                            .Dispose()
                        End With
                    End If
                Else
                    ' Builds the message from the chain XML: for each certificate that has Error
                    ' children, its Name, then one line per error with Message and the numeric
                    ' Code in parentheses.
                    resultMsg = "A cadeia do certificado digital selecionado não foi validada."
                    Dim xmlDoc As New XmlDocument With {.InnerXml = chainInfo}
                    For lc = 0 To xmlDoc.ChildNodes(0).ChildNodes.Count - 1
                        If xmlDoc.ChildNodes(0).ChildNodes(lc).ChildNodes.Count > 0 Then
                            resultMsg &= vbNewLine & vbNewLine & "Certificado: " & xmlDoc.ChildNodes(0).ChildNodes(lc).Attributes("Name").Value
                            For ln As Long = 0 To xmlDoc.ChildNodes(0).ChildNodes(lc).ChildNodes.Count - 1
                                resultMsg &= vbNewLine & "- " & xmlDoc.ChildNodes(0).ChildNodes(lc).ChildNodes(ln).Attributes("Message").Value & " (" & xmlDoc.ChildNodes(0).ChildNodes(lc).ChildNodes(ln).Attributes("Code").Value & ")"
                            Next
                        End If
                    Next
                End If
            Else
                resultMsg = "O certificado selecionado não está mais disponível."
            End If
            ' resultMsg carries an error when non-empty here; otherwise it is replaced below by
            ' the Base64 signature.
            If resultMsg <> "" Then
                isSuccess = False
            ElseIf cmsSigned.SignerInfos.Count = 0 Then
                resultMsg = "Nenhuma assinatura foi aplicada."
                isSuccess = False
            Else
                ' Encode includes any timestamp token CAdES_SetTimeStamp added as an unsigned
                ' attribute.
                resultMsg = Convert.ToBase64String(cmsSigned.Encode)
                isSuccess = resultMsg.Length > 0
            End If
        Catch ex As Exception
            ' Only a CryptographicException with this exact HResult gets the fixed "invalid
            ' signature" text; other failures prefer the inner exception's message, which is
            ' usually the more specific one.
            If ex.GetType.Name = "CryptographicException" And ex.HResult = -2146233087 Then
                resultMsg = "Assinatura inválida."
            ElseIf ex.InnerException IsNot Nothing Then
                resultMsg = ex.InnerException.Message
            Else
                resultMsg = ex.Message
            End If
            isSuccess = False
        End Try
        If isSuccess Then
            StatusMsg = "Assinado com sucesso."
        Else
            ' Failure text is prefixed with a generic sentence and then copied into StatusMsg, so
            ' a poller sees the error in both StatusMsg and ErrorMsg.
            If resultMsg <> "" Then resultMsg = "Não foi possível concluir a assinatura." & vbNewLine & vbNewLine & resultMsg
            StatusMsg = resultMsg
        End If
        Success = isSuccess
        If isSuccess Then
            Signature = resultMsg
            Certificate = ""
            'verificar se é necessário retornar o certificado, quando o CMS não tiver incluído.
            If certInclude = X509IncludeOption.None And signerCertificate IsNot Nothing Then
                Dim xmlDoc As New XmlDocument
                xmlDoc.AppendChild(xmlDoc.CreateElement("Certificate"))
                '
                xmlDoc.ChildNodes(0).Attributes.Append(xmlDoc.CreateAttribute("Issuer"))
                xmlDoc.ChildNodes(0).Attributes("Issuer").Value = signerCertificate.Issuer
                '
                xmlDoc.ChildNodes(0).Attributes.Append(xmlDoc.CreateAttribute("Serial"))
                xmlDoc.ChildNodes(0).Attributes("Serial").Value = signerCertificate.SerialNumber
                '
                xmlDoc.ChildNodes(0).Attributes.Append(xmlDoc.CreateAttribute("Thumbprint"))
                xmlDoc.ChildNodes(0).Attributes("Thumbprint").Value = signerCertificate.Thumbprint
                '
                xmlDoc.ChildNodes(0).InnerText = signerCertificate.GetRawCertDataString
                Certificate = xmlDoc.InnerXml
            End If
            ' The time is the one captured when signTime was created at the start of the run, not
            ' the time the signature finished.
            SignatureDate = signTime.SigningTime
            ErrorMsg = ""
        Else
            Signature = ""
            Certificate = ""
            SignatureDate = #1/1/1000#
            ErrorMsg = resultMsg
        End If
        ' Finished is set last, so a poller that sees it reads the final results.
        Finished = True
        signerCertificate = Nothing
    End Sub
    ''' <summary>
    ''' Statos da assinatura de dados
    ''' </summary>
    ''' <returns></returns>
    Public Function SignStatusMsg() As String Implements ISigner.SignStatusMsg
        ' The Sign* getters only expose private state and can be called while CAdES_SignAsync
        ' runs. StatusMsg shows progress; the other values describe this run only once
        ' SignFinished returns True.
        Return StatusMsg
    End Function
    ''' <summary>
    ''' Statos da assinatura de dados
    ''' </summary>
    ''' <returns></returns>
    Public Function SignFinished() As Boolean Implements ISigner.SignFinished
        Return Finished
    End Function
    ''' <summary>
    ''' Statos da assinatura de dados
    ''' </summary>
    ''' <returns></returns>
    Public Function SignSuccess() As Boolean Implements ISigner.SignSuccess
        Return Success
    End Function
    ''' <summary>
    ''' Statos da assinatura de dados
    ''' </summary>
    ''' <returns></returns>
    Public Function SignSignature() As String Implements ISigner.SignSignature
        Return Signature
    End Function
    ''' <summary>
    ''' Statos da assinatura de dados
    ''' </summary>
    ''' <returns></returns>
    Public Function SignCertificate() As String Implements ISigner.SignCertificate
        Return Certificate
    End Function
    ''' <summary>
    ''' Statos da assinatura de dados
    ''' </summary>
    ''' <returns></returns>
    Public Function SignDate() As Date Implements ISigner.SignDate
        Return SignatureDate
    End Function
    ''' <summary>
    ''' Statos da assinatura de dados
    ''' </summary>
    ''' <returns></returns>
    Public Function SignErrorMsg() As String Implements ISigner.SignErrorMsg
        Return ErrorMsg
    End Function
    ''' <summary>
    ''' Parses a policy definition from GetPoliciesList's XMLDefinition. For each root child named
    ''' Attribute, it builds a DER value from that child's subtree and adds it as a signed attribute
    ''' with the child's OID and Name; other child names are ignored. The root's HashAlg chooses the
    ''' digest for $CertificateHash macros, separate from the signing digest.
    ''' </summary>
    Private Sub CAdES_SetPolicy(Signer As CmsSigner, policyXML As String)
        Dim xmlDoc As New XmlDocument
        xmlDoc.InnerXml = policyXML
        Dim lc As Long
        Dim algOID As String, algName As String, hashAlg As String
        Dim asnWriter As AsnWriter
        If xmlDoc.ChildNodes(0).Attributes("HashAlg").Value Is Nothing Then
            hashAlg = ""
        Else
            hashAlg = xmlDoc.ChildNodes(0).Attributes("HashAlg").Value
        End If

        For lc = 0 To xmlDoc.ChildNodes(0).ChildNodes.Count - 1
            If xmlDoc.ChildNodes(0).ChildNodes(lc).Name = "Attribute" Then
                algOID = xmlDoc.ChildNodes(0).ChildNodes(lc).Attributes("OID").Value
                algName = xmlDoc.ChildNodes(0).ChildNodes(lc).Attributes("Name").Value
                ' A fresh writer per attribute keeps one attribute's encoding from running into
                ' the next.
                asnWriter = New AsnWriter(AsnEncodingRules.DER)
                ' The Attribute node itself matches no branch in ProcessNode, so only its children
                ' write output.
                CAdES_SetPolicy_ProcessNode(Signer, asnWriter, hashAlg, xmlDoc.ChildNodes(0).ChildNodes(lc))
                ' The attribute value is the DER built from the subtree, encoded before the writer
                ' is reset.
                Signer.SignedAttributes.Add(New AsnEncodedData(New Oid(algOID, algName), asnWriter.Encode))
                asnWriter.Reset()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Monta uma definição de política de assinatura a partir de uma estrutura XML
    ''' </summary>
    ''' <param name="Signer">Assinatura</param>
    ''' <param name="Writer">Estrutura ASN</param>
    ''' <param name="CurrentNode">Definição XML</param>
    Private Sub CAdES_SetPolicy_ProcessNode(Signer As CmsSigner, Writer As AsnWriter, hashAlg As String, CurrentNode As XmlNode)
        ' Recursively maps element names to AsnWriter calls. A Sequence is pushed before its
        ' children and popped after them, so XML nesting becomes DER nesting. For example
        ' <Sequence><OID Value="1.2.3"/><CharacterString Value="x"/></Sequence> becomes SEQUENCE {
        ' OBJECT IDENTIFIER, IA5String }. Unknown element names write nothing but are still
        ' descended into.
        Dim ctxEspecific As Integer
        Dim contextSpecific As Asn1Tag
        Select Case CurrentNode.Name
            Case "Sequence"
                ' A missing ContextSpecific attribute or 0 gives a plain SEQUENCE and n gives the
                ' tag [n]; Val returns 0 for non-numeric text, so "abc" also gives a plain
                ' SEQUENCE.
                If CurrentNode.Attributes("ContextSpecific") Is Nothing Then
                    ctxEspecific = 0
                Else
                    ctxEspecific = Val(CurrentNode.Attributes("ContextSpecific").Value)
                End If
                ' ctxEspecific and contextSpecific are locals of this recursion level, so the pop
                ' after the children uses the same tag as the push, which AsnWriter requires.
                If ctxEspecific = 0 Then
                    Writer.PushSequence()
                Else
                    contextSpecific = New Asn1Tag(TagClass.ContextSpecific, ctxEspecific, False)
                    Writer.PushSequence(contextSpecific)
                End If
            Case "OID"
                Writer.WriteObjectIdentifier(CurrentNode.Attributes("Value").Value)
            Case "OctetString"
                Dim macro As Boolean = False
                ' Macro="1" makes Value the name of a certificate property ($CertificateHash,
                ' $CertificateIssuer or $CertificateSerial); any other or missing Macro makes
                ' Value literal data converted by MyStringConversions.StringToByteArray.
                If CurrentNode.Attributes("Macro") IsNot Nothing Then macro = CurrentNode.Attributes("Macro").Value = "1"
                If macro Then
                    Writer.WriteOctetString(GetCertificateProperty(Signer.Certificate.RawData, CurrentNode.Attributes("Value").Value, hashAlg))
                Else
                    Writer.WriteOctetString(MyStringConversions.StringToByteArray(CurrentNode.Attributes("Value").Value))
                End If
            Case "CharacterString"
                ' Character strings are always written as IA5String, whatever their content.
                Writer.WriteCharacterString(UniversalTagNumber.IA5String, CurrentNode.Attributes("Value").Value)
            Case "EncodedValue"
                Dim macro As Boolean = False
                If CurrentNode.Attributes("Macro") IsNot Nothing Then macro = CurrentNode.Attributes("Macro").Value = "1"
                If macro Then
                    ' WriteEncodedValue copies bytes that are already a complete tag-length-value,
                    ' which suits $CertificateIssuer and $CertificateSerial because
                    ' GetCertificateProperty returns them with tag and length. The bare
                    ' $CertificateHash digest needs OctetString instead.
                    Writer.WriteEncodedValue(GetCertificateProperty(Signer.Certificate.RawData, CurrentNode.Attributes("Value").Value, hashAlg))
                Else
                    Writer.WriteEncodedValue(MyStringConversions.StringToByteArray(CurrentNode.Attributes("Value").Value))
                End If
        End Select
        ' Children are processed in document order, which sets field order in the DER. Whitespace
        ' text nodes match no branch and write nothing.
        For ln As Long = 0 To CurrentNode.ChildNodes.Count - 1
            CAdES_SetPolicy_ProcessNode(Signer, Writer, hashAlg, CurrentNode.ChildNodes(ln))
        Next
        If CurrentNode.Name = "Sequence" Then
            If ctxEspecific = 0 Then
                Writer.PopSequence()
            Else
                Writer.PopSequence(contextSpecific)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Retorna algumas propriedades do certificado
    ''' </summary>
    ''' <param name="certificateRawData">Conteúdo base do certificado</param>
    ''' <param name="propertyName">Nome da propriedade</param>
    ''' <returns></returns>
    Private Shared Function GetCertificateProperty(certificateRawData As Byte(), propertyName As String, hashAlg As String) As Byte()
        ' $CertificateHash is the digest of the whole DER certificate, using the policy's
        ' algorithm with SHA-256 as fallback. Issuer and serial come from walking tbsCertificate:
        ' skip the first element, read the serial, skip the signature algorithm, read the issuer,
        ' each kept as a full encoded element. The walk assumes the first element is the explicit
        ' version field, as in version 3 certificates. Any other name returns Nothing.
        If propertyName = "$CertificateHash" Then
            Return GetHashObj(hashAlg).ComputeHash(certificateRawData)
        End If
        Dim asnReader As New AsnReader(certificateRawData, AsnEncodingRules.DER)
        ' The first ReadSequence enters the outer Certificate sequence; the second returns a
        ' reader over tbsCertificate.
        Dim tbsCertificate As AsnReader = asnReader.ReadSequence().ReadSequence()
        tbsCertificate.ReadEncodedValue()
        Dim serialNumber() As Byte = tbsCertificate.ReadEncodedValue.ToArray
        tbsCertificate.ReadEncodedValue()
        Dim issuerData() As Byte = tbsCertificate.ReadEncodedValue.ToArray
        If propertyName = "$CertificateIssuer" Then Return issuerData
        If propertyName = "$CertificateSerial" Then Return serialNumber
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps a name to its SHA-2 digest OID case-insensitively, so "sha384" gives
    ''' 2.16.840.1.101.3.4.2.2; anything else, including "", gives the SHA-256 OID.
    ''' </summary>
    Private Shared Function GetHashOIDObj(hashAlg As String) As Oid
        Select Case LCase(hashAlg)
            Case LCase(HashAlgorithmName.SHA256.Name)
                Return New Oid("2.16.840.1.101.3.4.2.1", HashAlgorithmName.SHA256.Name)
            Case LCase(HashAlgorithmName.SHA384.Name)
                Return New Oid("2.16.840.1.101.3.4.2.2", HashAlgorithmName.SHA384.Name)
            Case LCase(HashAlgorithmName.SHA512.Name)
                Return New Oid("2.16.840.1.101.3.4.2.3", HashAlgorithmName.SHA512.Name)
            Case Else
                Return New Oid("2.16.840.1.101.3.4.2.1", HashAlgorithmName.SHA256.Name)
        End Select
    End Function
    ''' <summary>
    ''' Same name mapping and same SHA-256 fallback as GetHashOIDObj, returning the
    ''' HashAlgorithmName that the timestamp request needs.
    ''' </summary>
    Private Shared Function GetHashAlgorithmNameObj(hashAlg As String) As HashAlgorithmName
        Select Case LCase(hashAlg)
            Case LCase(HashAlgorithmName.SHA256.Name)
                Return HashAlgorithmName.SHA256
            Case LCase(HashAlgorithmName.SHA384.Name)
                Return HashAlgorithmName.SHA384
            Case LCase(HashAlgorithmName.SHA512.Name)
                Return HashAlgorithmName.SHA512
            Case Else
                Return HashAlgorithmName.SHA256
        End Select
    End Function
    ''' <summary>
    ''' Returns a new hash instance per call, with the same mapping and fallback as the two
    ''' functions above.
    ''' </summary>
    Private Shared Function GetHashObj(hashAlg As String) As HashAlgorithm
        Select Case LCase(hashAlg)
            Case LCase(HashAlgorithmName.SHA256.Name)
                Return SHA256.Create()
            Case LCase(HashAlgorithmName.SHA384.Name)
                Return SHA384.Create()
            Case LCase(HashAlgorithmName.SHA512.Name)
                Return SHA512.Create()
            Case Else
                Return SHA256.Create()
        End Select
    End Function
    ''' <summary>
    ''' Define uma conexão proxy, caso seja necessário
    ''' </summary>
    ''' <param name="Host">Host da conexão</param>
    ''' <param name="Port">Porta</param>
    ''' <param name="User">Usuário, caso não informado, será considerada a credencial do usuário atual.</param>
    ''' <param name="Pwd">Senha</param>
    Public Sub SetProxy(Host As String, Port As Integer, User As String, Pwd As String) Implements ISigner.SetProxy
        ' Values are only stored and take effect on the next timestamp request. When User is
        ' empty, CAdES_SetTimeStamp sets no credentials on the proxy.
        proxyHost = Host
        proxyPort = Port
        proxyUser = User
        proxyPwd = Pwd
    End Sub
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property StatusMsg As String
        Get
            ' These private properties are plain wrappers with no locking, so a read during an
            ' async run sees whatever value was last written.
            Return myStatusMsg
        End Get
        Set(value As String)
            myStatusMsg = value
        End Set
    End Property
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property Finished As Boolean
        Get
            Return myFinished
        End Get
        Set(value As Boolean)
            myFinished = value
        End Set
    End Property
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property Success As Boolean
        Get
            Return mySuccess
        End Get
        Set(value As Boolean)
            mySuccess = value
        End Set
    End Property
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property Signature As String
        Get
            Return mySignature
        End Get
        Set(value As String)
            mySignature = value
        End Set
    End Property
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property Certificate As String
        Get
            Return myCertificate
        End Get
        Set(value As String)
            myCertificate = value
        End Set
    End Property
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property SignatureDate As Date
        Get
            Return mySignatureDate
        End Get
        Set(value As Date)
            mySignatureDate = value
        End Set
    End Property
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property ErrorMsg As String
        Get
            Return myErrorMsg
        End Get
        Set(value As String)
            myErrorMsg = value
        End Set
    End Property
    ''' <summary>
    ''' Conferir uma assinatura
    ''' </summary>
    ''' <param name="bytesData">Conteudo que deve ser validado</param>
    ''' <param name="signature">String com a assinatura em Base64</param>
    ''' <param name="certificate">String com o certificado em Base64</param>
    ''' <param name="signInfo">String XML com as informações da assinatura.</param>
    ''' <returns></returns>
    Public Function CAdES_CheckSignature(ByRef bytesData As Byte(), ByRef signature As String, ByRef certificate As String, ByRef signInfo As String) As Boolean Implements ISigner.CAdES_CheckSignature
        ' Verifies a Base64 CMS and reports each signer as <Signature Signer Issuer NotBefore
        ' NotAfter Date ... Status="1"> with Timestamp and CertificatesChain children under a
        ' Signatures root. Returns True when every signature value checks out, even if a chain is
        ' reported invalid. Any exception returns False with an error node.
        Dim csSigned As SignedCms
        Dim iSigner As Integer, iAttrib As Integer, iValue As Integer
        Dim signTime As Date
        Dim chainInfo As String = "", certificateDate As Date
        Dim xmlDoc As XmlDocument, xmlNode As XmlNode
        Dim xmlAtt As XmlAttribute
        '
        xmlDoc = New XmlDocument
        xmlDoc.AppendChild(xmlDoc.CreateElement("Signatures"))
        Try
            signInfo = ""
            csSigned = New SignedCms
            csSigned.Decode(Convert.FromBase64String(signature))
            ' Empty content means a detached signature. The CMS is rebuilt over the caller's
            ' bytesData and decoded again so verification hashes the supplied content; for an
            ' attached signature bytesData is ignored.
            If csSigned.ContentInfo.Content.Length = 0 Then
                csSigned = Nothing
                csSigned = New SignedCms(New ContentInfo(New Oid("1.2.840.113549.1.7.1"), bytesData), True)
                csSigned.Decode(Convert.FromBase64String(signature))
            End If
            ' A certificate supplied separately, as for signatures made without one, is added only
            ' when the CMS does not already hold that thumbprint.
            If certificate <> "" Then
                Dim x509 As New X509Certificate2(MyStringConversions.StringToByteArray(certificate))
                If csSigned.Certificates.Find(X509FindType.FindByThumbprint, x509.Thumbprint, False).Count = 0 Then
                    csSigned.AddCertificate(x509)
                End If
            End If
            ' True checks only the signature values; trust in the signer certificate is judged
            ' later by CheckCertificateChain and reported in the chain XML rather than failing the
            ' call.
            csSigned.CheckSignature(True)
            For iSigner = 0 To csSigned.SignerInfos.Count - 1
                xmlNode = xmlDoc.CreateElement("Signature")
                signTime = #1/1/1000#
                ' Looks for the signing-time attribute (1.2.840.113549.1.9.5) and stops at the
                ' first value found, converted to local time. Without one, signTime keeps the
                ' #1/1/1000# sentinel.
                For iAttrib = 0 To csSigned.SignerInfos(iSigner).SignedAttributes.Count - 1
                    If csSigned.SignerInfos(iSigner).SignedAttributes(iAttrib).Oid.Value = "1.2.840.113549.1.9.5" Then
                        For iValue = 0 To csSigned.SignerInfos(iSigner).SignedAttributes(iAttrib).Values.Count - 1
                            If csSigned.SignerInfos(iSigner).SignedAttributes(iAttrib).Values(iValue).Oid.Value = "1.2.840.113549.1.9.5" Then
                                signTime = New System.Security.Cryptography.Pkcs.Pkcs9SigningTime(csSigned.SignerInfos(iSigner).SignedAttributes(iAttrib).Values(iValue).RawData).SigningTime.ToLocalTime
                                Exit For
                            End If
                        Next
                    End If
                    If signTime <> #1/1/1000# Then
                        Exit For
                    End If
                Next
                xmlAtt = xmlDoc.CreateAttribute("Signer")
                xmlAtt.Value = csSigned.SignerInfos(iSigner).Certificate.GetNameInfo(X509NameType.SimpleName, False)
                xmlNode.Attributes.Append(xmlAtt)
                xmlAtt = xmlDoc.CreateAttribute("Issuer")
                xmlAtt.Value = csSigned.SignerInfos(iSigner).Certificate.GetNameInfo(X509NameType.SimpleName, True)
                xmlNode.Attributes.Append(xmlAtt)
                xmlAtt = xmlDoc.CreateAttribute("NotBefore")
                xmlAtt.Value = Format(csSigned.SignerInfos(iSigner).Certificate.NotBefore.ToLocalTime, "General Date")
                xmlNode.Attributes.Append(xmlAtt)
                xmlAtt = xmlDoc.CreateAttribute("NotAfter")
                xmlAtt.Value = Format(csSigned.SignerInfos(iSigner).Certificate.NotAfter.ToLocalTime, "General Date")
                xmlNode.Attributes.Append(xmlAtt)
                xmlAtt = xmlDoc.CreateAttribute("Date")
                xmlAtt.Value = String.Format(signTime, "General Date")
                xmlNode.Attributes.Append(xmlAtt)
                SetCertificateSubjectAlternativeData(csSigned.SignerInfos(iSigner).Certificate, xmlDoc, xmlNode)
                xmlAtt = xmlDoc.CreateAttribute("Status")
                xmlAtt.Value = "1"
                xmlNode.Attributes.Append(xmlAtt)
                Dim timestampInfo As String = CAdES_GetTimestampInfoXML(csSigned.SignerInfos(iSigner))
                ' Setting InnerXml replaces the node's children with the Timestamp element.
                ' SetCertificateSubjectAlternativeData adds only attributes, so nothing is lost.
                xmlNode.InnerXml = timestampInfo
                ' The chain is checked as of the token time when its Date parses, else as of the
                ' signing time; with neither, the sentinel makes CheckCertificateChain use the
                ' current time. So a certificate expired today but valid at the stamped moment can
                ' still build.
                certificateDate = signTime
                If xmlNode.ChildNodes(0).Attributes("Date") IsNot Nothing AndAlso IsDate(xmlNode.ChildNodes(0).Attributes("Date").Value) Then
                    certificateDate = xmlNode.ChildNodes(0).Attributes("Date").Value
                End If
                CheckCertificateChain(csSigned.SignerInfos(iSigner).Certificate, chainInfo, certificateDate)
                ' The placeholder is swapped for a fragment parsed from chainInfo, turning the
                ' CertificatesChain string into real nodes of this document.
                If chainInfo <> "" Then
                    Dim node As XmlElement = xmlDoc.CreateElement("CertificatesChain")
                    xmlNode.AppendChild(node)
                    Dim documentFragment As XmlDocumentFragment = xmlDoc.CreateDocumentFragment()
                    documentFragment.InnerXml = chainInfo
                    xmlNode.ReplaceChild(documentFragment, node)
                End If
                xmlDoc.ChildNodes(0).AppendChild(xmlNode)
            Next iSigner
            signInfo = xmlDoc.InnerXml
            Return True
        Catch ex As Exception
            ' The error node is appended after any signers already written, so signInfo can list
            ' earlier signers followed by a Status 0 entry.
            xmlNode = xmlDoc.CreateElement("Signature")
            xmlAtt = xmlDoc.CreateAttribute("Status")
            xmlAtt.Value = "0"
            xmlNode.Attributes.Append(xmlAtt)
            xmlAtt = xmlDoc.CreateAttribute("Error")
            xmlAtt.Value = ex.Message
            xmlNode.Attributes.Append(xmlAtt)
            xmlDoc.ChildNodes(0).AppendChild(xmlNode)
            signInfo = xmlDoc.InnerXml

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adicionar informações do assinante alternativo
    ''' </summary>
    ''' <param name="Certificate">Certificado digital</param>
    ''' <param name="xmlDoc">Documento onde os dados serão incluidos</param>
    ''' <param name="userNode">Nó com as incluídos</param>
    Private Shared Sub SetCertificateSubjectAlternativeData(ByRef Certificate As X509Certificate2, ByRef xmlDoc As XmlDocument, ByRef userNode As XmlNode)
        Dim indexExtension As Integer
        Dim userMail As String = ""
        Dim userBirthDate As String = ""
        Dim userDocument As String = ""
        Dim userAssociationID As String = ""
        Dim userAssociationState As String = ""
        Dim userSpecialty As String = ""
        Dim userData As String = ""
        Dim nameIndex As Long
        Dim xmlDocExtension As XmlDocument = Nothing
        Dim xmlAtt As XmlAttribute
        '
        Try
            For indexExtension = 0 To Certificate.Extensions.Count - 1
                If Certificate.Extensions(indexExtension).Oid.Value = "2.5.29.17" Then
                    ' The extension becomes DER > Sequence (the name list) > one node per name.
                    ' ProcessDERTag labels a primitive [1] name IA5String, and labels a
                    ' constructed [0] name ContextSpecific with an OID child followed by a
                    ' ContextSpecific child that holds the value.
                    GetDERXML(Certificate.Extensions(indexExtension).RawData, AsnEncodingRules.DER, xmlDocExtension)
                    ' The email is the first name if it is an IA5String node, else the first
                    ' IA5String child anywhere in the list.
                    If xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(0).Name = "IA5String" Then
                        userMail = xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(0).InnerText
                    ElseIf xmlDocExtension.ChildNodes(0).ChildNodes(0)("IA5String") IsNot Nothing Then
                        userMail = xmlDocExtension.ChildNodes(0).ChildNodes(0)("IA5String").InnerText
                    End If
                    For nameIndex = 0 To xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes.Count - 1
                        ' For these names, ChildNodes(0) is the OID and
                        ' ChildNodes(1).ChildNodes(0) is the value. OctetString values were
                        ' Base64-encoded by ProcessDERTag and are decoded back to ASCII below.
                        If xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(0).InnerText = "2.16.76.1.3.1" Then
                            userData = xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).InnerText
                            If xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).Name = [Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.OctetString) Then
                                userData = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(userData))
                            End If
                            If userData <> "" Then
                                ' The value is read as an 8-character ddmmyyyy date followed by an
                                ' 11-character document: "15071980..." gives DateSerial(1980, 7,
                                ' 15), and the document is characters 9 to 19. The Date is stored
                                ' back into a String, so it takes the current culture's format.
                                userBirthDate = Left(userData, 8)
                                userBirthDate = DateSerial(Right(userBirthDate, 4), Mid(userBirthDate, 3, 2), Left(userBirthDate, 2))
                                userDocument = Mid(userData, 9, 11)
                            End If
                        ElseIf xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(0).InnerText = "2.16.76.1.4.2.2.1" Then
                            userAssociationID = xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).InnerText
                            If xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).Name = [Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.OctetString) Then
                                userAssociationID = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(userAssociationID))
                            End If
                        ElseIf xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(0).InnerText = "2.16.76.1.4.2.2.2" Then
                            userAssociationState = xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).InnerText
                            If xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).Name = [Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.OctetString) Then
                                userAssociationState = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(userAssociationState))
                            End If
                        ElseIf xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(0).InnerText = "2.16.76.1.4.2.2.3" Then
                            userSpecialty = xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).InnerText
                            If xmlDocExtension.ChildNodes(0).ChildNodes(0).ChildNodes(nameIndex).ChildNodes(1).ChildNodes(0).Name = [Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.OctetString) Then
                                userSpecialty = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(userSpecialty))
                            End If
                        End If
                    Next
                    ' Only the first subject alternative name extension is read.
                    Exit For
                End If
            Next indexExtension
            ' Attributes are appended only after all parsing succeeds, so an exception during
            ' parsing leaves userNode without any of them.
            If userMail <> "" Then
                xmlAtt = xmlDoc.CreateAttribute("Email")
                xmlAtt.Value = userMail
                userNode.Attributes.Append(xmlAtt)
            End If
            If userBirthDate <> "" Then
                xmlAtt = xmlDoc.CreateAttribute("Birthdate")
                xmlAtt.Value = Format(userBirthDate, "Short Date")
                userNode.Attributes.Append(xmlAtt)
            End If
            If userDocument <> "" Then
                xmlAtt = xmlDoc.CreateAttribute("Document")
                ' Val drops leading zeros and the format pads them back with punctuation:
                ' "01234567890" becomes 1234567890, then "012.345.678-90".
                xmlAtt.Value = Format(Val(userDocument), "000"".""###"".""###""-""##")
                userNode.Attributes.Append(xmlAtt)
            End If
            If userAssociationID <> "" Then
                xmlAtt = xmlDoc.CreateAttribute("Association")
                ' The association name is the fixed text "CRM" whenever an association ID was
                ' found.
                xmlAtt.Value = "CRM"
                userNode.Attributes.Append(xmlAtt)
                xmlAtt = xmlDoc.CreateAttribute("AssociationID")
                xmlAtt.Value = userAssociationID
                userNode.Attributes.Append(xmlAtt)
            End If
            If userAssociationState <> "" Then
                xmlAtt = xmlDoc.CreateAttribute("AssociationState")
                xmlAtt.Value = userAssociationState
                userNode.Attributes.Append(xmlAtt)
            End If
            If userSpecialty <> "" Then
                xmlAtt = xmlDoc.CreateAttribute("Specialty")
                xmlAtt.Value = userSpecialty
                userNode.Attributes.Append(xmlAtt)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Monta uma representação XML do conteúdo
    ''' </summary>
    ''' <param name="rawData">Conteúdo binário</param>
    ''' <param name="encoding">Conexto do estrutura Asn (Identificar pelo caracter +- no editor hexDump)</param>
    ''' <param name="xmlDoc">Documento que recebe o conteúdo convertido.</param>
    Private Shared Sub GetDERXML(rawData As Byte(), encoding As AsnEncodingRules, ByRef xmlDoc As XmlDocument)
        ' Always replaces the caller's xmlDoc with a new document rooted at DER and appends one
        ' node per top-level element. The outer reader always uses DER; only nested readers use
        ' the encoding argument.
        xmlDoc = New XmlDocument
        xmlDoc.AppendChild(xmlDoc.CreateElement("DER"))
        Dim asnReader As New AsnReader(rawData, AsnEncodingRules.DER)
        While asnReader.HasData
            ProcessDERTag(asnReader, encoding, xmlDoc, xmlDoc.ChildNodes(0))
        End While
    End Sub
    ''' <summary>
    ''' Percorre uma estrutura de conteúdo Asn1
    ''' </summary>
    ''' <param name="asnReader">Leitor ANS1 com o conteúdo DER</param>
    ''' <param name="encoding">Contexto da codificação</param>
    ''' <param name="xmlDoc">Documento XML que recebe a estrutura lida</param>
    ''' <param name="parentNode">Nó de ligação a estrutura.</param>
    Private Shared Sub ProcessDERTag(asnReader As AsnReader, encoding As AsnEncodingRules, xmlDoc As XmlDocument, parentNode As XmlNode)
        ' Turns one ASN.1 element into an XML node under parentNode and advances the reader past
        ' it.
        Dim asnTag As Asn1Tag, newParentNode As XmlNode, newValueNode As XmlNode, xmlData As String, nodeName As String
        Dim asnValue As String = ""
        '
        asnTag = asnReader.PeekTag()
        Try
            ' Constructed elements are named after their universal tag, such as Sequence, or after
            ' their tag class, such as ContextSpecific. The content is copied before
            ' ReadEncodedValue moves the reader on, then parsed by its own reader.
            If asnTag.IsConstructed Then
                If asnTag.TagClass = TagClass.Universal Then
                    nodeName = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                Else
                    nodeName = [Enum].GetName(Of TagClass)(asnTag.TagClass)
                End If
                newParentNode = xmlDoc.CreateElement(nodeName)
                Dim currentValue As Byte() = asnReader.PeekContentBytes.ToArray
                asnReader.ReadEncodedValue()
                Dim newReader As New AsnReader(currentValue, encoding)
                While newReader.HasData
                    ProcessDERTag(newReader, encoding, xmlDoc, newParentNode)
                End While
                ' The node is attached after its children, so the parent receives the complete
                ' subtree.
                parentNode.AppendChild(newParentNode)
            Else
                Try
                    If asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.PrintableString Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        xmlData = asnReader.ReadCharacterString(asnTag.TagValue, asnTag)
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.ObjectIdentifier Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        xmlData = asnReader.ReadObjectIdentifier(asnTag)
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.Boolean Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        xmlData = asnReader.ReadBoolean(asnTag).ToString
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.Integer Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        Dim numValue As System.Numerics.BigInteger = asnReader.ReadInteger()
                        ' Integers become lowercase hex, and BigInteger adds a leading 0 when the
                        ' top bit is set: 255 gives "0ff", 16 gives "10".
                        xmlData = numValue.ToString("x")
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.OctetString Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        ' Octet strings are stored as Base64 text so binary data fits in XML;
                        ' SetCertificateSubjectAlternativeData decodes them back.
                        xmlData = Convert.ToBase64String(asnReader.ReadOctetString(asnTag))
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.Null Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        asnReader.ReadNull(asnTag)
                        xmlData = ""
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.UTF8String Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        xmlData = asnReader.ReadCharacterString(UniversalTagNumber.UTF8String, asnTag)
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.GeneralizedTime Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        xmlData = asnReader.ReadGeneralizedTime(asnTag).ToString
                    ElseIf asnTag.TagClass = TagClass.Universal And asnTag.TagValue = UniversalTagNumber.IA5String Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), asnTag.TagValue)
                        xmlData = asnReader.ReadCharacterString(UniversalTagNumber.IA5String, asnTag)
                    ElseIf asnTag.TagClass = TagClass.ContextSpecific And asnTag.TagValue = 0 Then
                        ' A primitive context [0] element is labelled IA5String with placeholder
                        ' text and its content skipped, while context [1] below is read as real
                        ' IA5String text.
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.IA5String)
                        xmlData = "---x---"
                        asnReader.ReadEncodedValue()
                    ElseIf asnTag.TagClass = TagClass.ContextSpecific And asnTag.TagValue = 1 Then
                        asnValue = [Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.IA5String)
                        xmlData = asnReader.ReadCharacterString(UniversalTagNumber.IA5String, asnTag)
                    Else
                        ' Any other primitive type is skipped, leaving a node named Undefined with
                        ' placeholder text.
                        asnReader.ReadEncodedValue()
                        asnValue = "Undefined"
                        xmlData = "---undefined-type---"
                    End If
                Catch ex As Exception
                    If asnValue = "" Then asnValue = "Undefined"
                    xmlData = "---read-error---"
                    ' A failed read leaves the reader on the element, so it is skipped here.
                    asnReader.ReadEncodedValue()
                End Try
                If asnValue <> "" Then
                    newValueNode = xmlDoc.CreateElement(asnValue)
                    newValueNode.InnerText = xmlData
                    parentNode.AppendChild(newValueNode)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Retorna em XML as informações do carimbo de tempo da assinatura
    ''' </summary>
    ''' <param name="sourceSignerInfo"></param>
    ''' <returns></returns>
    Private Shared Function CAdES_GetTimestampInfoXML(sourceSignerInfo As SignerInfo) As String
        ' Returns <Timestamp Status Signer Issuer Date/>: Status 1 when a token was found and
        ' verified, 0 when a token exists but decoding or checking failed, -1 when the signer has
        ' no token.
        Dim hasTimestamp As Boolean = False
        Dim grantedTimestamp As Boolean
        Dim xmlDoc As New XmlDocument
        Dim xno = xmlDoc.AppendChild(xmlDoc.CreateElement("Timestamp"))
        Dim xma As XmlAttribute
        Try
            For ni As Long = 0 To sourceSignerInfo.UnsignedAttributes.Count - 1
                ' This is the id-aa-timeStampToken OID that CAdES_SetTimeStamp uses when it adds
                ' the token.
                If sourceSignerInfo.UnsignedAttributes(ni).Oid.Value = "1.2.840.113549.1.9.16.2.14" Then
                    hasTimestamp = True
                    Dim csSigned As New SignedCms()
                    For nj As Long = 0 To sourceSignerInfo.UnsignedAttributes(ni).Values.Count - 1
                        If sourceSignerInfo.UnsignedAttributes(ni).Values(nj).Oid.Value = "1.2.840.113549.1.9.16.2.14" Then
                            csSigned.Decode(sourceSignerInfo.UnsignedAttributes(ni).Values(nj).RawData)
                            Exit For
                        End If
                    Next
                    ' True checks only the token's signature value; the timestamp authority's
                    ' certificate chain is not validated here.
                    csSigned.CheckSignature(True)
                    ' The token's message imprint must be the hash of this signer's signature value;
                    ' a token taken from another signature fails the same way.
                    Dim tokenInfo As Rfc3161TimestampTokenInfo = Nothing
                    If Not Rfc3161TimestampTokenInfo.TryDecode(csSigned.ContentInfo.Content, tokenInfo, Nothing) OrElse
                        Not tokenInfo.GetMessageHash().ToArray().SequenceEqual(CryptographicOperations.HashData(HashAlgorithmName.FromOid(tokenInfo.HashAlgorithmId.Value), sourceSignerInfo.GetSignature())) Then
                        Throw New CryptographicException("O carimbo de tempo não corresponde à assinatura.")
                    End If
                    ' A token without signer infos leaves grantedTimestamp False and the search
                    ' continues, which ends in Status 0.
                    If csSigned.SignerInfos.Count > 0 Then
                        xma = xmlDoc.CreateAttribute("Signer")
                        xma.Value = csSigned.SignerInfos(0).Certificate.GetNameInfo(X509NameType.SimpleName, False)
                        xno.Attributes.Append(xma)
                        xma = xmlDoc.CreateAttribute("Issuer")
                        xma.Value = csSigned.SignerInfos(0).Certificate.GetNameInfo(X509NameType.SimpleName, True)
                        xno.Attributes.Append(xma)
                        Dim xmd As XmlDocument = Nothing
                        ' The token content is parsed into XML, and the GeneralizedTime that is a
                        ' direct child of its top-level sequence is taken as the stamp time.
                        GetDERXML(csSigned.ContentInfo.Content, AsnEncodingRules.DER, xmd)
                        Dim xeTimestamp As XmlElement = xmd.ChildNodes(0).ChildNodes(0)([Enum].GetName(GetType(UniversalTagNumber), UniversalTagNumber.GeneralizedTime))
                        If xeTimestamp IsNot Nothing AndAlso IsDate(xeTimestamp.InnerText) Then
                            xma = xmlDoc.CreateAttribute("Date")
                            xma.Value = String.Format(CDate(xeTimestamp.InnerText).ToLocalTime, "General Date")
                            xno.Attributes.Append(xma)
                        End If
                        ' The first verified token ends the search.
                        grantedTimestamp = True
                        Exit For
                    End If
                End If
            Next ni
        Catch ex As Exception
            ' Any failure, such as decoding, signature or imprint mismatch, gives Status 0,
            ' because hasTimestamp is already True.
            grantedTimestamp = False
        End Try
        xma = xmlDoc.CreateAttribute("Status")
        If hasTimestamp Then
            If grantedTimestamp Then
                xma.Value = 1
            Else
                xma.Value = 0
            End If
        Else
            xma.Value = -1
        End If
        xno.Attributes.Append(xma)
        '
        Return xmlDoc.InnerXml
    End Function
    ''' <summary>
    ''' Criar um arquivo zip com as informações de assinatura
    ''' </summary>
    ''' <param name="zipFileName">Nome do arquivo zip</param>
    ''' <param name="contentFileName">Nome do arquivo com o conteúdo</param>
    ''' <param name="pwd">Senha</param>
    ''' <param name="bytesData">Conteúdo</param>
    ''' <param name="signature">String com a assinatura em Base64</param>
    ''' <param name="certificate">String com o certificado em Base64</param>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Sub CAdES_Export(zipFileName As String, contentFileName As String, pwd As String, ByRef bytesData As Byte(), signature As String, ByRef certificate As String) Implements ISigner.CAdES_Export
        ' Checks the inputs and throws with a message on the first bad one. It then merges the
        ' separate certificate into the CMS when needed and writes a zip with two AES-256 entries:
        ' the content under contentFileName and the signature under the same name plus ".p7s".
        Dim signedPackage As SignedCms, newCertificate As X509Certificate2
        '
        If Trim(zipFileName) = "" Then
            Throw New Exception("O arquivo de destino deve ser informado.")
        End If
        If Trim(contentFileName) = "" Then
            Throw New Exception("O nome do arquivo com o conteúdo deve ser informado.")
        End If
        ' The lookaheads require a digit, an uppercase letter, a lowercase letter and a
        ' non-alphanumeric character, and .{8,} requires at least eight characters. "Abcdef1!"
        ' passes; "abcdef1!" fails for lack of an uppercase letter.
        If Not System.Text.RegularExpressions.Regex.IsMatch(pwd, "(?=.*[0-9])(?=.*[A-Z])(?=.*[a-z])(?=.*[^A-Za-z0-9]).{8,}$") Then
            Throw New Exception("A senha deve ter pelo menos 8 caracteres, incluindo letras maiúsculas e minúsculas, números e caracteres especiais.")
        End If
        If bytesData Is Nothing OrElse bytesData.Length = 0 Then
            Throw New Exception("O conteúdo informado está vazio.")
        End If
        If Trim(signature) = "" Then
            Throw New Exception("A assinatura informada está vazia.")
        End If
        ' The certificate is added and the signature re-encoded only when the CMS lacks that
        ' thumbprint; the ByRef certificate argument itself is left unchanged.
        If Trim(certificate) <> "" Then
            signedPackage = New SignedCms
            signedPackage.Decode(Convert.FromBase64String(signature))
            newCertificate = New X509Certificate2(MyStringConversions.StringToByteArray(certificate))
            If signedPackage.Certificates.Find(X509FindType.FindByThumbprint, newCertificate.Thumbprint, False).Count = 0 Then
                signedPackage.AddCertificate(newCertificate)
                signature = Convert.ToBase64String(signedPackage.Encode)
            End If
        End If
        On Error Resume Next
        ' Deletes any existing target file first; the error handler lets a missing file pass
        ' without an exception.
        Kill(zipFileName)
        On Error GoTo 0
        Using zipfile As New Ionic.Zip.ZipFile(zipFileName, System.Text.Encoding.UTF8)
#Disable Warning IDE0071, BC42016, BC42024
            ' Clears any entries so the archive ends up holding only the two added below.
            If zipfile.Entries.Count > 0 Then
                zipfile.RemoveEntries(zipfile.Entries)
            End If
#Enable Warning IDE0071, BC42016, BC42024
            ' DotNetZip applies Password and Encryption to entries added after they are set, so both
            ' are set before each AddEntry.
            zipfile.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256
            zipfile.Password = pwd
            zipfile.AddEntry(contentFileName, bytesData)
            zipfile.Password = pwd
            zipfile.AddEntry(contentFileName & ".p7s", Convert.FromBase64String(signature))
            ' Zip64 extensions are written only when an entry's size requires them.
            zipfile.UseZip64WhenSaving = Ionic.Zip.Zip64Option.AsNecessary
            zipfile.Save(zipFileName)
        End Using
    End Sub
    ''' <summary>
    ''' Transformação canônica exclusiva (Exclusive Canonicalization 1.0) conforme definido em
    ''' https://www.w3.org/TR/xml-exc-c14n/
    ''' A definição das transformações é usada para canonicalizar, para métodos de digestão e assinatura.
    ''' </summary>
    ''' <param name="Data">O documento a ser transformado, incluindo o nó raiz do documento, é recuperado em formato XML pela primeira vez
    ''' e rearranjado canonicamente com instruções de processamento, comentários e caracteres de espaço em branco fora do
    ''' nó raiz do documento. Finalmente o documento é gravado usando codificação UTF-8.</param>
    ''' <returns></returns>
    Public Function XTransform(ByRef Data As String) As Byte() Implements ISigner.XTransform
        ' Applies exclusive XML canonicalization without comments (the False argument) and returns
        ' the UTF-8 bytes; XHash hashes this output.
        Try
            Dim xmlDoc As New XmlDocument
            ' Insignificant whitespace is dropped on load, so "<a>\n <b/>\n</a>" and "<a><b/></a>"
            ' produce the same canonical bytes.
            xmlDoc.PreserveWhitespace = False
            xmlDoc.InnerXml = Data
            Dim transform = New Security.Cryptography.Xml.XmlDsigExcC14NTransform(False)
            transform.LoadInput(xmlDoc)
            ' The Stream the transform returns is read as a MemoryStream so its whole buffer can
            ' be copied out.
            Return CType(transform.GetOutput(GetType(Stream)), MemoryStream).ToArray
        Catch ex As Exception
            ' Any parse or transform error is rethrown with its message appended; the original
            ' exception is not kept as the inner one.
            Throw New Exception("Valor inválido." & vbNewLine & "Erro: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Retorna a TRIAGEM de uma transformação canônica exclusiva.
    ''' (Exclusive Canonicalization 1.0) conforme definido em
    ''' https://www.w3.org/TR/xml-exc-c14n/
    ''' A definição das transformações é usada para canonicalizar, para métodos de digestão e assinatura.
    ''' </summary>
    ''' <param name="Data">O documento a ser transformado, incluindo o nó raiz do documento, é recuperado em formato XML pela primeira vez
    ''' e rearranjado canonicamente com instruções de processamento, comentários e caracteres de espaço em branco fora do
    ''' nó raiz do documento. Finalmente o documento é gravado usando codificação UTF-8.</param>
    ''' <returns></returns>
    Public Function XHash(ByRef Data As String) As String Implements ISigner.XHash
        Try
            ' MD5 produces 16 bytes, so the result is always a 24-character Base64 string ending
            ' in "==".
            Return Convert.ToBase64String(MD5.HashData(XTransform(Data)))
        Catch ex As Exception
            Throw New Exception("Valor inválido." & vbNewLine & "Erro: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Informa o nome físico do arquivo.
    ''' </summary>
    ''' <returns></returns>
    Public Function FileName() As String Implements ISigner.FileName
        ' This directory is also where GetPoliciesList looks for the default Policies.xml.
        Return Reflection.Assembly.GetExecutingAssembly.Location
    End Function
    ''' <summary>
    ''' Retora um relatório das informações da cadeia de certificados digitais.
    ''' </summary>
    ''' <param name="certThumbprint">Thumbprint do certificado digital.</param>
    ''' <param name="verificationDate">Data de verificação, caso seja necessário validar um certificado expirado, com o carimbo de data.</param>
    ''' <returns></returns>
    Public Function GetChainInfo(certThumbprint As String, Optional ByRef verificationDate As Date = #1/1/1000#) As String
        ' Produces a plain-text report rather than XML, using the unfiltered lookup so expired
        ' certificates can be inspected. Revocation is checked online for the whole chain with a
        ' one-minute retrieval timeout, and the sentinel date keeps the default verification time.
        Dim chainInfo As String
        Try
            Dim chain As New X509Chain
            Dim chainCertificate = GetCertificate(certThumbprint, True)
            chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
            chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
            chain.ChainPolicy.UrlRetrievalTimeout = New TimeSpan(0, 1, 0)
            If verificationDate <> #1/1/1000# Then
                chain.ChainPolicy.VerificationTime = verificationDate
            End If
            ' The Boolean result of Build is concatenated as True or False.
            chainInfo = "Build: " & chain.Build(chainCertificate) & vbNewLine & vbNewLine
            chainInfo &= "Chain Information" + vbNewLine
            chainInfo += "Chain revocation flag: {0} " & chain.ChainPolicy.RevocationFlag & vbNewLine
            chainInfo += "Chain revocation mode: {0} " & chain.ChainPolicy.RevocationMode & vbNewLine
            chainInfo += "Chain verification flag: {0} " & chain.ChainPolicy.VerificationFlags & vbNewLine
            chainInfo += "Chain verification time: {0} " & chain.ChainPolicy.VerificationTime & vbNewLine
            chainInfo += "Chain status length: {0} " & chain.ChainStatus.Length & vbNewLine
            chainInfo += "Chain application policy count: {0} " & chain.ChainPolicy.ApplicationPolicy.Count & vbNewLine
            chainInfo += "Chain certificate policy count: {0} {1}" & chain.ChainPolicy.CertificatePolicy.Count & vbNewLine & vbNewLine
            chainInfo &= "Chain Element Information"
            chainInfo += "Number of chain elements: {0} " & chain.ChainElements.Count & vbNewLine
            chainInfo += "Chain elements synchronized? {0} {1} " & chain.ChainElements.IsSynchronized & vbNewLine
            If chain.ChainStatus.Length > 0 Then
                chainInfo += "Chain status:" & vbNewLine
                Dim index As Integer
                For index = 0 To chain.ChainStatus.Length - 1
                    chainInfo += vbTab & chain.ChainStatus(index).Status & " - " + chain.ChainStatus(index).StatusInformation & vbNewLine
                Next index
            End If
            Dim element As X509ChainElement
            Dim ln As Integer
            ' Elements are listed from the last one, toward the root, down to index 0, the
            ' certificate itself.
            For ln = chain.ChainElements.Count - 1 To 0 Step -1
                element = chain.ChainElements(ln)
                chainInfo += vbNewLine
                chainInfo += element.Certificate.GetNameInfo(X509NameType.SimpleName, False) & " [" & element.Certificate.GetNameInfo(X509NameType.SimpleName, True) & "]" & vbNewLine
                chainInfo += "Element signer name: {0} " & element.Certificate.SubjectName.Name & vbNewLine
                chainInfo += "Element issuer name: {0} " & element.Certificate.Issuer & vbNewLine
                chainInfo += "Element certificate valid until: {0} " & element.Certificate.NotAfter & vbNewLine
                chainInfo += "Element certificate is valid: {0} " & element.Certificate.Verify() & vbNewLine
                chainInfo += "Element error status length: {0} " & element.ChainElementStatus.Length & vbNewLine
                chainInfo += "Element information: {0} " & element.Information & vbNewLine
                chainInfo += "Number of element extensions: {0}{1} " & element.Certificate.Extensions.Count & vbNewLine
                If element.ChainElementStatus.Length > 0 Then
                    chainInfo += "Chain Element status:" + vbNewLine
                    Dim index As Long
                    For index = 0 To element.ChainElementStatus.Length - 1
                        chainInfo += vbTab & element.ChainElementStatus(index).Status & " - " & element.ChainElementStatus(index).StatusInformation + vbNewLine
                    Next index
                End If
            Next ln
        Catch ex As Exception
            ' On any failure, such as a thumbprint that matches nothing, the report becomes the
            ' HResult and message.
            chainInfo = ex.HResult & " - " & ex.Message
        End Try
        Return chainInfo
    End Function
    ''' <summary>
    ''' Tenta construir um caminho entre o certificado do assinante e um certificado raiz.
    ''' </summary>
    ''' <param name="certificate">Certificado verificado</param>
    ''' <param name="chainInfo">Informações da cadeia de certificados digitais</param>
    ''' <returns></returns>
    Public Function CheckCertificateChain(ByRef certificate As X509Certificate2, ByRef chainInfo As String, Optional verificationDate As Date = #1/1/1000#) As Boolean Implements ISigner.CheckCertificateChain
        ' Uses the same chain policy as GetChainInfo and returns Build's result. chainInfo becomes
        ' <CertificatesChain Status="1|0"> with one Certificate per element, root first, each
        ' holding Error children with Code and Message; CAdES_Sign and CAdES_CheckSignature read
        ' this shape. An exception returns False with chainInfo "".
        Dim isValid As Boolean
        Dim xmlDoc As XmlDocument
        Try
            '
            Dim chain As New X509Chain
            chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
            chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
            chain.ChainPolicy.UrlRetrievalTimeout = New TimeSpan(0, 1, 0)
            If verificationDate <> #1/1/1000# Then
                chain.ChainPolicy.VerificationTime = verificationDate
            End If
            isValid = chain.Build(certificate)
            xmlDoc = New XmlDocument
            xmlDoc.AppendChild(xmlDoc.CreateElement("CertificatesChain"))
            Dim xma As XmlAttribute, xno As XmlNode
            Dim element As X509ChainElement
            xma = xmlDoc.CreateAttribute("Status")
            If isValid Then
                xma.Value = 1
            Else
                xma.Value = 0
            End If
            xmlDoc.ChildNodes(0).Attributes.Append(xma)
            Dim ln As Integer
            Dim lb As Long
            For ln = chain.ChainElements.Count - 1 To 0 Step -1
                element = chain.ChainElements(ln)
                xno = xmlDoc.CreateElement("Certificate")
                xma = xmlDoc.CreateAttribute("Name")
                xma.Value = element.Certificate.GetNameInfo(X509NameType.SimpleName, False)
                xno.Attributes.Append(xma)
                xma = xmlDoc.CreateAttribute("Issuer")
                xma.Value = element.Certificate.GetNameInfo(X509NameType.SimpleName, True)
                xno.Attributes.Append(xma)
                For lb = 0 To element.ChainElementStatus.Length - 1
                    Dim xmn = xmlDoc.CreateElement("Error")
                    xma = xmlDoc.CreateAttribute("Code")
                    ' The status flag enum is stored as its numeric value, which is the Code shown
                    ' in CAdES_Sign's error message.
                    xma.Value = element.ChainElementStatus(lb).Status
                    xmn.Attributes.Append(xma)
                    xma = xmlDoc.CreateAttribute("Message")
                    xma.Value = element.ChainElementStatus(lb).StatusInformation
                    xmn.Attributes.Append(xma)
                    xno.AppendChild(xmn)
                Next
                xmlDoc.ChildNodes(0).AppendChild(xno)
            Next ln
            chainInfo = xmlDoc.InnerXml
        Catch ex As Exception
            isValid = False
            chainInfo = ""
        End Try
        Return isValid
    End Function
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property SignatureCheckStatus As Byte
        Get
            Return mySignatureCheckStatus
        End Get
        Set(value As Byte)
            mySignatureCheckStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Informações do método
    ''' </summary>
    ''' <returns></returns>
    Private Property SignatureCheckInfo As String
        Get
            Return mySignatureCheckInfo
        End Get
        Set(value As String)
            mySignatureCheckInfo = value
        End Set
    End Property
    ''' <summary>
    ''' Obter status da operação
    ''' </summary>
    ''' <returns>Byte com o status da assinatura.</returns>
    Public Function CheckSignatureStatus() As Byte Implements ISigner.CheckSignatureStatus
        ' 2 means a check is running, 1 valid and 0 invalid; before any check it is 0, the Byte
        ' default.
        Return SignatureCheckStatus
    End Function
    ''' <summary>
    ''' Obter as informações da operação
    ''' </summary>
    ''' <returns>String xml com as informações da assinatura.</returns>
    Public Function CheckSignatureInfo() As String Implements ISigner.CheckSignatureInfo
        Return SignatureCheckInfo
    End Function
    ''' <summary>
    ''' Executa a assinatura de dados
    ''' </summary>
    ''' <param name="certThumbprint">Thumbprint do certificado digital</param>
    ''' <param name="certInclude">Informações de cadeia X.509 a serem incluídas</param>
    ''' <param name="bytesData">O conteúdo a ser assinado</param>
    ''' <param name="detached">Indica se a saída deve incluir apenas para assinatura</param>
    ''' <param name="policyXML">String xml com a configuração de uma política de assinatura</param>
    ''' <param name="hashAlg">The digest algorithm used.</param>
    ''' <param name="urlTSA">URL para solicitar um token de carimbo de tempo</param>
    ''' <param name="hashAlgTSA">Hash algorítm para ser aplicado no carimbo de tempo.</param>
    ''' <param name="userNameTSA">Nome de usuário para obter um token de carimbo de tempo</param>
    ''' <param name="pwdTSA">Senha para obter um token de carimbo de tempo</param>
    ''' <param name="chainCheck">Verifica a cadeia de certificados digitais.</param>
    Public Async Sub CAdES_SignAsync(certThumbprint As String, ByVal certInclude As Byte, bytesData() As Byte,
                               detached As Boolean, policyXML As String, hashAlg As String,
                               urlTSA As String, hashAlgTSA As String, userNameTSA As String, pwdTSA As String,
                               chainCheck As Boolean) Implements ISigner.CAdES_SignAsync
        ' As an Async Sub it returns to the caller at the Await and hands back no Task, so
        ' completion is visible only through SignFinished, which CAdES_Sign sets last.
        Await Task.Run(Sub() CAdES_Sign(certThumbprint, certInclude, bytesData, detached, policyXML, hashAlg, urlTSA, hashAlgTSA, userNameTSA, pwdTSA, chainCheck))
    End Sub
    ''' <summary>
    ''' Inserir um carimbo de tempo na assinatura
    ''' </summary>
    ''' <param name="signedCms">Assinatura que recebe o carimbo de tempo</param>
    ''' <param name="urlTSA">Url do servidor de carimbo de tempo</param>
    ''' <param name="hashAlgTSA">Algorítimo de criptografia</param>
    ''' <param name="userNameTSA">Nome de usuário</param>
    ''' <param name="pwdTSA">Senha</param>
    ''' <returns>Mensagem de erro, vazia quando o carimbo de tempo foi aplicado</returns>
    Private Async Function CAdES_SetTimeStamp(signedCms As SignedCms, urlTSA As String, hashAlgTSA As String, userNameTSA As String, pwdTSA As String) As Task(Of String)
        Dim signerInfo As SignerInfo
        Dim request As System.Security.Cryptography.Pkcs.Rfc3161TimestampRequest
        Dim response As System.Security.Cryptography.Pkcs.Rfc3161TimestampToken
        Dim index As Integer
        Dim returnValue As String
        '
        signerInfo = signedCms.SignerInfos(signedCms.SignerInfos.Count - 1)
        '
        Dim nonce(8) As Byte
        Try
            System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(nonce)
            '
            request = Rfc3161TimestampRequest.CreateFromSignerInfo(signerInfo, GetHashAlgorithmNameObj(hashAlgTSA), Nothing, nonce, True)
            '
            Dim rawContent = New ReadOnlyMemoryContent(request.Encode())
            ' The timestamp query content type is set so the server accepts the body as a query.
            rawContent.Headers.ContentType = New MediaTypeHeaderValue("application/timestamp-query")
            '
            Dim webClient As HttpClient
            If proxyHost <> "" Then
                Dim wpx As New Net.WebProxy(proxyHost, proxyPort) With {.UseDefaultCredentials = False, .BypassProxyOnLocal = False}
                If proxyUser <> "" Then
                    wpx.Credentials = New Net.NetworkCredential(proxyUser, proxyPwd)
                End If
                Dim c As New Net.Http.HttpClientHandler With {.UseProxy = True, .Proxy = wpx}
                webClient = New HttpClient(c, True)
            Else
                webClient = New HttpClient
            End If
            If userNameTSA <> "" Then
                Dim authInfo As String = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(userNameTSA & ":" & pwdTSA))
                webClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", authInfo)
            End If
            ' ConfigureAwait(False) lets the continuation run on the thread pool; this matters
            ' because CAdES_Sign blocks on this task with Wait.
            Dim hResponse As HttpResponseMessage = Await webClient.PostAsync(urlTSA, rawContent).ConfigureAwait(False)
            If hResponse.IsSuccessStatusCode Then
                Dim contentResponse As Byte() = Await hResponse.Content.ReadAsByteArrayAsync.ConfigureAwait(False)
                ' ProcessResponse checks that the token answers this request, including hash and
                ' nonce, and throws when it does not.
                response = request.ProcessResponse(New ReadOnlyMemory(Of Byte)(contentResponse), index)
                '
                signedCms.SignerInfos(signedCms.SignerInfos.Count - 1).AddUnsignedAttribute(New AsnEncodedData(New Oid("1.2.840.113549.1.9.16.2.14", "id-aa-timeStampToken"), response.AsSignedCms.Encode()))
                returnValue = ""
            Else
                ' A non-success reply becomes, for example, "503 - ServiceUnavailable".
                Throw New Exception(hResponse.StatusCode & " - " & hResponse.StatusCode.ToString)
            End If
        Catch ex As Exception
            ' The message is prefixed and its first letter lowercased: "Timeout expired" becomes
            ' "Carimbo de tempo: timeout expired".
            returnValue = "Carimbo de tempo: " & LCase(Left(ex.Message, 1)) & Mid(ex.Message, 2)
        End Try
        Return returnValue
    End Function
    ''' <summary>
    ''' Conferir uma assinatura
    ''' </summary>
    ''' <param name="bytesData">Conteudo que deve ser validado</param>
    ''' <param name="signature">String com a assinatura em Base64</param>
    ''' <param name="certificate">String com o certificado em Base64</param>
    Public Async Sub CAdES_CheckSignatureAsync(bytesData() As Byte, signature As String, certificate As String) Implements ISigner.CAdES_CheckSignatureAsync
        Dim signInfo As String = ""
        Dim isValid As Boolean
        ' Status 2 is set before the work starts. At the end the info is written before the
        ' status, so once the status leaves 2 the info is ready to read.
        SignatureCheckStatus = 2
        SignatureCheckInfo = ""
        isValid = Await Task.Run(Function() CAdES_CheckSignature(bytesData, signature, certificate, signInfo))
        SignatureCheckInfo = signInfo
        SignatureCheckStatus = IIf(isValid, 1, 0)
    End Sub
End Class
