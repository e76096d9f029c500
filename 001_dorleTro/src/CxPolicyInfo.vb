''' <summary>
''' An immutable record of a policy's ID, description, hash algorithm and XML definition, each set
''' once in the constructor and exposed read-only without validation.
''' </summary>
Friend Class CxPolicyInfo
    Public ReadOnly Property ID As String
        Get
            Return myID
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return myDescription
        End Get
    End Property
    Public ReadOnly Property XMLDefinition As String
        Get
            Return myXMLDefinition
        End Get
    End Property
    Public ReadOnly Property HashAlgorithm As String
        Get
            Return myHashAlgorithm
        End Get
    End Property
    Private ReadOnly myID As String
    Private ReadOnly myDescription As String
    Private ReadOnly myXMLDefinition As String
    Private ReadOnly myHashAlgorithm As String


    ''' <summary>
    ''' The hash algorithm comes third and the XML definition fourth, unlike the property order, so
    ''' positional callers must follow this signature.
    ''' </summary>
    Public Sub New(strID As String, strDescription As String, strHashAlgorithm As String, strXMLDefinition As String)
        myID = strID
        myDescription = strDescription
        myXMLDefinition = strXMLDefinition
        myHashAlgorithm = strHashAlgorithm
    End Sub
End Class
