''' <summary>
''' Wraps a native XML parser, reached through Declare statements, behind an object that holds one
''' document handle in myHandle. BeginDoc or Assign sets that handle, and the node and property
''' members pass it to the library together with a path string built by NodePath. Getters for names,
''' values and properties fill a space-padded buffer and trim it to the length the library returns.
''' Whole-document, children and transform text use two calls: a Prepare or Transform call returns a
''' length, then GetXml copies the text. EndDoc destroys the handle, while Unassign only forgets it.
''' </summary>
Public Class XmlDocument

    ''' <summary>
    ''' Each getter below passes a caller-allocated String buffer and its length, and the wrappers
    ''' treat the returned Integer as the number of characters the full result needs.
    ''' </summary>
    Private Declare Function xmlpCreateXml Lib "cxpar.dll" Alias "CreateXml" () As Integer
    Private Declare Sub xmlpDestroyXml Lib "cxpar.dll" Alias "DestroyXml" (ByVal Handle As Integer)
    Private Declare Sub xmlpSetXML Lib "cxpar.dll" Alias "SetXml" (ByVal Handle As Integer, ByVal Node As String, ByVal Buffer As String)
    Private Declare Sub xmlpSetChildrenXML Lib "cxpar.dll" Alias "SetChildrenXml" (ByVal Handle As Integer, ByVal Node As String, ByVal Buffer As String)
    Private Declare Function xmlpPrepareXml Lib "cxpar.dll" Alias "PrepareXml" (ByVal Handle As Integer, ByVal Node As String) As Integer
    Private Declare Function xmlpPrepareChildrenXml Lib "cxpar.dll" Alias "PrepareChildrenXml" (ByVal Handle As Integer, ByVal Node As String) As Integer
    Private Declare Function xmlpTransformXml Lib "cxpar.dll" Alias "TransformXml" (ByVal Handle As Integer, ByVal Node As String, ByVal Script As String) As Integer
    Private Declare Function xmlpGetXML Lib "cxpar.dll" Alias "GetXml" (ByVal Handle As Integer, ByVal Buffer As String, ByVal BufferLen As Integer) As Integer
    Private Declare Sub xmlpSortNode Lib "cxpar.dll" Alias "SortNode" (ByVal Handle As Integer, ByVal Node As String, ByVal SubNodes As Integer)
    Private Declare Sub xmlpSortNode2 Lib "cxpar.dll" Alias "SortNode2" (ByVal Handle As Integer, ByVal Node As String, ByVal NodePath As String)
    Private Declare Function xmlpGetNodeCount Lib "cxpar.dll" Alias "GetNodeCount" (ByVal Handle As Integer, ByVal Node As String, ByVal Filter As String) As Integer
    Private Declare Function xmlpNewNode Lib "cxpar.dll" Alias "NewNode" (ByVal Handle As Integer, ByVal Node As String, ByVal SubNode As String) As Integer
    Private Declare Sub xmlpSetNodeName Lib "cxpar.dll" Alias "SetNodeName" (ByVal Handle As Integer, ByVal Node As String, ByVal Buffer As String)
    Private Declare Function xmlpGetNodeName Lib "cxpar.dll" Alias "GetNodeName" (ByVal Handle As Integer, ByVal Node As String, ByVal Buffer As String, ByVal BufferLen As Integer) As Integer
    Private Declare Sub xmlpSetNodeValue Lib "cxpar.dll" Alias "SetNodeValue" (ByVal Handle As Integer, ByVal Node As String, ByVal Buffer As String)
    Private Declare Function xmlpGetNodeValue Lib "cxpar.dll" Alias "GetNodeValue" (ByVal Handle As Integer, ByVal Node As String, ByVal Buffer As String, ByVal BufferLen As Integer) As Integer
    Private Declare Sub xmlpDeleteNode Lib "cxpar.dll" Alias "DeleteNode" (ByVal Handle As Integer, ByVal Node As String, ByVal SubNode As String)
    Private Declare Function xmlpGetNodeIndex Lib "cxpar.dll" Alias "GetNodeIndex" (ByVal Handle As Integer, ByVal Node As String, ByVal SubNode As String) As Integer
    Private Declare Function xmlpGetNodePropertyCount Lib "cxpar.dll" Alias "GetNodePropertyCount" (ByVal Handle As Integer, ByVal Node As String) As Integer
    Private Declare Sub xmlpSetNodePropertyName Lib "cxpar.dll" Alias "SetNodePropertyName" (ByVal Handle As Integer, ByVal Node As String, ByVal Prop As Integer, ByVal Buffer As String)
    Private Declare Function xmlpGetNodePropertyName Lib "cxpar.dll" Alias "GetNodePropertyName" (ByVal Handle As Integer, ByVal Node As String, ByVal Prop As Integer, ByVal Buffer As String, ByVal BufferLen As Integer) As Integer
    Private Declare Sub xmlpSetNodePropertyValue Lib "cxpar.dll" Alias "SetNodePropertyValue" (ByVal Handle As Integer, ByVal NodeName As String, ByVal Prop As String, ByVal Buffer As String)
    Private Declare Function xmlpGetNodePropertyValue Lib "cxpar.dll" Alias "GetNodePropertyValue" (ByVal Handle As Integer, ByVal NodeName As String, ByVal Prop As String, ByVal Buffer As String, ByVal BufferLen As Integer) As Integer
    Private Declare Sub xmlpDeleteProperty Lib "cxpar.dll" Alias "DeleteProperty" (ByVal Handle As Integer, ByVal NodeName As String, ByVal Prop As String)
    Private Declare Function xmlpGetPropertyIndex Lib "cxpar.dll" Alias "GetPropertyIndex" (ByVal Handle As Integer, ByVal NodeName As String, ByVal Prop As String) As Integer
    ''' <summary>
    ''' LoadFromFile and SaveToFile return a Byte, which the wrappers widen to Boolean, so zero
    ''' gives False and any other value gives True.
    ''' </summary>
    Private Declare Function xmlpLoadFromFile Lib "cxpar.dll" Alias "LoadFromFile" (ByVal Handle As Integer, ByVal Node As String, ByVal FileName As String) As Byte
    Private Declare Function xmlpSaveToFile Lib "cxpar.dll" Alias "SaveToFile" (ByVal Handle As Integer, ByVal Node As String, ByVal FileName As String) As Byte
    ''' <summary>
    ''' Maps onto the kernel32 RtlMoveMemory export; NodePath uses it to copy raw UTF-16 bytes
    ''' between addresses of pinned strings.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal pDest As Integer, ByVal pSource As Integer, ByVal bLen As Integer)

    ''' <summary>
    ''' Zero means no document is held; EndDoc tests this before destroying, and Assign and Unassign
    ''' overwrite it.
    ''' </summary>
    Private myHandle As Integer = 0
    ''' <summary>
    ''' First buffer size, in characters, for the single-value getters; a longer result causes a
    ''' second call with an exact-size buffer, so this value changes how many native calls are made,
    ''' not what is returned.
    ''' </summary>
    Public DefaultBufferLength As Integer = 1024

    ' Create a new XML document
    Public Sub BeginDoc()
        ' EndDoc runs first so that a document already held is destroyed rather than leaked;
        ' calling BeginDoc twice leaves one live document.
        Call EndDoc()
        myHandle = xmlpCreateXml()
    End Sub

    ' Destroy the XML document
    Public Sub EndDoc()
        ' A nonzero handle converts to True here; resetting to zero afterwards makes a repeated
        ' EndDoc do nothing.
        If myHandle Then
            xmlpDestroyXml(myHandle)
            myHandle = 0
        End If
    End Sub

    ''' <summary>
    ''' Any document this object holds is destroyed before the handle is adopted, and a later EndDoc
    ''' would destroy the adopted handle, so a caller that does not own it should call Unassign
    ''' first.
    ''' </summary>
    Public Sub Assign(ByVal AHandle As Integer)
        EndDoc()
        myHandle = AHandle
    End Sub

    ''' <summary>
    ''' Drops the handle without calling DestroyXml, so the native document stays alive for whoever
    ''' else holds it.
    ''' </summary>
    Public Sub Unassign()
        myHandle = 0
    End Sub

    Public Function GetHandle() As Integer
        GetHandle = myHandle
    End Function

    ''' <summary>
    ''' With the defaults, NodePath turns the empty string into an empty path; the filter string
    ''' goes to the library unchanged.
    ''' </summary>
    Public Function NodeCount(Optional Node As Object = "", Optional ByVal myFilter As String = "") As Integer
        NodeCount = xmlpGetNodeCount(myHandle, NodePath(Node), myFilter)
    End Function

    Public Function NewNode(Optional ByVal Node As Object = "", Optional ByVal SubNode As String = "") As Integer
        NewNode = xmlpNewNode(myHandle, NodePath(Node), SubNode)
    End Function

    Public Function NodeNameGet(ByVal Node As Object) As String
        Dim Path As String
        Dim Temp As String
        Dim i As Integer
        Path = NodePath(Node)
        Temp = Space(DefaultBufferLength)
        i = xmlpGetNodeName(myHandle, Path, Temp, DefaultBufferLength)
        ' A longer result is fetched a second time. With 1024 as the default and a 1500-character
        ' name, the first call returns 1500, the buffer grows to 1500 spaces and the name is
        ' fetched again; a 10-character name returns 10, and Left keeps those 10.
        If i > DefaultBufferLength Then
            Temp = Space(i)
            i = xmlpGetNodeName(myHandle, Path, Temp, i)
        End If
        NodeNameGet = Left(Temp, i)
    End Function

    Public Sub NodeNameLet(ByVal Node As Object, ByVal NodeName As String)
        Call xmlpSetNodeName(myHandle, NodePath(Node), NodeName)
    End Sub

    Public Function NodeNameByIndexGet(ByVal Node As Object, ByVal myIndex As Integer)
        ' Appends an index segment so a child is addressed by position; for Node "root" and index
        ' 2 the path is "root\{2}", and NodeNameGet's own NodePath call returns that string
        ' unchanged.
        NodeNameByIndexGet = NodeNameGet(NodePath(Node) & "\{" & myIndex & "}")
    End Function

    Public Sub NodeNameByIndexLet(ByVal Node As Object, ByVal Index As Integer, ByVal NewNodeName As String)
        NodeNameLet(NodePath(Node) & "\{" & Index & "}", NewNodeName)
    End Sub

    Public Function NodesGet(ByVal Node As Object) As String
        Dim Path As String
        Dim Temp As String
        Dim i As Integer
        Path = NodePath(Node)
        Temp = Space(DefaultBufferLength)
        ' Reads the node's value with the same grow-and-retry buffer steps as NodeNameGet.
        i = xmlpGetNodeValue(myHandle, Path, Temp, DefaultBufferLength)
        If i > DefaultBufferLength Then
            Temp = Space(i)
            i = xmlpGetNodeValue(myHandle, Path, Temp, i)
        End If
        NodesGet = Left(Temp, i)
    End Function

    Public Sub NodesLet(ByVal Node As Object, ByVal NodeValue As String)
        Call xmlpSetNodeValue(myHandle, NodePath(Node), NodeValue)
    End Sub

    Public Function EncTypeGet(ByVal Node As Object) As String
        ' The encoding type is kept as an ordinary property named "_enctype", so it also counts in
        ' PropertyCount and can be read through PropertiesGet.
        EncTypeGet = PropertiesGet(Node, "_enctype")
    End Function

    Public Sub EncTypeLet(ByVal Node As Object, ByVal EncTypeValue As String)
        Call PropertiesLet(Node, "_enctype", EncTypeValue)
    End Sub

    Public Function PropertyCount(ByVal Node As Object) As Integer
        PropertyCount = xmlpGetNodePropertyCount(myHandle, NodePath(Node))
    End Function

    Public Sub PropertyNameLet(ByVal Node As Object, ByVal myProperty As Integer, ByVal PropertyName As String)
        ' Properties are addressed here by numeric position, while PropertiesLet and PropertiesGet
        ' address them by name.
        Call xmlpSetNodePropertyName(myHandle, NodePath(Node), myProperty, PropertyName)
    End Sub

    Public Function PropertyNameGet(ByVal Node As Object, ByVal myProperty As Integer) As String
        Dim Path As String
        Dim Temp As String
        Dim i As Integer
        Path = NodePath(Node)
        Temp = Space(DefaultBufferLength)
        i = xmlpGetNodePropertyName(myHandle, Path, myProperty, Temp, DefaultBufferLength)
        If i > DefaultBufferLength Then
            Temp = Space(i)
            i = xmlpGetNodePropertyName(myHandle, Path, myProperty, Temp, i)
        End If
        PropertyNameGet = Left(Temp, i)
    End Function

    Public Sub PropertiesLet(ByVal NodeName As Object, ByVal PropName As String, ByVal PropValue As String)
        Call xmlpSetNodePropertyValue(myHandle, NodePath(NodeName), PropName, PropValue)
    End Sub

    Public Function PropertiesGet(ByVal NodeName As Object, ByVal PropName As String) As String
        Dim Path As String
        Dim Temp As String
        Dim i As Integer
        Path = NodePath(NodeName)
        Temp = Space(DefaultBufferLength)
        i = xmlpGetNodePropertyValue(myHandle, Path, PropName, Temp, DefaultBufferLength)
        If i > DefaultBufferLength Then
            Temp = Space(i)
            i = xmlpGetNodePropertyValue(myHandle, Path, PropName, Temp, i)
        End If
        PropertiesGet = Left(Temp, i)
    End Function

    Public Sub XMLLet(Optional ByVal Node As Object = "", Optional ByVal XML As String = "")
        xmlpSetXML(myHandle, NodePath(Node), XML)
    End Sub

    Public Function XMLGet(Optional ByVal Node As Object = "") As String
        Dim myLength As Integer
        Dim myBuffer As String
        ' GetXml takes no node, so the text it copies comes from this Prepare call on the same
        ' handle; the two calls have to stay adjacent.
        myLength = xmlpPrepareXml(myHandle, NodePath(Node))
        myBuffer = Space(myLength)
        ' The second call's result replaces the prepared length, so Left keeps only the characters
        ' actually copied.
        myLength = xmlpGetXML(myHandle, myBuffer, myLength)
        XMLGet = Left(myBuffer, myLength)
    End Function

    Public Sub ChildrenXMLLet(ByVal Node As Object, ByVal XML As String)
        xmlpSetChildrenXML(myHandle, NodePath(Node), XML)
    End Sub

    Public Function ChildrenXMLGet(ByVal Node As Object) As String
        Dim myLength As Integer
        Dim myBuffer As String
        ' Uses the same two-call steps as XMLGet, but prepares only the node's children.
        myLength = xmlpPrepareChildrenXml(myHandle, NodePath(Node))
        myBuffer = Space(myLength)
        myLength = xmlpGetXML(myHandle, myBuffer, myLength)
        ChildrenXMLGet = Left(myBuffer, myLength)
    End Function

    Public Function Transform(ByVal Node As Object, ByVal Script As String) As String
        Dim myString As String, myLength As Integer
        ' The library applies the script and returns the result's length; the text is then
        ' collected with GetXml, as in XMLGet.
        myLength = xmlpTransformXml(myHandle, NodePath(Node), Script)
        myString = Space(myLength)
        myLength = xmlpGetXML(myHandle, myString, myLength)
        Transform = Left(myString, myLength)
    End Function

    Public Sub Sort(ByVal Node As Object, ByVal SubNodes As Boolean)
        ' The Boolean becomes 1 or 0 for the library's Integer flag.
        Call xmlpSortNode(myHandle, NodePath(Node), IIf(SubNodes, 1, 0))
    End Sub

    Public Sub SortByPath(ByVal Node As Object, ByVal SortPath As String)
        Call xmlpSortNode2(myHandle, NodePath(Node), SortPath)
    End Sub

    Public Sub DeleteNode(ByVal Node As Object, ByVal SubNode As String)
        Call xmlpDeleteNode(myHandle, NodePath(Node), SubNode)
    End Sub

    Public Function NodeIndex(ByVal Node As Object, ByVal SubNode As String) As Integer
        NodeIndex = xmlpGetNodeIndex(myHandle, NodePath(Node), SubNode)
    End Function

    Public Function NodeExists(ByVal Node As Object, ByVal SubNode As String) As Boolean
        ' Treats any index of -1 or less as absent; the already-built path passes through NodePath
        ' again unchanged.
        NodeExists = NodeIndex(NodePath(Node), SubNode) > -1
    End Function

    Public Sub DeleteProperty(ByVal Node As Object, ByVal Prop As String)
        Call xmlpDeleteProperty(myHandle, NodePath(Node), Prop)
    End Sub

    Public Function PropertyIndex(ByVal Node As Object, ByVal Prop As String) As Integer
        PropertyIndex = xmlpGetPropertyIndex(myHandle, NodePath(Node), Prop)
    End Function

    Public Function PropertyExists(ByVal Node As Object, ByVal Prop As String) As Boolean
        ' Same test as NodeExists, applied to the property index.
        PropertyExists = PropertyIndex(NodePath(Node), Prop) > -1
    End Function

    Public Function LoadFromFile(ByVal FileName As String, Optional ByVal Node As Object = "") As Boolean
        LoadFromFile = xmlpLoadFromFile(myHandle, NodePath(Node), FileName)
    End Function

    Public Function SaveToFile(ByVal FileName As String, Optional ByVal Node As Object = "") As Boolean
        SaveToFile = xmlpSaveToFile(myHandle, NodePath(Node), FileName)
    End Function

    ''' <summary>
    ''' Accepts a path string, a single integer, or an array of mixed parts joined with backslashes,
    ''' where non-string parts become brace-wrapped index segments. For example ("root", 3, "item")
    ''' gives "root" (Total 4), then "\{3}" (Total 8), then "\item" (Total 13), so the result is
    ''' "root\{3}\item".
    ''' </summary>
    Public Function NodePath(ByVal Nodes As Object) As String
        Dim Node As String, myString As String, hString As Integer, dString As Integer, dLength As Integer, sepLength As Integer, braceLength As Integer, nodeBytes As Integer, nodeLength As Integer, Increment As Integer, Total As Integer
        If (VarType(Nodes) And vbArray) = vbArray Then
            ' The result is written straight into this pinned 5120-character string's memory, and
            ' Left later cuts it to the written length.
            myString = Space(5120)
            hString = StrPtr(myString)
            ' Strings hold two bytes a character, so byte counts come from UTF-16.
            dString = StrPtr("\") : dLength = System.Text.Encoding.Unicode.GetBytes("\").Length : sepLength = Len("\")
            ' The pointer moves in bytes while Total counts characters, so two braces add 4 bytes
            ' to hString but 2 to Total.
            braceLength = System.Text.Encoding.Unicode.GetBytes("{}").Length
            Total = 0
            For Increment = LBound(Nodes) To UBound(Nodes)
                ' A separator goes before every part except when nothing has been written yet, so
                ' leading empty strings add no backslash.
                If Total > 0 Then
                    Call CopyMemory(hString, dString, dLength)
                    hString = hString + dLength
                    Total = Total + sepLength
                End If
                Node = Nodes(Increment)
                nodeBytes = System.Text.Encoding.Unicode.GetBytes(Node).Length
                nodeLength = Len(Node)
                ' The test uses the original element's type: strings are copied as they are,
                ' anything else is wrapped in braces as an index.
                If VarType(Nodes(Increment)) = vbString Then
                    Call CopyMemory(hString, StrPtr(Node), nodeBytes)
                    hString = hString + nodeBytes
                    Total = Total + nodeLength
                Else
                    ' The braced text is built and pinned through StrPtr so its address can be
                    ' copied; its byte length is the converted part plus both braces.
                    Call CopyMemory(hString, StrPtr("{" & Node & "}"), nodeBytes + braceLength)
                    hString = hString + nodeBytes + braceLength
                    Total = Total + nodeLength + 2
                End If
            Next Increment
            ' Total counts only characters written, so Left drops the spaces left over in the
            ' scratch string.
            NodePath = Left(myString, Total)
            ' Releases every handle StrPtr pinned during this call, including the scratch string,
            ' after Left has produced the result string.
            For Each pinned In pinnedStrings
                pinned.Free()
            Next
            pinnedStrings.Clear()
        ElseIf VarType(Nodes) = vbInteger Then
            ' A lone integer becomes a top-level index segment, for example 5 gives "{5}".
            NodePath = "{" & Nodes & "}"
        Else
            ' Any other value, usually a string, is returned as the path unchanged, which lets
            ' paths that are already built be passed back in.
            NodePath = Nodes
        End If
    End Function
    ''' <summary>
    ''' Handles that StrPtr pinned, freed by NodePath once it has copied from them.
    ''' </summary>
    Private ReadOnly pinnedStrings As New List(Of System.Runtime.InteropServices.GCHandle)
    ''' <summary>
    ''' Pins the string so the garbage collector cannot move it, records the handle in pinnedStrings
    ''' for NodePath to free, and returns the address of its first character as an Integer.
    ''' </summary>
    Private Function StrPtr(ByVal myString As String) As Integer
        pinnedStrings.Add(System.Runtime.InteropServices.GCHandle.Alloc( _
            myString, System.Runtime.InteropServices.GCHandleType.Pinned))
        StrPtr = Val(pinnedStrings(pinnedStrings.Count - 1).AddrOfPinnedObject.ToString)
    End Function

End Class
