' Keeps the REST client's list of base URLs and builds request URIs against the current one,
' putting "/v" plus the API version between the base and the path. UrlAdd and UrlClear manage the
' list, and one optional persistent entry is put back after each clear. gUrlIndex picks the
' current base and is wrapped back to zero whenever it passes the end of the list. MakeQueryString
' encodes key-value pairs, and CloneRequest rebuilds a request against the current base so it can
' be sent again. One HttpClient is shared by every instance.
Imports System.Net.Http
Imports System.Web

Partial Public Class SyncDb

#Region "Rest Services"
    Partial Private Class RestClient
        Public Event PrintLog As PrintLogEventHandler
        Public Event OnError As OnErrorEventHandler
        Public Event AuthFail As AuthFailEventHandler

        Private Shared ReadOnly gClient As New HttpClient()

        Private gClientInfo As Dictionary(Of String, String)

        Private gUrlPersistent As String = ""
        Private gUrl As New List(Of String)
        Private gUrlIndex As Integer = 0
        Private gVersionAPI As Integer
        Private gProcessRequest As ProcessRequestCallback

        Private cancellation As Threading.CancellationTokenSource

        Public Sub New(pVersionAPI As Integer, pProcessRequestHandler As ProcessRequestCallback)
            gVersionAPI = pVersionAPI
            gProcessRequest = pProcessRequestHandler
        End Sub

        ''' <summary>
        ''' A persistent URL is added to the list now and remembered so that UrlClear adds it back.
        ''' A later persistent call replaces the remembered URL, but the earlier entry stays in the
        ''' list until cleared.
        ''' </summary>
        Public Sub UrlAdd(url As String, Optional persistent As Boolean = False)
            If persistent Then
                gUrlPersistent = url
            End If

            gUrl.Add(url)
        End Sub

        Public Sub UrlClear()
            gUrl.Clear()

            If gUrlPersistent <> "" Then
                gUrl.Add(gUrlPersistent)
            End If
        End Sub

        Public Sub ResetClientInfo()
            gClientInfo = New Dictionary(Of String, String)
        End Sub

        Public Function GetClientInfo() As Dictionary(Of String, String)
            Return gClientInfo
        End Function


        Private Function MakeUrl(url As String) As UriBuilder
            If gUrl.Count > 0 Then
                If gUrlIndex >= gUrl.Count Then
                    gUrlIndex = 0
                End If

                Return New UriBuilder(gUrl(gUrlIndex) + "/v" & gVersionAPI & url)
            Else
                ' With no base URL configured, the caller gets Nothing right after OnError is
                ' raised.
                RaiseEvent OnError(Me, "Sem url configurada")
                Return Nothing
            End If
        End Function

        Public Shared Function MakeQueryString(params(,) As String, Optional queryString As String = "") As String
            ' [,]
            ' params(x,y)
            ' params[x,y] | [(y + (x * y_qtd))]

            Dim output As String = ""

            ' Each row of params holds one pair, with the key in column 0 and the value in column
            ' 1. Example: {{"a","1"},{"b c","2"}} gives "a=1&b+c=2", or "q=x&a=1&b+c=2" when
            ' queryString is "q=x".
            For i As Long = LBound(params, 1) To UBound(params, 1)
                output += HttpUtility.UrlEncode(params(i, 0)) & "=" & HttpUtility.UrlEncode(params(i, 1)) & "&"
            Next

            If Len(output) > 0 Then
                If queryString = "" Then
                    Return Mid(output, 1, Len(output) - 1)
                Else
                    Return queryString & "&" & Mid(output, 1, Len(output) - 1)
                End If
            Else
                ' With no pairs the result is empty, and any queryString passed in is dropped.
                Return ""
            End If
        End Function

        Public Shared Function MakeQueryString(params As Dictionary(Of String, String), Optional queryString As String = "") As String
            Dim output As String = ""

            For Each keyValue In params
                output += HttpUtility.UrlEncode(keyValue.Key) & "=" & HttpUtility.UrlEncode(keyValue.Value) & "&"
            Next

            If Len(output) > 0 Then
                If queryString = "" Then
                    Return Mid(output, 1, Len(output) - 1)
                Else
                    Return queryString & "&" & Mid(output, 1, Len(output) - 1)
                End If
            Else
                Return ""
            End If
        End Function

        Private Function MakeRequest(method As HttpMethod, url As UriBuilder) As HttpRequestMessage
            Return New HttpRequestMessage(method, url.Uri)
        End Function

        ''' <summary>
        ''' The path is cut after the first "/v{version}" segment, so "/v1/teste-path?x=1" becomes
        ''' "/teste-path?x=1" before it is joined to the current base.
        ''' </summary>
        Private Function CloneRequest(request As HttpRequestMessage) As HttpRequestMessage
            ' Cuidar para para alterar o algo caso o request seja atualizado

            Dim url As String = request.RequestUri.PathAndQuery

            ' Remove o versionamento da url (/v1/teste-path)
            url = url.Substring(url.IndexOf("/v" & gVersionAPI & "/") + Len("/v" & gVersionAPI))

            If gUrlIndex >= gUrl.Count Then
                gUrlIndex = 0
            End If

            ' The URL is rebuilt against the current base address, so a retry after gUrlIndex
            ' changes goes to another server. Only the method, path, query and content carry over
            ' (ProcessRequest sets the headers again on each try), and the content object is
            ' shared with the original.
            Dim urlBuilder As New UriBuilder(gUrl(gUrlIndex) + "/v" & gVersionAPI & url)
            Dim request_ = New HttpRequestMessage(request.Method, urlBuilder.Uri)

            ' Adiciona BODY criados com Json
            request_.Content = request.Content

            Return request_
        End Function

        ''' <summary>
        ''' Does nothing while cancellation is Nothing.
        ''' </summary>
        Public Sub Cancel()
            If cancellation IsNot Nothing Then
                cancellation.Cancel()
            End If
        End Sub
    End Class

#End Region

End Class
