' Sends HTTP requests and reads JSON replies for the nested REST client, moving on through the
' configured URLs when the transport fails. The GetJson overloads build a URL with MakeUrl, add
' query parameters with MakeQueryString, wrap it in a GET with MakeRequest and pass it to
' SendJson. SendJson checks gProcessRequest before each attempt and keeps a token source in the
' shared cancellation field while the send is pending. It turns status codes into the PrintLog,
' OnError and AuthFail events and copies any "client" object from a reply into gClientInfo. The
' caller gets a Response whose Json is Nothing on any non-success status or failure.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports System.Web

Imports Npgsql
Imports NpgsqlTypes

Imports cxLiveSyncDigitalSign

Partial Public Class SyncDb

    Partial Private Class RestClient

        Public Async Function SendJson(request As HttpRequestMessage, Optional ignore404 As Boolean = False, Optional debug As Boolean = False) As Task(Of Response)
            Dim r As New Response

            ' Counts transport failures only: one attempt is allowed per entry in gUrl, so with
            ' three URLs the third HttpRequestException ends the loop and raises OnError.
            Dim retrycount As Integer = 0
            While retrycount < gUrl.Count
                ' When gProcessRequest returns False, nothing is sent and the loop exits with
                ' Status left at its default.
                If Await gProcessRequest(request) Then
                    Try
                        ' Held in the shared field only while SendAsync is pending; it is cleared
                        ' at the next step once a response arrives.
                        cancellation = New CancellationTokenSource()

                        Using r_res As HttpResponseMessage = Await gClient.SendAsync(request, cancellation.Token)

                            ' Set before the body is read, so Status is filled in even when Json
                            ' ends up Nothing.
                            r.Status = r_res.StatusCode

                            cancellation = Nothing

                            If r_res.IsSuccessStatusCode Then
                                'response from request ok

                                If debug Then
                                    ' SendAsync buffers the content by default, so reading it here
                                    ' still leaves it readable for ReadFromJsonAsync below.
                                    RaiseEvent PrintLog(Me, Await r_res.Content.ReadAsStringAsync)
                                End If

                                Try
                                    'set response result
                                    r.Json = Await r_res.Content.ReadFromJsonAsync(Of JsonDocument)
                                Catch ex As Exception
                                    ' A success reply whose body is not JSON keeps its success
                                    ' Status but returns no document.
                                    RaiseEvent OnError(Me, $"{ex.HResult} - {ex.Message}")
                                    r.Json = Nothing
                                End Try
                            Else
                                'response from request error
                                If r_res.StatusCode = Net.HttpStatusCode.Unauthorized Then
                                    'authorization error, check token
                                    Try
                                        r.Json = Await r_res.Content.ReadFromJsonAsync(Of JsonDocument)
                                    Catch ex As Exception

                                    End Try

                                    ' Raised for every 401, whatever the body held.
                                    RaiseEvent AuthFail(Me)
                                ElseIf r_res.StatusCode = Net.HttpStatusCode.NotFound And ignore404 Then

                                ElseIf r_res.StatusCode = Net.HttpStatusCode.Gone Then
                                    ' resource has been removed

                                Else
                                    'other request error
                                    RaiseEvent OnError(Me, $"request error - {CInt(r_res.StatusCode)}: {r_res.ReasonPhrase}")
                                End If

                                ' Every non-success status ends here, including a 404 ignored by
                                ' request and a 410, which raise no error event.
                                r.Json = Nothing
                            End If

                            If r.Json IsNot Nothing Then
                                'try to grab client json property and save ClientInfo property value
                                Dim clientEl As JsonElement
                                ' If the root or "client" is not an object, the call throws and
                                ' the generic handler below reports it.
                                If r.Json.RootElement.TryGetProperty("client", clientEl) Then

                                    For Each el In clientEl.EnumerateObject
                                        ' Numbers are stored as Decimal and other values through
                                        ' GetString. A boolean, object or array value makes
                                        ' GetString throw, while null stores Nothing.
                                        If el.Value.ValueKind = JsonValueKind.Number Then
                                            ' TryAdd followed by the indexer acts as an upsert, so
                                            ' each newer reply overwrites older values.
                                            If Not gClientInfo.TryAdd(el.Name, el.Value.GetDecimal()) Then
                                                gClientInfo(el.Name) = el.Value.GetDecimal()
                                            End If
                                        Else
                                            If Not gClientInfo.TryAdd(el.Name, el.Value.GetString()) Then
                                                gClientInfo(el.Name) = el.Value.GetString()
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        End Using
                    Catch ex As OperationCanceledException
                        ' Cancellation is not retried.
                        RaiseEvent OnError(Me, "download canceled")
                        r.Json = Nothing
                    Catch ex As HttpRequestException
                        retrycount += 1
                        If retrycount >= gUrl.Count Then
                            RaiseEvent OnError(Me, $"{ex.HResult} - {ex.Message}")
                        Else
                            ' Moves to the next base URL. The request is cloned because HttpClient
                            ' refuses to send the same HttpRequestMessage twice.
                            gUrlIndex += 1

                            request = CloneRequest(request)
                        End If

                        r.Json = Nothing
                        Continue While
                    Catch ex As Exception
                        RaiseEvent OnError(Me, $"{ex.HResult} - {ex.Message}")
                        r.Json = Nothing
                    End Try
                Else
                    r.Json = Nothing
                End If

                ' Every outcome except a retried transport failure leaves after a single pass.
                Exit While
            End While

            Return r
        End Function

        Public Async Function GetJson(url As String, Optional ignore404 As Boolean = False, Optional debug As Boolean = False) As Task(Of Response)
            Return Await GetJson(MakeUrl(url), ignore404, debug)
        End Function

        Public Async Function GetJson(url As String, params(,) As String, Optional ignore404 As Boolean = False, Optional debug As Boolean = False) As Task(Of Response)
            Dim builder = MakeUrl(url)
            ' The query already in the URL is handed to MakeQueryString along with the parameters.
            builder.Query = MakeQueryString(params, builder.Query)

            Return Await GetJson(builder, ignore404, debug)
        End Function

        Public Async Function GetJson(url As String, params As Dictionary(Of String, String), Optional ignore404 As Boolean = False, Optional debug As Boolean = False) As Task(Of Response)
            Dim builder = MakeUrl(url)
            builder.Query = MakeQueryString(params, builder.Query)

            Return Await GetJson(builder, ignore404, debug)
        End Function

        Public Async Function GetJson(url As UriBuilder, Optional ignore404 As Boolean = False, Optional debug As Boolean = False) As Task(Of Response)
            ' Every GetJson overload ends here as a GET sent through SendJson.
            Return Await SendJson(MakeRequest(HttpMethod.Get, url), ignore404, debug)
        End Function

    End Class

End Class
