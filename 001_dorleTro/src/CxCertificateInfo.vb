''' <summary>
''' An immutable holder for five certificate strings: name, issuer, thumbprint, ICPBR and document.
''' Each value is set once by the constructor and read back through a read-only property. Nothing is
''' checked, so null or empty values pass straight through.
''' </summary>
Friend Class CxCertificateInfo
    Public ReadOnly Property Name As String
        Get
            Return myName
        End Get
    End Property
    Public ReadOnly Property Issuer As String
        Get
            Return myIssuer
        End Get
    End Property
    Public ReadOnly Property Thumbprint As String
        Get
            Return myThumbprint
        End Get
    End Property
    Public ReadOnly Property ICPBR As String
        Get
            Return myICPBR
        End Get
    End Property
    Public ReadOnly Property Document As String
        Get
            Return myDocument
        End Get
    End Property
    Private ReadOnly myName As String
    Private ReadOnly myIssuer As String
    Private ReadOnly myThumbprint As String
    Private ReadOnly myICPBR As String
    Private ReadOnly myDocument As String

    ''' <summary>
    ''' All five arguments are strings stored in this order, so a caller that swaps two of them
    ''' still compiles and silently mislabels the data.
    ''' </summary>
    Public Sub New(strName As String, strIssuer As String, strThumbprint As String, strICPBR As String, strDocument As String)
        myName = strName
        myIssuer = strIssuer
        myThumbprint = strThumbprint
        myICPBR = strICPBR
        myDocument = strDocument
    End Sub

End Class
