' Defines the COM-visible signing contract: listing certificates, policies and options, CAdES
' signing and signature checking, export, chain checking, and XML transform and hash helpers.
' Because the interface is IUnknown-based with a fixed GUID, COM clients bind by vtable slot, so
' member order and signatures must stay stable. The synchronous calls hand results back through
' ByRef arguments or return values. The async variants take their inputs by value and return
' nothing, so their outcome can only be read through the separate parameterless getters.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates

<ComVisible(True), Guid("FF2F7960-8EE2-493C-9B65-2AF959452272")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ISigner
    Function GetCertificates() As String
    ''' <summary>
    ''' In VB.NET, Long is 64 bits, so the window handle argument is 64 bits wide and defaults to 0.
    ''' </summary>
    Sub ShowCertificate(thumbPrint As String, Optional hWnd As Long = 0)
    Function GetPolicies(Optional PoliciesFileName As String = "") As String
    Function GetHashAlgs() As String
    Function GetCertIncOpts() As String
    Sub SetProxy(Host As String, Port As Integer, User As String, Pwd As String)
    ''' <summary>
    ''' Here bytesData is ByRef, unlike in the async variant, so an implementation can replace the
    ''' caller's array.
    ''' </summary>
    Sub CAdES_Sign(certThumbprint As String, certInclude As Byte, ByRef bytesData() As Byte, Detached As Boolean, policyXML As String,
                    hashAlg As String, urlTSA As String, hashAlgTSA As String, userNameTSA As String, pwdTSA As String, chainCheck As Boolean)

    Sub CAdES_SignAsync(certThumbprint As String, certInclude As Byte, bytesData() As Byte, Detached As Boolean, policyXML As String,
                    hashAlg As String, urlTSA As String, hashAlgTSA As String, userNameTSA As String, pwdTSA As String, chainCheck As Boolean)
    Function SignFinished() As Boolean
    Function SignStatusMsg() As String
    Function SignSignature() As String
    Function SignCertificate() As String
    Function SignDate() As Date
    Function SignSuccess() As Boolean
    Function SignErrorMsg() As String

    ''' <summary>
    ''' The signature, certificate and signInfo arguments are all ByRef, so callers must expect them
    ''' to hold new values after the call.
    ''' </summary>
    Function CAdES_CheckSignature(ByRef bytesData() As Byte, ByRef signature As String, ByRef certificate As String, ByRef signInfo As String) As Boolean

    Sub CAdES_CheckSignatureAsync(bytesData() As Byte, signature As String, certificate As String)
    Function CheckSignatureStatus() As Byte
    Function CheckSignatureInfo() As String

    Sub CAdES_Export(zipFileName As String, contentFileName As String, pwd As String, ByRef bytesData() As Byte,
                     signature As String, ByRef certificate As String)

    Function CheckCertificateChain(ByRef certificate As X509Certificate2, ByRef chainInfo As String, Optional verificationDate As Date = #1/1/1000#) As Boolean

    Function XTransform(ByRef Data As String) As Byte()
    Function XHash(ByRef Data As String) As String

    Function FileName() As String
End Interface
