' Does the COM client's part: lists the certificates and policies, signs a file with the default
' policy and a timestamp, checks the signature and exports the zip.
' Usage: Example FILE TSA_URL ZIP [PASSWORD]
Imports System.Xml

Module Program
    Sub Main(args As String())
        Dim signer As New dorleTro.Signer
        Console.WriteLine("Certificados: " & signer.GetCertificates())
        Console.WriteLine("Políticas: " & signer.GetPolicies())
        Dim certs As New XmlDocument, policies As New XmlDocument
        certs.LoadXml(signer.GetCertificates())
        policies.LoadXml(signer.GetPolicies())
        Dim thumbprint = certs.SelectSingleNode("/Certificates/Certificate[@ICPBR!='']/@Thumbprint").Value
        Dim policy = policies.SelectSingleNode("/Policies/Policy")
        Dim data = IO.File.ReadAllBytes(args(0))

        signer.CAdES_Sign(thumbprint, 0, data, True, policy.Attributes("XMLDefinition").Value, policy.Attributes("HashAlgorithm").Value,
                          args(1), "SHA256", "", "", True)
        Console.WriteLine(signer.SignStatusMsg())
        If Not signer.SignSuccess() Then Environment.Exit(1)

        Dim signature = signer.SignSignature(), signInfo As String = ""
        Dim certificate As New XmlDocument
        certificate.LoadXml(signer.SignCertificate())
        Console.WriteLine("Verificação: " & signer.CAdES_CheckSignature(data, signature, certificate.DocumentElement.InnerText, signInfo))
        Console.WriteLine(signInfo)

        signer.CAdES_Export(args(2), IO.Path.GetFileName(args(0)), If(args.Length > 3, args(3), "Senha#2026"), data, signature, certificate.DocumentElement.InnerText)
        Console.WriteLine("Exportado: " & args(2))
    End Sub
End Module
