' Wraps a native library, reached through Declare statements, that encodes, decodes and transforms
' data held in its own text and binary streams. It also uses that library to run encryption,
' decryption and hashing requests written as XML. Each wrapper opens the streams with Prepare,
' loads input as text, as binary or from a file, runs one operation, reads the result into a
' string or file, and closes the streams with CloseStreams. The native calls take no handle, so
' one sequence must finish before another starts. The crypto methods build a request with
' XmlDocument, send it through EncodeTextToText with MethodExecute, parse the reply into the same
' document and require a Status property of OK.
#Region "XML Utils"
Public Class XmlEncoder
    ''' <summary>
    ''' Method flags are passed to Encode or Decode. The text wrappers default to MethodDefault and
    ''' the binary-to-text wrappers to MethodMime64.
    ''' </summary>
    Const MethodDefault As Integer = &H0
    Const MethodMime64 As Integer = &H8
    Const MethodExecute As Integer = &H10

#Region " DLLA Calling "
    ''' <summary>
    ''' The text and binary streams are separate. In the wrappers below, the Copy functions move
    ''' content between them, and the Chunck functions append to or read from one stream by position
    ''' and length.
    ''' </summary>
    Private Declare Sub xmlpPrepare Lib "cxpar.dll" Alias "Prepare" ()
    Private Declare Sub xmlpTerminate Lib "cxpar.dll" Alias "CloseStreams" ()
    Private Declare Function xmlpEncode Lib "cxpar.dll" Alias "Encode" (ByVal Method As Integer) As Integer
    Private Declare Function xmlpDecode Lib "cxpar.dll" Alias "Decode" (ByVal Method As Integer) As Integer
    Private Declare Function xmlpTransform Lib "cxpar.dll" Alias "Transform" (ByRef Script As String) As Integer
    Private Declare Function xmlpCopyTextToBinary Lib "cxpar.dll" Alias "CopyTextToBinary" () As Integer
    Private Declare Function xmlpCopyBinaryToText Lib "cxpar.dll" Alias "CopyBinaryToText" () As Integer
    Private Declare Sub xmlpAppendChunck Lib "cxpar.dll" Alias "AppendChunck" (ByRef Chunck As String, ByVal ChunckLen As Integer)
    Private Declare Sub xmlpAppendChunckByte Lib "cxpar.dll" Alias "AppendChunckByte" (ByVal Chunck As Byte)
    Private Declare Function xmlpReadChunck Lib "cxpar.dll" Alias "ReadChunck" (ByVal ChunckPos As Integer, ByVal ChunckLen As Integer, ByRef Chunck As String) As Integer
    Private Declare Function xmlpSaveBinary Lib "cxpar.dll" Alias "SaveBinaryToFile" (ByRef FileName As String) As Integer
    Private Declare Function xmlpLoadBinary Lib "cxpar.dll" Alias "LoadBinaryFromFile" (ByRef FileName As String) As Integer
    Private Declare Sub xmlpAppendTextChunck Lib "cxpar.dll" Alias "AppendTextChunck" (ByRef Chunck As String, ByVal ChunckLen As Integer)
    Private Declare Function xmlpReadTextChunck Lib "cxpar.dll" Alias "ReadTextChunck" (ByVal TextPos As Integer, ByVal TextLen As Integer, ByRef Text As String) As Integer
    Private Declare Function xmlpSaveText Lib "cxpar.dll" Alias "SaveTextToFile" (ByRef FileName As String) As Integer
    Private Declare Function xmlpLoadText Lib "cxpar.dll" Alias "LoadTextFromFile" (ByRef FileName As String) As Integer
#End Region

    ''' <summary>
    ''' Appends the text, copies it into the binary stream, and treats Encode's return value as the
    ''' output length. The method succeeds only if the read returns exactly that length with no
    ''' error. For example, if Encode reports 40 and ReadTextChunck returns 40, the result is True;
    ''' if it returns 32, the result is False.
    ''' </summary>
    Public Function EncodeTextToText(ByRef T As String, ByRef b As String, Optional Method As Integer = MethodDefault) As Boolean
        ' With errors suppressed, a failing native call does not raise. The Err.Number test on the
        ' last line is what reports it, and the output string may still hold partial data.
        On Error Resume Next
        Dim sz As Integer
        Dim n As Integer
        xmlpPrepare()
        xmlpAppendTextChunck(T, Len(T))
        xmlpCopyTextToBinary()
        sz = xmlpEncode(Method)
        ' Space(sz) builds a string of sz characters, so the read can ask for exactly sz
        ' characters from position 0. An sz of 0 gives an empty string.
        b = Space(sz)
        n = xmlpReadTextChunck(0, sz, b)
        ' CloseStreams runs before the result is computed, so the streams are closed on both the
        ' success and failure paths.
        xmlpTerminate()
        EncodeTextToText = ((sz = n) And Err.Number = 0)
    End Function

    ''' <summary>
    ''' Unlike the encode path, the output length comes from CopyBinaryToText after decoding.
    ''' Decode's own return value is not used.
    ''' </summary>
    Public Function DecodeTextToText(ByRef T As String, ByRef b As String, Optional Method As Integer = MethodDefault) As Boolean
        On Error Resume Next
        Dim sz As Integer
        Dim n As Integer
        xmlpPrepare()
        xmlpAppendTextChunck(T, Len(T))
        xmlpDecode(Method)
        sz = xmlpCopyBinaryToText()
        b = Space(sz)
        n = xmlpReadTextChunck(0, sz, b)
        xmlpTerminate()
        DecodeTextToText = ((sz = n) And Err.Number = 0)
    End Function

    ''' <summary>
    ''' S is the script passed to Transform, and Transform's return value is the length of the
    ''' result that is read into r.
    ''' </summary>
    Public Function TransformTextToText(ByRef T As String, ByRef S As String, ByRef r As String) As Boolean
        On Error Resume Next
        Dim sz As Integer
        Dim n As Integer
        xmlpPrepare()
        xmlpAppendTextChunck(T, Len(T))
        sz = xmlpTransform(S)
        r = Space(sz)
        n = xmlpReadTextChunck(0, sz, r)
        xmlpTerminate()
        TransformTextToText = ((sz = n) And Err.Number = 0)
    End Function

    ''' <summary>
    ''' The input is treated as binary: Len(b) characters are appended straight to the binary
    ''' stream, with no text-to-binary copy before encoding.
    ''' </summary>
    Public Function EncodeBinaryToText(ByRef b As String, ByRef T As String, Optional Method As Integer = MethodMime64) As Boolean
        Dim sz As Integer
        Dim n As Integer
        xmlpPrepare()
        sz = Len(b)
        xmlpAppendChunck(b, sz)
        sz = xmlpEncode(Method)
        T = Space(sz)
        n = xmlpReadTextChunck(0, sz, T)
        xmlpTerminate()
        EncodeBinaryToText = ((sz = n) And Err.Number = 0)
    End Function

    ''' <summary>
    ''' Decode's return value is the binary length. The result is read from the binary stream rather
    ''' than the text stream.
    ''' </summary>
    Public Function DecodeTextToBinary(ByRef T As String, ByRef b As String) As Boolean
        On Error Resume Next
        Dim sz As Integer
        Dim n As Integer
        xmlpPrepare()
        xmlpAppendTextChunck(T, Len(T))
        sz = xmlpDecode(MethodDefault)
        b = Space(sz)
        n = xmlpReadChunck(0, sz, b)
        xmlpTerminate()
        DecodeTextToBinary = ((sz = n) And Err.Number = 0)
    End Function

    Public Function EncodeBinaryFileToText(FileName As String, ByRef T As String, Optional Method As Integer = MethodMime64) As Boolean
        Dim sz As Integer
        Dim n As Integer
        xmlpPrepare()
        ' Nothing loaded (a missing or unreadable file) is a failure, not an empty result.
        If xmlpLoadBinary(FileName) <= 0 Then
            ' The streams are closed on this early exit too, so Prepare stays paired with
            ' CloseStreams on this path.
            xmlpTerminate()
            Return False
        End If
        sz = xmlpEncode(Method)
        T = Space(sz)
        n = xmlpReadTextChunck(0, sz, T)
        xmlpTerminate()
        EncodeBinaryFileToText = ((sz = n) And Err.Number = 0)
    End Function

    ''' <summary>
    ''' Success compares the decoded length with the value SaveBinaryToFile returns, so a save that
    ''' reports a different count returns False.
    ''' </summary>
    Public Function DecodeTextToBinaryFile(ByRef T As String, FileName As String) As Boolean
        On Error Resume Next
        Dim sz As Integer
        Dim n As Integer
        xmlpPrepare()
        xmlpAppendTextChunck(T, Len(T))
        sz = xmlpDecode(MethodDefault)
        n = xmlpSaveBinary(FileName)
        xmlpTerminate()
        DecodeTextToBinaryFile = ((sz = n) And Err.Number = 0)
    End Function


    ''' <summary>
    ''' Each request document's root node is named with one of these identifiers. DecryptData,
    ''' EncryptData and HashData each use their own.
    ''' </summary>
    Private Const cmdDecryptData As String = "1.3.6.1.4.1.33439.3.1.2.1.1.6.2"
    Private Const cmdEncryptData As String = "1.3.6.1.4.1.33439.3.1.2.1.1.6.3"
    Private Const cmdHashData As String = "1.3.6.1.4.1.33439.3.1.2.1.1.6.4"
    ''' <summary>
    ''' These algorithm names take the form sent as the Algorithm node text of encrypt and decrypt
    ''' requests.
    ''' </summary>
    Private Const CRYPT_BLOWFISHCBC As String = "BlowfishCBC"
    Private Const CRYPT_BLOWFISHECB As String = "BlowfishECB"
    Private Const CRYPT_BLOWFISHOFB As String = "BlowfishOFB"

    Private Const CRYPT_DESCBC As String = "DESCBC"
    Private Const CRYPT_DESECB As String = "DESECB"
    Private Const CRYPT_DESOFB As String = "DESOFB"

    Private Const CRYPT_DES2CBC As String = "DES2CBC"
    Private Const CRYPT_DES2ECB As String = "DES2ECB"
    Private Const CRYPT_DES2OFB As String = "DES2OFB"

    Private Const CRYPT_DES3CBC As String = "DES3CBC"
    Private Const CRYPT_DES3ECB As String = "DES3ECB"
    Private Const CRYPT_DES3OFB As String = "DES3OFB"

    Private Const CRYPT_DESXCBC As String = "DESXCBC"

    Private Const CRYPT_IDEACBC As String = "IDEACBC"
    Private Const CRYPT_IDEAECB As String = "IDEAECB"
    Private Const CRYPT_IDEAOFB As String = "IDEAOFB"

    Private Const CRYPT_CAST5CBC As String = "CAST5CBC"
    Private Const CRYPT_CAST5ECB As String = "CAST5ECB"
    Private Const CRYPT_CAST5OFB As String = "CAST5OFB"

    Private Const CRYPT_AES128CBC As String = "AES128CBC"
    Private Const CRYPT_AES128ECB As String = "AES128ECB"
    Private Const CRYPT_AES128OFB As String = "AES128OFB"

    Private Const CRYPT_AES192CBC As String = "AES192CBC"
    Private Const CRYPT_AES192ECB As String = "AES192ECB"
    Private Const CRYPT_AES192OFB As String = "AES192OFB"

    Private Const CRYPT_AES256CBC As String = "AES256CBC"
    Private Const CRYPT_AES256ECB As String = "AES256ECB"
    Private Const CRYPT_AES256OFB As String = "AES256OFB"


    ''' <summary>
    ''' Hash algorithm codes. HashData sends the number as text, so chSHA256 goes out as "5".
    ''' </summary>
    Private Const chMD5 As Integer = 0
    Private Const chSHA1 As Integer = 1
    Private Const chMD2 As Integer = 2
    Private Const chMD4 As Integer = 3
    Private Const chSHA224 As Integer = 4
    Private Const chSHA256 As Integer = 5
    Private Const chSHA384 As Integer = 6
    Private Const chSHA512 As Integer = 7
    Private Const chRipeMD160 As Integer = 8
    ''' <summary>
    ''' Builds an encrypt request holding the algorithm, the content, and either a Password or a
    ''' BinaryPassword node chosen by ABinaryPassword. It then runs the request through
    ''' EncodeTextToText with MethodExecute.
    ''' </summary>
    Public Function EncryptData(AContent As String, ByRef AAlgorithm As String, ByRef APwd As String, ABinaryPassword As Boolean, ByRef AEncryptedData As String) As Boolean
        Dim Result As Boolean
        Dim Rp As String
        Rp = ""
        Dim AXmlDoc As New XmlDocument
        AXmlDoc.BeginDoc()
        AXmlDoc.NodeNameLet("", cmdEncryptData)
        AXmlDoc.NodesLet("Algorithm", AAlgorithm)
        AXmlDoc.NodesLet("Content", AContent)
        ' The payload node is marked with encoding type "length"; DecryptData and HashData mark
        ' their payload nodes the same way.
        AXmlDoc.EncTypeLet("Content", "length")
        If ABinaryPassword Then
            AXmlDoc.NodesLet("BinaryPassword", APwd)
        Else
            AXmlDoc.NodesLet("Password", APwd)
        End If


        Result = EncodeTextToText(AXmlDoc.XMLGet(""), Rp, MethodExecute)
        If Result Then
            ' The reply is loaded into the same document, replacing the request, so the reads that
            ' follow see the response nodes.
            AXmlDoc.XMLLet("", Rp)
            ' Both the transport call and a Status property of OK are required. A reply with any
            ' other status returns False and leaves AEncryptedData unchanged.
            Result = AXmlDoc.PropertiesGet("", "Status") = "OK"
            If Result Then
                AEncryptedData = AXmlDoc.NodesGet("EncryptedData")
                ' A caller who passes an empty password gets the reply's BinaryPassword node back
                ' in APwd, which is passed ByRef.
                If APwd = "" Then APwd = AXmlDoc.NodesGet("BinaryPassword")
            End If
        End If

        EncryptData = Result
        ' EndDoc runs after the result is stored, whether or not the request succeeded.
        AXmlDoc.EndDoc()
        AXmlDoc = Nothing
    End Function

    ''' <summary>
    ''' Mirrors EncryptData: the payload goes in an EncryptedData node and the reply's Content node
    ''' becomes AContent. APwd is only read here, and is not filled in from the reply.
    ''' </summary>
    Public Function DecryptData(AEncryptedData As String, ByRef AAlgorithm As String, APwd As String, ABinaryPassword As Boolean, ByRef AContent As String) As Boolean
        Dim Result As Boolean
        Dim Rp As String
        Rp = ""
        Dim AXmlDoc As New XmlDocument
        AXmlDoc.BeginDoc()
        AXmlDoc.NodeNameLet("", cmdDecryptData)
        AXmlDoc.NodesLet("Algorithm", AAlgorithm)
        AXmlDoc.NodesLet("EncryptedData", AEncryptedData)
        AXmlDoc.EncTypeLet("EncryptedData", "length")
        If ABinaryPassword Then
            AXmlDoc.NodesLet("BinaryPassword", APwd)
        Else
            AXmlDoc.NodesLet("Password", APwd)
        End If


        Result = EncodeTextToText(AXmlDoc.XMLGet(""), Rp, MethodExecute)
        If Result Then
            AXmlDoc.XMLLet("", Rp)
            Result = AXmlDoc.PropertiesGet("", "Status") = "OK"
            If Result Then
                AContent = AXmlDoc.NodesGet("Content")
            End If
        End If

        DecryptData = Result
        AXmlDoc.EndDoc()
        AXmlDoc = Nothing
    End Function


    ''' <summary>
    ''' Returns the reply's Hash node. If the call fails or Status is not OK it returns an empty
    ''' string, so the return value alone cannot distinguish failure from an empty hash.
    ''' </summary>
    Public Function HashData(AData As String, Optional AAlgorithm As Integer = chMD5) As String
        Dim Result As String
        Dim Request As String
        Dim Rp As String

        Result = ""
        Rp = ""

        Dim XReq As New XmlDocument
        XReq.BeginDoc()
        XReq.NodeNameLet("", cmdHashData)
        ' The numeric algorithm code is sent as its decimal text, so the default chMD5 is sent as
        ' "0".
        XReq.NodesLet("Algorithm", CStr(AAlgorithm))
        XReq.NodesLet("Content", AData)
        XReq.EncTypeLet("Content", "length")
        Request = XReq.XMLGet("")

        If EncodeTextToText(Request, Rp, MethodExecute) Then
            XReq.XMLLet("", Rp)
            If XReq.PropertiesGet("", "Status") = "OK" Then
                Result = XReq.NodesGet("Hash")
            End If
        End If


        HashData = Result
        XReq.EndDoc()
        XReq = Nothing
    End Function

End Class
#End Region
