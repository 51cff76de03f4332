Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Downloads the installer from updateUrl into the temp folder while a small owned window shows
    ''' progress, then starts a delayed launch of it and shuts the application down. It returns True
    ''' once the launch has started; on any failure it deletes the partial file, shows the error and
    ''' returns False, leaving the app running.
    ''' </summary>
    Private Async Function DownloadAndLaunchUpdateAsync(updateUrl As String, newVersion As String) As Task(Of Boolean)
        ' Owner = Me with CenterOwner keeps this window over the main window; Show rather than
        ' ShowDialog lets the awaited download below keep updating it.
        Dim progressWindow As New Window() With {
            .Title = "SyveLin Update",
            .Width = 520,
            .Height = 230,
            .ResizeMode = ResizeMode.NoResize,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .Owner = Me,
            .ShowInTaskbar = False,
            .Background = New SolidColorBrush(Color.FromRgb(&H6, &H11, &H1D))
        }

        Dim frameBorder As New Border() With {
            .Margin = New Thickness(16),
            .Padding = New Thickness(20),
            .Background = New SolidColorBrush(Color.FromRgb(&HC, &H1F, &H31)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(&H1F, &H66, &H91)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(10)
        }

        Dim contentPanel As New StackPanel()
        Dim titleText As New TextBlock() With {
            .Text = "DOWNLOADING UPDATE " & newVersion,
            .Foreground = Brushes.White,
            .FontSize = 18,
            .FontWeight = FontWeights.Bold
        }
        contentPanel.Children.Add(titleText)

        Dim statusText As New TextBlock() With {
            .Text = "Preparing download...",
            .Foreground = New SolidColorBrush(Color.FromRgb(&H9B, &HB1, &HC7)),
            .FontSize = 13,
            .Margin = New Thickness(0, 10, 0, 10)
        }
        contentPanel.Children.Add(statusText)

        Dim downloadProgressBar As New ProgressBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Height = 24,
            .Value = 0,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H1A, &H99, &HFF)),
            .Background = New SolidColorBrush(Color.FromRgb(&H7, &H18, &H27))
        }
        contentPanel.Children.Add(downloadProgressBar)

        Dim percentText As New TextBlock() With {
            .Text = "0%",
            .Foreground = New SolidColorBrush(Color.FromRgb(&H3D, &HBE, &HFF)),
            .FontSize = 14,
            .FontWeight = FontWeights.SemiBold,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 8, 0, 0)
        }
        contentPanel.Children.Add(percentText)

        frameBorder.Child = contentPanel
        progressWindow.Content = frameBorder
        progressWindow.Show()

        ' Every character outside letters, digits, dot, underscore and dash becomes an underscore,
        ' so "2.1 beta/3" gives "2.1_beta_3" and the version cannot add folders or illegal
        ' characters to the file name.
        Dim safeVersion = Regex.Replace(newVersion, "[^0-9A-Za-z._-]", "_")
        Dim installerPath = Path.Combine(Path.GetTempPath(), $"AR-PPF-Tools-Setup-v{safeVersion}.exe")
        Try
            ' A leftover file from an earlier attempt is removed first; if the delete throws, the
            ' catch below reports it and nothing is downloaded.
            If File.Exists(installerPath) Then
                File.Delete(installerPath)
            End If

            Using downloadClient As New HttpClient()
                ' Raises HttpClient's 100-second default to 30 minutes for this request.
                downloadClient.Timeout = TimeSpan.FromMinutes(30)

                ' ResponseHeadersRead returns once the headers arrive, so the body is streamed in
                ' chunks below instead of being buffered whole; EnsureSuccessStatusCode turns any
                ' non-success status into an exception for the catch.
                Using response As HttpResponseMessage = Await downloadClient.GetAsync(updateUrl, HttpCompletionOption.ResponseHeadersRead)
                    response.EnsureSuccessStatusCode()

                    ' -1 marks an unknown size when the server sends no Content-Length; the bar
                    ' then runs indeterminate and only the megabytes received so far are shown.
                    Dim totalBytes As Long = -1
                    If response.Content.Headers.ContentLength.HasValue Then
                        totalBytes = response.Content.Headers.ContentLength.Value
                    End If

                    Using responseStream As Stream = Await response.Content.ReadAsStreamAsync()
                        ' FileMode.Create truncates any existing file, and FileShare.None keeps
                        ' other processes from opening it during the write; the 81920-byte buffer
                        ' matches the chunk array, whose indices run 0 to 81919.
                        Using installerStream As New FileStream(installerPath, FileMode.Create, FileAccess.Write, FileShare.None, 81920, useAsync:=True)
                            Dim chunk(81919) As Byte
                            Dim bytesRead As Int32
                            Dim totalRead As Long = 0

                            If totalBytes <= 0 Then
                                downloadProgressBar.IsIndeterminate = True
                            End If

                            Do
                                bytesRead = Await responseStream.ReadAsync(chunk, 0, chunk.Length)
                                ' A read of zero bytes means the stream has ended.
                                If bytesRead <= 0 Then Exit Do

                                Await installerStream.WriteAsync(chunk, 0, bytesRead)
                                totalRead += bytesRead

                                ' Example: 5,242,880 of 20,971,520 bytes gives 25, shown as "25%"
                                ' and "5.0 MB of 20.0 MB"; Math.Min holds the bar at 100 if the
                                ' body is longer than the header said.
                                If totalBytes > 0 Then
                                    Dim percent = Math.Min(100, (totalRead * 100.0) / totalBytes)
                                    downloadProgressBar.Value = percent
                                    percentText.Text = percent.ToString("0") & "%"
                                    ' InvariantCulture keeps the dot as the decimal separator
                                    ' whatever the user's locale.
                                    statusText.Text = String.Format(CultureInfo.InvariantCulture, "{0:0.0} MB of {1:0.0} MB", totalRead / 1024.0 / 1024.0, totalBytes / 1024.0 / 1024.0)
                                Else
                                    statusText.Text = String.Format(CultureInfo.InvariantCulture, "Downloaded {0:0.0} MB", totalRead / 1024.0 / 1024.0)
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            End Using

            ' Progress is set to 100% here even when the size was never known.
            downloadProgressBar.IsIndeterminate = False
            downloadProgressBar.Value = 100
            percentText.Text = "100%"
            statusText.Text = "Download complete. Installer will start in 3 seconds..."

            ' A file under 1024 bytes counts as a failed download; the throw sends control to the
            ' cleanup in the catch.
            If Not File.Exists(installerPath) OrElse New FileInfo(installerPath).Length < 1024 Then
                Throw New InvalidDataException("Downloaded installer is missing or incomplete.")
            End If

            ' In the cmd line, the empty "" after start is taken as the window title, so the
            ' quoted installer path is run as the program. timeout /t 3 /nobreak gives the
            ' three-second wait the status text promises, while this process shuts down.
            Dim q As String = """"
            Dim startInfo As New ProcessStartInfo() With {
                .FileName = "cmd.exe",
                .Arguments = "/c timeout /t 3 /nobreak >nul & start " & q & q & " " & q & installerPath & q,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            Process.Start(startInfo)
            ' The short pause gives cmd time to start before the window closes and Shutdown begins
            ' ending the app.
            Await Task.Delay(350)
            progressWindow.Close()
            Application.Current.Shutdown()
            Return True
        Catch ex As Exception
            ' A failed delete is ignored so the user still sees the original download error.
            Try
                If File.Exists(installerPath) Then
                    File.Delete(installerPath)
                End If
            Catch
            End Try
            progressWindow.Close()
            MessageBox.Show(
                "Update download failed." & Environment.NewLine & Environment.NewLine & ex.Message,
                "SyveLin Update",
                MessageBoxButton.OK,
                MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fetches the ad description from AdServiceBaseUrl plus /api/ad, then its image, and shows it
    ''' in the sidebar card. An inactive ad, an empty image URL or any error, such as network
    ''' failure, timeout, malformed JSON, a wrong value type or an image that cannot be decoded,
    ''' shows the placeholder with a matching message instead.
    ''' </summary>
    Private Async Function LoadRemoteAdvertisementAsync() As Task
        Try
            Using client As New HttpClient()
                ' The ten-second limit applies to each request on this client, so the JSON and the
                ' image each get their own ten seconds.
                client.Timeout = TimeSpan.FromSeconds(10)

                Dim json As String = Await client.GetStringAsync(AdServiceBaseUrl & "/api/ad")

                Using doc As JsonDocument = JsonDocument.Parse(json)
                    Dim root = doc.RootElement
                    Dim active As Boolean = False

                    Dim activeElement As JsonElement
                    ' A missing "active" counts as inactive; a value that is not a JSON boolean
                    ' makes GetBoolean throw, which ends in the catch.
                    If root.TryGetProperty("active", activeElement) Then
                        active = activeElement.GetBoolean()
                    End If

                    If Not active Then
                        ShowAdvertisementPlaceholder("No active advertisement")
                        Return
                    End If

                    Dim imageUrl As String = String.Empty
                    Dim imageElement As JsonElement
                    If root.TryGetProperty("image_url", imageElement) Then
                        imageUrl = If(imageElement.GetString(), String.Empty)
                    End If

                    ' Reset before reading so a link from an earlier ad is not reused once this
                    ' JSON has been parsed.
                    sidebarAdClickUrl = String.Empty
                    Dim clickUrlElement As JsonElement
                    If root.TryGetProperty("click_url", clickUrlElement) Then
                        sidebarAdClickUrl = If(clickUrlElement.GetString(), String.Empty)
                    End If

                    If String.IsNullOrWhiteSpace(imageUrl) Then
                        ShowAdvertisementPlaceholder("Advertisement image unavailable")
                        Return
                    End If

                    ' The image is read whole into memory and decoded from a MemoryStream, not
                    ' loaded by URI.
                    Dim imageBytes = Await client.GetByteArrayAsync(imageUrl)

                    Using ms As New MemoryStream(imageBytes)
                        Dim bitmap As New BitmapImage()
                        bitmap.BeginInit()
                        ' OnLoad makes the bitmap read all its data during EndInit, so the stream
                        ' can be disposed when the Using ends; Freeze makes the bitmap read-only
                        ' and usable from other threads.
                        bitmap.CacheOption = BitmapCacheOption.OnLoad
                        bitmap.StreamSource = ms
                        bitmap.EndInit()
                        bitmap.Freeze()

                        sidebarAdImage.Source = bitmap
                    End Using

                    sidebarAdImage.Visibility = Visibility.Visible
                    sidebarAdPlaceholder.Visibility = Visibility.Collapsed

                    ' Without a click URL the card keeps an arrow cursor, in line with the click
                    ' handler, which does nothing for an empty URL.
                    If String.IsNullOrWhiteSpace(sidebarAdClickUrl) Then
                        sidebarAdCard.Cursor = Cursors.Arrow
                        sidebarAdCard.ToolTip = "Advertisement"
                    Else
                        sidebarAdCard.Cursor = Cursors.Hand
                        sidebarAdCard.ToolTip = "Open advertisement"
                    End If
                End Using
            End Using
        Catch
            ' Every failure gets the same generic message; the exception detail is discarded.
            ShowAdvertisementPlaceholder("Advertisement unavailable")
        End Try
    End Function

End Class
