' Stand-in for SyveLin's sign-in, version and ad services (GET /api/version, POST /api/login,
' POST /api/session-check, GET /api/ad), which can't be had here. An HTTP server on 127.0.0.1:
'   syvelin_backend --port 5080 [--version 1.0.0]
' The program is pointed at it with SYVELIN_BACKEND_URL=http://127.0.0.1:5080. Logins are kept in
' memory while it runs: the first login locks an email to its device_id. The ad's image is /ad.png
' and its link /ad, a small page.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text
Imports System.Text.Json

Module Program
    ''' <summary>
    ''' The ad image: a blank 1 x 1 white PNG.
    ''' </summary>
    Private ReadOnly BlankPng As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR42mP4//8/AAX+Av4zEpUUAAAAAElFTkSuQmCC")
    Private ReadOnly devicesByEmail As New ConcurrentDictionary(Of String, String)()

    Function Main(args As String()) As Integer
        Dim port = 0, version = "1.0.0"
        Dim portIndex = Array.IndexOf(args, "--port"), versionIndex = Array.IndexOf(args, "--version")
        If portIndex < 0 OrElse portIndex + 1 >= args.Length OrElse Not Integer.TryParse(args(portIndex + 1), port) OrElse port <= 0 Then
            Console.Error.WriteLine("Usage: syvelin_backend --port PORT [--version X.Y.Z]")
            Return 1
        End If
        If versionIndex >= 0 AndAlso versionIndex + 1 < args.Length Then version = args(versionIndex + 1)

        Dim baseUrl = $"http://127.0.0.1:{port}"
        Using listener As New HttpListener()
            listener.Prefixes.Add(baseUrl & "/")
            listener.Start()
            Console.WriteLine($"Listening on {baseUrl}")
            While True
                Dim context = listener.GetContext()
                Try
                    Answer(context, baseUrl, version)
                Catch ex As Exception
                    Respond(context.Response, 400, New With {.ok = False, .error = ex.Message})
                End Try
            End While
        End Using
        Return 0
    End Function

    Private Sub Answer(context As HttpListenerContext, baseUrl As String, version As String)
        Dim request = context.Request, response = context.Response
        Select Case $"{request.HttpMethod} {request.Url.AbsolutePath}"
            Case "GET /api/version"
                Respond(response, 200, New With {.software_enabled = True, .current_version = version, .update_url = "", .force_update = False, .maintenance_message = ""})
            Case "GET /api/ad"
                Respond(response, 200, New With {.active = True, .image_url = baseUrl & "/ad.png", .click_url = baseUrl & "/ad"})
            Case "GET /ad.png"
                response.ContentType = "image/png"
                response.OutputStream.Write(BlankPng)
                response.Close()
            Case "GET /ad"
                response.ContentType = "text/html; charset=utf-8"
                response.OutputStream.Write(Encoding.UTF8.GetBytes("<!DOCTYPE html><title>Advertisement</title><p>The ad's page, served by the backend stand-in.</p>"))
                response.Close()
            Case "POST /api/login"
                Dim body = ReadBody(request)
                If body.email = "" Then
                    Respond(response, 400, New With {.ok = False, .error = "Enter your email address."})
                ElseIf devicesByEmail.GetOrAdd(body.email, body.deviceId) <> body.deviceId Then
                    Respond(response, 403, New With {.ok = False, .error = "This email is locked to another computer."})
                Else
                    Respond(response, 200, New With {.ok = True})
                End If
            Case "POST /api/session-check"
                Dim body = ReadBody(request)
                Dim deviceId As String = Nothing
                If Not devicesByEmail.TryGetValue(body.email, deviceId) Then
                    Respond(response, 404, New With {.ok = False, .deleted = True, .error = "This email is not registered."})
                ElseIf deviceId <> body.deviceId Then
                    Respond(response, 403, New With {.ok = False, .deleted = False, .error = "This email is locked to another computer."})
                Else
                    Respond(response, 200, New With {.ok = True})
                End If
            Case Else
                Respond(response, 404, New With {.ok = False, .error = "Not found."})
        End Select
    End Sub

    Private Function ReadBody(request As HttpListenerRequest) As (email As String, deviceId As String)
        Using doc = JsonDocument.Parse(request.InputStream)
            Dim value As JsonElement
            Dim text = Function(name As String) If(doc.RootElement.TryGetProperty(name, value), If(value.GetString(), ""), "").Trim()
            Return (text("email").ToLowerInvariant(), text("device_id"))
        End Using
    End Function

    Private Sub Respond(response As HttpListenerResponse, status As Integer, answer As Object)
        Dim bytes = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(answer))
        response.StatusCode = status
        response.ContentType = "application/json"
        response.OutputStream.Write(bytes)
        response.Close()
    End Sub
End Module
