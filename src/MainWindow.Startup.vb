' Builds the main window, keeps it hidden while start-up runs, and gates it behind an email
' sign-in before the application and its sidebar advertisement are shown. The constructor sets
' window properties and content, then the Loaded handler runs the steps in order: update check,
' silent check of a saved session, login dialog if still needed, reveal, advertisement fetch. The
' login email is kept in a per-user text file that the load, save and clear helpers share, and a
' hashed machine identifier is derived from the registry. Every file, registry and process step
' swallows its own exceptions and falls back to a default instead of stopping start-up.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Net.Http
Imports Microsoft.Win32
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports System.Threading
Imports System.Security.Cryptography

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Scale factors for the two canvases at zoom 1; at 0.22 a 1000 mm roll width becomes 220
    ''' units.
    ''' </summary>
    Private Const PreviewPxPerMm As Double = 0.22
    Private Const NestPreviewPxPerMm As Double = 0.22
    Private Const NestMarginMm As Double = 5.0
    ''' <summary>
    ''' Keys compare case-insensitively, so "svg nesting" and "SVG Nesting" reach the same entry.
    ''' </summary>
    Private ReadOnly navigationButtons As New Dictionary(Of String, Border)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly moduleHost As New ContentControl()
    ''' <summary>
    ''' The starting module name; it must match a key used in the navigation and view dictionaries
    ''' to resolve.
    ''' </summary>
    Private activeModule As String = "SVG Nesting"
    Private ReadOnly moduleViews As New Dictionary(Of String, UIElement)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' SYVELIN_BACKEND_URL points the backend and the ad service at another address, such as the
    ''' stand-in in stubs/Backend; without it each keeps its own.
    ''' </summary>
    Private Shared ReadOnly BackendBaseUrl As String = BackendSetting("https://backend.example")
    ''' <summary>
    ''' Both settings read the same variable, so setting it sends the backend and the ad service to
    ''' one shared address.
    ''' </summary>
    Private Shared ReadOnly AdServiceBaseUrl As String = BackendSetting("https://service.example")

    ''' <summary>
    ''' Surrounding spaces and every trailing slash are removed, so a value ending in "//" keeps no
    ''' slash and callers can append paths that start with "/". An empty or blank variable falls
    ''' back to the given default.
    ''' </summary>
    Private Shared Function BackendSetting(defaultUrl As String) As String
        Dim setting = Environment.GetEnvironmentVariable("SYVELIN_BACKEND_URL")
        Return If(String.IsNullOrWhiteSpace(setting), defaultUrl, setting.Trim().TrimEnd("/"c))
    End Function
    ''' <summary>
    ''' The file sits under the per-user local application data folder, so each Windows user keeps a
    ''' separate saved email.
    ''' </summary>
    Private ReadOnly loginStorePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SyveLin", "login_email.txt")
    Private isAuthenticated As Boolean = False
    Private ReadOnly sidebarAdImage As New Image()
    Private ReadOnly sidebarAdPlaceholder As New StackPanel()
    Private ReadOnly sidebarAdCard As New Border()
    Private sidebarAdClickUrl As String = String.Empty
    Private ReadOnly sourceCanvas As New Canvas()
    Private ReadOnly nestCanvas As New Canvas()
    Private ReadOnly sourceScroll As New ScrollViewer()
    Private ReadOnly nestScroll As New ScrollViewer()
    Private ReadOnly sourceZoomTransform As New ScaleTransform(1, 1)
    Private ReadOnly nestZoomTransform As New ScaleTransform(1, 1)
    Private ReadOnly txtSourceZoom As New TextBlock()
    Private ReadOnly txtNestZoom As New TextBlock()
    Private sourceZoom As Double = 1
    Private nestZoom As Double = 1
    ''' <summary>
    ''' Zoom limits shared by both canvases: at most 10x out and 50x in.
    ''' </summary>
    Private Const MinZoom As Double = 0.1
    Private Const MaxZoom As Double = 50.0
    Private ReadOnly partsList As New ListBox()
    ''' <summary>
    ''' Links a part's index to the drawn path on the source canvas, so the path can be found again
    ''' from the index.
    ''' </summary>
    Private ReadOnly sourcePathByIndex As New Dictionary(Of Integer, Shapes.Path)()
    Private ReadOnly txtRollWidth As New TextBox()
    Private ReadOnly txtGap As New TextBox()
    Private ReadOnly txtMaxLength As New TextBox()
    Private ReadOnly txtStatus As New TextBlock()
    Private ReadOnly txtSummary As New TextBlock()
    Private ReadOnly nestLoadingCard As New Border()
    Private ReadOnly nestLoadingTitle As New TextBlock()
    Private ReadOnly nestLoadingDetail As New TextBlock()
    Private ReadOnly nestLoadingBarFill As New Border()
    Private ReadOnly nestLoadingBarTransform As New TranslateTransform()
    Private ReadOnly btnNest As New Button()
    Private ReadOnly btnExport As New Button()
    ''' <summary>
    ''' Null until a document has been loaded; the current plan stays null until nesting has run.
    ''' </summary>
    Private currentSvg As SvgDocumentData = Nothing
    Private currentPlan As NestPlan = Nothing
    Private nestVariation As Integer = 0
    ''' <summary>
    ''' Theme brushes shared by the whole window and its dialogs.
    ''' </summary>
    Private ReadOnly navy As Brush = New SolidColorBrush(Color.FromRgb(6, 17, 29))
    Private ReadOnly panel As Brush = New SolidColorBrush(Color.FromRgb(12, 31, 49))
    Private ReadOnly blue As Brush = New SolidColorBrush(Color.FromRgb(26, 153, 255))
    Private ReadOnly cyan As Brush = New SolidColorBrush(Color.FromRgb(61, 190, 255))
    Private ReadOnly orange As Brush = New SolidColorBrush(Color.FromRgb(255, 103, 0))
    Private ReadOnly textWhite As Brush = Brushes.White
    Private ReadOnly muted As Brush = New SolidColorBrush(Color.FromRgb(155, 177, 199))

    ''' <summary>
    ''' Builds the title version from the entry assembly as major.minor.build. An unset build number
    ''' is -1, so version 2.3 shows as "2.3.0"; any failure or missing assembly gives "1.0.0".
    ''' </summary>
    Private Shared Function GetCurrentAppVersionText() As String
        Try
            Dim v As Version = System.Reflection.Assembly.GetEntryAssembly()?.GetName().Version
            If v IsNot Nothing Then
                Return String.Format("{0}.{1}.{2}", v.Major, v.Minor, Math.Max(0, v.Build))
            End If
        Catch
        End Try
        Return "1.0.0"
    End Function

    ''' <summary>
    ''' Sets size and placement, then builds the content before attaching Loaded, so the UI exists
    ''' by the time start-up logic runs.
    ''' </summary>
    Public Sub New()
        Title = "SyveLin v" & GetCurrentAppVersionText()
        Width = 1600
        Height = 920
        MinWidth = 1200
        MinHeight = 720
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ' Open maximized on Windows
        WindowState = WindowState.Maximized
        Background = navy
        Try
            ' The icon is read from the application folder; a missing or unreadable file leaves
            ' the default icon.
            Dim iconPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyveLin.ico")
            If IO.File.Exists(iconPath) Then
                Icon = BitmapFrame.Create(New Uri(iconPath, UriKind.Absolute))
            End If
        Catch
            ' keep default icon if local file is missing/corrupt
        End Try

        Content = BuildUi()
        AddHandler Loaded, AddressOf MainWindow_Loaded
    End Sub

    ''' <summary>
    ''' Start-up once the window is up: the window stays out of sight until sign-in is done, then
    ''' ShowMainApplication brings it back and the sidebar advertisement loads.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' All three settings are needed to hide the window fully, including from the taskbar,
        ' while sign-in is pending.
        Opacity = 0
        Visibility = Visibility.Hidden
        ShowInTaskbar = False

        ' False means the window is closing, for example a disabled build or a refused update.
        If Not Await CheckForUpdatesAsync() Then Return

        ' A saved email first gets a silent session check. A deleted session removes the stored
        ' file and clears the prefill; any other failure keeps the email so the dialog opens
        ' filled in.
        Dim savedEmail = LoadSavedLoginEmail()
        If Not String.IsNullOrWhiteSpace(savedEmail) Then
            Dim session = Await TrySavedSessionCheckAsync(savedEmail)
            If session.Success Then
                isAuthenticated = True
            ElseIf session.Deleted Then
                ClearSavedLoginEmail()
                savedEmail = String.Empty
            End If
        End If

        ' The dialog only opens when the silent check did not authenticate; cancelling it closes
        ' the window without showing the application.
        If Not isAuthenticated AndAlso Not ShowEmailLoginDialog(savedEmail) Then
            Close()
            Return
        End If

        ShowMainApplication()
        ' The advertisement loads only after the window is visible, so a slow fetch does not hold
        ' back the main UI.
        Await LoadRemoteAdvertisementAsync()
    End Sub

    ''' <summary>
    ''' Reverses the hiding done in MainWindow_Loaded and maximizes again. UpdateLayout forces a
    ''' layout pass before Activate brings the window to the front.
    ''' </summary>
    Private Sub ShowMainApplication()
        Opacity = 1
        Visibility = Visibility.Visible
        ShowInTaskbar = True
        WindowState = WindowState.Maximized
        UpdateLayout()
        Activate()
    End Sub

    ''' <summary>
    ''' Shows a borderless modal sign-in dialog and returns True only when TryRecordLogin accepts
    ''' the entered email. ShowDialog blocks until the dialog closes, so the flag set in the click
    ''' handler is already final at the return; closing by CLOSE leaves it False.
    ''' </summary>
    Private Function ShowEmailLoginDialog(prefillEmail As String) As Boolean
        Dim loginSucceeded As Boolean = False
        Dim dialog As New Window() With {.Title = "SyveLin Login"}
        dialog.Width = 430
        dialog.Height = 420
        dialog.ResizeMode = ResizeMode.NoResize
        dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        ' No window chrome plus transparency lets the rounded card border define the visible
        ' shape.
        dialog.WindowStyle = WindowStyle.None
        dialog.AllowsTransparency = True
        dialog.Background = Brushes.Transparent
        dialog.ShowInTaskbar = True

        Dim card As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(7, 23, 38)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(31, 102, 145)),
            .BorderThickness = New Thickness(1.5),
            .CornerRadius = New CornerRadius(18),
            .Padding = New Thickness(30)
        }
        ' Six auto rows stack the title, subtitle, email label, text box, hint and button row.
        Dim layout As New Grid()
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layout.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim titleText As New TextBlock() With {
            .Text = "SyveLin",
            .Foreground = Brushes.White,
            .FontSize = 30,
            .FontWeight = FontWeights.Bold,
            .HorizontalAlignment = HorizontalAlignment.Center
        }
        Grid.SetRow(titleText, 0)
        layout.Children.Add(titleText)
        Dim subTitle As New TextBlock() With {
            .Text = "Login to continue",
            .Foreground = muted,
            .FontSize = 14,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Margin = New Thickness(0, 5, 0, 24)
        }
        Grid.SetRow(subTitle, 1)
        layout.Children.Add(subTitle)
        Dim lblEmail As New TextBlock() With {
            .Text = "Email",
            .Foreground = Brushes.White,
            .FontSize = 14,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 7)
        }
        Grid.SetRow(lblEmail, 2)
        layout.Children.Add(lblEmail)
        Dim txtEmail As New TextBox() With {
            .Text = If(prefillEmail, String.Empty),
            .Height = 44,
            .FontSize = 15,
            .Padding = New Thickness(12, 8, 12, 8),
            .Background = Brushes.White,
            .Foreground = Brushes.Black,
            .BorderBrush = New SolidColorBrush(Color.FromRgb(75, 120, 155)),
            .BorderThickness = New Thickness(1),
            .VerticalContentAlignment = VerticalAlignment.Center
        }
        Grid.SetRow(txtEmail, 3)
        layout.Children.Add(txtEmail)
        Dim lblHint As New TextBlock() With {
            .Text = "First login will lock this email to this computer.",
            .Foreground = muted,
            .FontSize = 12,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 10, 0, 12)
        }
        Grid.SetRow(lblHint, 4)
        layout.Children.Add(lblHint)
        Dim buttonGrid As New Grid() With {.Margin = New Thickness(0, 8, 0, 0)}
        ' A stretching login column, a 10-unit spacer and a fixed 110-unit close column.
        buttonGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        buttonGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(10)})
        buttonGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(110)})
        Dim btnLogin As New Button() With {
            .Content = "LOGIN",
            .Height = 46,
            .Background = New SolidColorBrush(Color.FromRgb(9, 94, 168)),
            .Foreground = Brushes.White,
            .BorderThickness = New Thickness(0),
            .FontSize = 15,
            .FontWeight = FontWeights.Bold,
            .Cursor = Cursors.Hand
        }
        Grid.SetColumn(btnLogin, 0)
        buttonGrid.Children.Add(btnLogin)
        Dim btnClose As New Button() With {
            .Content = "CLOSE",
            .Height = 46,
            .Background = New SolidColorBrush(Color.FromRgb(27, 48, 66)),
            .Foreground = Brushes.White,
            .BorderBrush = New SolidColorBrush(Color.FromRgb(62, 92, 114)),
            .BorderThickness = New Thickness(1),
            .FontWeight = FontWeights.SemiBold,
            .Cursor = Cursors.Hand
        }
        Grid.SetColumn(btnClose, 2)
        buttonGrid.Children.Add(btnClose)
        Grid.SetRow(buttonGrid, 5)
        layout.Children.Add(buttonGrid)
        card.Child = layout
        dialog.Content = card
        AddHandler btnClose.Click, Sub(s, e2) dialog.Close()
        AddHandler btnLogin.Click, Sub(s, e2)
                                       Dim email = txtEmail.Text
                                       ' The dialog stays open when TryRecordLogin returns False,
                                       ' so the user can correct the email and try again.
                                       If TryRecordLogin(dialog, email) Then
                                           isAuthenticated = True
                                           loginSucceeded = True
                                           dialog.Close()
                                       End If
                                   End Sub
        AddHandler txtEmail.KeyDown, Sub(s, e2)
                                         ' Enter raises the same Click event as pressing LOGIN, so
                                         ' both paths share one check.
                                         If e2.Key = Key.Enter Then btnLogin.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
                                     End Sub
        ' Focusing and selecting the prefilled text lets the user type over a saved email straight
        ' away.
        txtEmail.Focus()
        txtEmail.SelectAll()
        dialog.ShowDialog()
        Return loginSucceeded
    End Function

    Private Sub ClearSavedLoginEmail()
        Try
            If IO.File.Exists(loginStorePath) Then IO.File.Delete(loginStorePath)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds a stable identifier by hashing the registry MachineGuid with SHA-256. When that value
    ''' can't be read, the machine name and OS version string are hashed instead, so the identifier
    ''' then changes if either changes.
    ''' </summary>
    Private Function GetMachineDeviceId() As String
        Dim source = String.Empty
        Try
            Dim machineGuid = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", Nothing)
            If machineGuid IsNot Nothing Then source = machineGuid.ToString()
        Catch
        End Try
        If String.IsNullOrWhiteSpace(source) Then
            source = Environment.MachineName & "|" & Environment.OSVersion.VersionString
        End If

        Using sha As SHA256 = SHA256.Create()
            Dim inputBytes = Encoding.UTF8.GetBytes(source)
            Dim hash = sha.ComputeHash(inputBytes)
            ' The 32-byte hash becomes 64 uppercase hex digits once the dashes are removed;
            ' keeping the first 24 gives a 29-character result after the prefix.
            Return "ARPC-" & BitConverter.ToString(hash).Replace("-", "").Substring(0, 24)
        End Using
    End Function

    ''' <summary>
    ''' Returns the trimmed file contents, or an empty string when the file is missing or can't be
    ''' read.
    ''' </summary>
    Private Function LoadSavedLoginEmail() As String
        Try
            If IO.File.Exists(loginStorePath) Then Return IO.File.ReadAllText(loginStorePath).Trim()
        Catch
        End Try
        Return String.Empty
    End Function

    Private Sub SaveLoginEmail(email As String)
        Try
            Dim folder = Path.GetDirectoryName(loginStorePath)
            If Not String.IsNullOrWhiteSpace(folder) Then Directory.CreateDirectory(folder)
            ' The email is trimmed and lower-cased before saving, so addresses differing only in
            ' case or spacing are stored the same way. Write failures are ignored.
            IO.File.WriteAllText(loginStorePath, email.Trim().ToLowerInvariant())
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Hides the ad image and shows the placeholder. The message goes into the placeholder's second
    ''' child only when it is a TextBlock; otherwise only visibility changes.
    ''' </summary>
    Private Sub ShowAdvertisementPlaceholder(message As String)
        sidebarAdImage.Visibility = Visibility.Collapsed
        sidebarAdPlaceholder.Visibility = Visibility.Visible
        If sidebarAdPlaceholder.Children.Count >= 2 Then
            Dim txt = TryCast(sidebarAdPlaceholder.Children(1), TextBlock)
            If txt IsNot Nothing Then txt.Text = message
        End If
    End Sub

    Private Sub SidebarAdCard_Click(sender As Object, e As MouseButtonEventArgs)
        If Not String.IsNullOrWhiteSpace(sidebarAdClickUrl) Then
            Try
                ' Shell execution opens the stored link with the system's default handler. An
                ' empty link does nothing, and launch errors are ignored.
                Process.Start(New ProcessStartInfo() With {.FileName = sidebarAdClickUrl, .UseShellExecute = True})
            Catch
            End Try
        End If
    End Sub
End Class
