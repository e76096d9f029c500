' Sends DELETE and POST requests through overload chains for each verb. A string URL becomes a
' UriBuilder via MakeUrl, and an optional two-dimensional params array is folded into the URL's
' query by MakeQueryString. The UriBuilder overload then builds the request with MakeRequest and
' hands it to SendJson. PostJsonBody also serializes a typed body as JSON content first. Every
' path returns a Response pairing a JsonDocument with the HTTP status. The file also declares
' callback signatures for auth failure, errors, logging and request preprocessing, and gives
' DbHiDoctor logging and error events.
Imports Cx.Net
Imports Npgsql
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization
Imports System.Web
Imports System.Windows.Forms
Partial Public Class SyncDb
    Partial Private Class RestClient

        Public Async Function DelJson(url As String, Optional debug As Boolean = False) As Task(Of Response)
            Return Await DelJson(MakeUrl(url), debug)
        End Function

        Public Async Function DelJson(url As String, params As String(,), Optional debug As Boolean = False) As Task(Of Response)
            Dim builder As UriBuilder = MakeUrl(url)
            ' The query already in the URL is passed to MakeQueryString along with params, and its
            ' return value becomes the whole query, so existing parameters survive only through
            ' that call.
            builder.Query = MakeQueryString(params, builder.Query)
            Return Await DelJson(builder, debug)
        End Function

        ''' <summary>
        ''' All DELETE overloads end here, and no content is attached, so the URL carries all the
        ''' data.
        ''' </summary>
        Public Async Function DelJson(url As UriBuilder, Optional debug As Boolean = False) As Task(Of Response)
            Return Await SendJson(MakeRequest(HttpMethod.Delete, url), False, debug)
        End Function

        Public Async Function PostJson(url As String, Optional debug As Boolean = False) As Task(Of Response)
            Return Await PostJson(MakeUrl(url), debug)
        End Function

        Public Async Function PostJson(url As String, params As String(,), Optional debug As Boolean = False) As Task(Of Response)
            Dim builder As UriBuilder = MakeUrl(url)
            builder.Query = MakeQueryString(params, builder.Query)
            Return Await PostJson(builder, debug)
        End Function

        Public Async Function PostJson(url As UriBuilder, Optional debug As Boolean = False) As Task(Of Response)
            Return Await SendJson(MakeRequest(HttpMethod.Post, url), False, debug)
        End Function

        Public Async Function PostJsonBody(Of TBody)(url As String, body As TBody, Optional debug As Boolean = False) As Task(Of Response)
            Return Await PostJsonBody(Of TBody)(MakeUrl(url), body, debug)
        End Function

        Public Async Function PostJsonBody(Of TBody)(url As String, params As String(,), body As TBody, Optional debug As Boolean = False) As Task(Of Response)
            Dim builder As UriBuilder = MakeUrl(url)
            builder.Query = MakeQueryString(params, builder.Query)
            Return Await PostJsonBody(Of TBody)(builder, body, debug)
        End Function

        Public Async Function PostJsonBody(Of TBody)(url As UriBuilder, body As TBody, Optional debug As Boolean = False) As Task(Of Response)
            Dim request As HttpRequestMessage = MakeRequest(HttpMethod.Post, url)
            ' Passing Nothing for media type and options leaves both to JsonContent's defaults,
            ' which send application/json.
            request.Content = JsonContent.Create(Of TBody)(body, Nothing, Nothing)
            Return Await SendJson(request, False, debug)
        End Function

        Public Delegate Sub AuthFailEventHandler(sender As RestClient)
        Public Delegate Sub OnErrorEventHandler(sender As RestClient, text As String)
        Public Delegate Sub PrintLogEventHandler(sender As RestClient, text As String)
        ''' <summary>
        ''' The Task(Of Boolean) return lets a handler do asynchronous work on the request before
        ''' reporting its result.
        ''' </summary>
        Public Delegate Function ProcessRequestCallback(request As HttpRequestMessage) As Task(Of Boolean)

        ''' <summary>
        ''' JsonDocument is IDisposable, so whoever receives a Response is left holding Json to
        ''' dispose.
        ''' </summary>
        Public Structure Response
            Public Json As JsonDocument
            Public Status As HttpStatusCode
        End Structure

    End Class

    Partial Private Class DbHiDoctor

        ''' <summary>
        ''' These events reuse the delegate types declared under RestClient, so handlers receive a
        ''' RestClient-typed sender.
        ''' </summary>
        Public Event PrintLog As PrintLogEventHandler
        Public Event OnError As OnErrorEventHandler

        Private gDbM As DbManager
    End Class

End Class
