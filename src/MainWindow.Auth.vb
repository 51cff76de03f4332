Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Windows

Partial Public Class MainWindow
    Inherits Window

#Region "Email Login"
    ''' <summary>
    ''' Posts the normalized email and this machine's device id to the session-check endpoint. Any
    ''' 2xx status counts as valid without reading the body. On any other status the body is
    ''' searched for a "deleted" flag and an "error" text, each keeping its default when absent. Any
    ''' thrown exception, including the 10-second timeout, returns Deleted = False, so callers can
    ''' tell a network failure apart from the backend rejecting the saved login.
    ''' </summary>
    Private Async Function TrySavedSessionCheckAsync(email As String) As Task(Of LoginResult)
        Try
            Using http As New HttpClient()
                http.Timeout = TimeSpan.FromSeconds(10)

                Dim payload = New Dictionary(Of String, String) From {
                    {"email", email.Trim().ToLowerInvariant()},
                    {"device_id", GetMachineDeviceId()}
                }

                Dim json = JsonSerializer.Serialize(payload)

                Using content As New StringContent(json, Encoding.UTF8, "application/json")
                    Dim response = Await http.PostAsync(BackendBaseUrl & "/api/session-check", content)

                    ' The body is read before the status check because only the failure branch
                    ' below parses it.
                    Dim body = Await response.Content.ReadAsStringAsync()

                    If response.IsSuccessStatusCode Then
                        Return New LoginResult With {
                            .Success = True,
                            .Message = "Session valid"
                        }
                    End If

                    Dim deleted = False
                    Dim errorText = "Saved login is no longer valid."

                    ' Parse errors are swallowed here so a non-JSON error body still yields a
                    ' result. If "deleted" is not a JSON boolean, GetBoolean throws, and the
                    ' default message is kept. If "deleted" parses but "error" then throws, the
                    ' parsed Deleted value survives.
                    Try
                        Using doc = JsonDocument.Parse(body)
                            Dim elDeleted As JsonElement
                            If doc.RootElement.TryGetProperty("deleted", elDeleted) Then
                                deleted = elDeleted.GetBoolean()
                            End If

                            Dim elError As JsonElement
                            If doc.RootElement.TryGetProperty("error", elError) Then
                                ' A JSON null "error" makes GetString return Nothing, so the
                                ' default text stays.
                                errorText = If(elError.GetString(), errorText)
                            End If
                        End Using
                    Catch
                    End Try

                    Return New LoginResult With {
                        .Success = False,
                        .Deleted = deleted,
                        .Message = errorText
                    }
                End Using
            End Using
        Catch
            ' Reached for connection errors, timeouts, and any failure while reading the response.
            Return New LoginResult With {
                .Success = False,
                .Deleted = False,
                .Message = "Internet/backend connection failed."
            }
        End Try
    End Function

    ''' <summary>
    ''' Called from the LOGIN click handler. The backend call runs on a worker thread, so waiting
    ''' for it cannot deadlock the UI thread. A failure is shown over the dialog.
    ''' </summary>
    Private Function TryRecordLogin(dialog As Window, email As String) As Boolean
        ' GetAwaiter().GetResult() blocks until the backend call finishes, which can take up to
        ' the 12-second timeout. It rethrows the original exception rather than an
        ' AggregateException, but TryBackendLoginAsync already turns its failures into a result.
        Dim result = Task.Run(Function() TryBackendLoginAsync(email)).GetAwaiter().GetResult()
        If result.Success Then
            ' The email is stored only after a successful login. It is passed as the caller gave
            ' it, not in the trimmed, lowercased form that was sent to the backend.
            SaveLoginEmail(email)
            Return True
        End If
        MessageBox.Show(dialog, result.Message, "SyveLin Login", MessageBoxButton.OK, MessageBoxImage.Warning)
        Return False
    End Function

    ''' <summary>
    ''' Success needs both a 2xx status and a body whose "ok" is true. A 2xx response with "ok"
    ''' false or missing falls through to the error-text extraction, as a non-2xx response does. The
    ''' payload adds the app version to the email and device id used by the session check.
    ''' </summary>
    Private Async Function TryBackendLoginAsync(email As String) As Task(Of LoginResult)
        Try
            Using http As New HttpClient()
                http.Timeout = TimeSpan.FromSeconds(12)

                Dim payload = New Dictionary(Of String, String) From {
                    {"email", email.Trim().ToLowerInvariant()},
                    {"device_id", GetMachineDeviceId()},
                    {"app_version", GetCurrentAppVersionText()}
                }

                Dim json = JsonSerializer.Serialize(payload)

                Using content As New StringContent(json, Encoding.UTF8, "application/json")
                    Dim response = Await http.PostAsync(BackendBaseUrl & "/api/login", content)
                    Dim body = Await response.Content.ReadAsStringAsync()

                    If response.IsSuccessStatusCode Then
                        ' This parse is not inside the inner Try. A 2xx body that is not valid
                        ' JSON, or an "ok" that is not a boolean, throws to the outer Catch and is
                        ' reported as a connection failure.
                        Using doc = JsonDocument.Parse(body)
                            Dim root = doc.RootElement
                            Dim ok = False
                            Dim elOk As JsonElement
                            If root.TryGetProperty("ok", elOk) Then ok = elOk.GetBoolean()

                            If ok Then
                                Return New LoginResult With {
                                    .Success = True,
                                    .Message = "Login successful"
                                }
                            End If
                        End Using
                    End If

                    ' Reached on a non-2xx status or on a 2xx status without "ok": true. The body
                    ' is parsed again here only to pull out the backend's "error" message.
                    Dim info = "Login failed."
                    Try
                        Using doc = JsonDocument.Parse(body)
                            Dim elError As JsonElement
                            If doc.RootElement.TryGetProperty("error", elError) Then
                                info = If(elError.GetString(), info)
                            End If
                        End Using
                    Catch
                    End Try

                    Return New LoginResult With {
                        .Success = False,
                        .Message = info
                    }
                End Using
            End Using
        Catch
            Return New LoginResult With {
                .Success = False,
                .Message = "Internet/backend connection failed. Please try again."
            }
        End Try
    End Function
#End Region

#Region "Versioning Backend"
    ''' <summary>
    ''' The return value tells the caller whether startup may continue. True means carry on. False
    ''' means the window was closed or an update was launched. Any exception, including an
    ''' unreachable backend or malformed JSON, is swallowed and ends at the final Return True.
    ''' </summary>
    Private Async Function CheckForUpdatesAsync() As Task(Of Boolean)
        Try
            Using http As New HttpClient()
                http.Timeout = TimeSpan.FromSeconds(10)

                Dim jsonText = Await http.GetStringAsync(BackendBaseUrl & "/api/version")

                Using doc = JsonDocument.Parse(jsonText)
                    Dim root = doc.RootElement

                    ' The default is True, so a response without "software_enabled" never blocks
                    ' the app.
                    Dim enabled = True
                    Dim elEnabled As JsonElement
                    If root.TryGetProperty("software_enabled", elEnabled) Then
                        enabled = elEnabled.GetBoolean()
                    End If

                    Dim maintenanceMessage = String.Empty
                    Dim elMaintenance As JsonElement
                    If root.TryGetProperty("maintenance_message", elMaintenance) Then
                        maintenanceMessage = If(elMaintenance.GetString(), String.Empty)
                    End If

                    ' When the software is disabled, the maintenance message or a generic text is
                    ' shown, then the window closes. This check runs before any version
                    ' comparison, so a disabled app is never offered an update.
                    If Not enabled Then
                        MessageBox.Show(
                            If(String.IsNullOrWhiteSpace(maintenanceMessage), "SyveLin is temporarily unavailable.", maintenanceMessage),
                            "SyveLin",
                            MessageBoxButton.OK,
                            MessageBoxImage.Warning
                        )
                        Me.Close()
                        Return False
                    End If

                    Dim currentVersion = String.Empty
                    Dim elVersion As JsonElement
                    If root.TryGetProperty("current_version", elVersion) Then
                        currentVersion = If(elVersion.GetString(), String.Empty).Trim()
                    End If

                    Dim updateUrl = String.Empty
                    Dim elUpdateUrl As JsonElement
                    If root.TryGetProperty("update_url", elUpdateUrl) Then
                        updateUrl = If(elUpdateUrl.GetString(), String.Empty).Trim()
                    End If

                    Dim forceUpdate = False
                    Dim elForce As JsonElement
                    If root.TryGetProperty("force_update", elForce) Then
                        forceUpdate = elForce.GetBoolean()
                    End If

                    Dim localVersionText = GetCurrentAppVersionText()
                    Dim localVersion As Version = Nothing
                    Dim remoteVersion As Version = Nothing

                    ' If either version text fails to parse, no prompt is shown. A missing
                    ' "current_version" leaves the empty string, which fails to parse.
                    If Not Version.TryParse(localVersionText, localVersion) OrElse Not Version.TryParse(currentVersion, remoteVersion) Then
                        Return True
                    End If

                    ' Version compares component by component. For example, local "1.9" against
                    ' remote "1.10" gives Minor 10 > 9, so this is an update even though a string
                    ' comparison would order them the other way. Equal or older remote versions
                    ' continue silently.
                    If remoteVersion <= localVersion Then
                        Return True
                    End If

                    Dim msg As New StringBuilder()
                    msg.AppendLine("A new version of SyveLin is available.")
                    msg.AppendLine()
                    msg.AppendLine($"Current version: {localVersionText}")
                    msg.AppendLine($"New version: {currentVersion}")
                    If Not String.IsNullOrWhiteSpace(maintenanceMessage) Then
                        msg.AppendLine()
                        msg.AppendLine(maintenanceMessage)
                    End If
                    msg.AppendLine()
                    ' Only the final sentence changes with forceUpdate. Both cases still show a
                    ' Yes/No box.
                    msg.Append(If(forceUpdate, "This update is required. Click Yes to update now.", "Would you like to update now?"))

                    Dim result = MessageBox.Show(
                        msg.ToString(),
                        $"SyveLin Update {currentVersion}",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Information
                    )

                    If result = MessageBoxResult.Yes Then
                        ' With no update URL, a forced update closes the app and an optional one
                        ' lets startup continue.
                        If String.IsNullOrWhiteSpace(updateUrl) Then
                            MessageBox.Show("The update URL is missing in the backend.", "Update unavailable", MessageBoxButton.OK, MessageBoxImage.Warning)
                            If forceUpdate Then
                                Me.Close()
                                Return False
                            End If
                            Return True
                        End If

                        ' A successful launch returns False without closing the window here. After
                        ' a failed launch, a forced update closes the window. An optional update
                        ' falls through to Return True.
                        Dim launched = Await DownloadAndLaunchUpdateAsync(updateUrl, currentVersion)
                        If launched Then
                            Return False
                        End If

                        If forceUpdate Then
                            Me.Close()
                            Return False
                        End If
                    Else
                        ' Declining a forced update closes the app. Declining an optional one
                        ' continues.
                        If forceUpdate Then
                            Me.Close()
                            Return False
                        End If
                    End If
                End Using
            End Using
        Catch
        End Try
        ' Reached after a declined optional update, after a failed optional launch, or after any
        ' swallowed exception.
        Return True
    End Function
#End Region

End Class
