' Lets the user pick image files, preview one, choose an output format and quality, and
' batch-convert them locally with ImageSharp. The whole window is built in code: the constructor
' calls BuildUi, which creates every control and attaches the handlers. The handlers share a few
' fields. selectedFiles and fileList are kept index-aligned, formatBox holds the chosen format
' name, and outputFolder picks where files go. Previews and conversions both decode on the thread
' pool and update controls only after their awaits return to the UI thread, so the window stays
' responsive during long work.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports SixLabors.ImageSharp
Imports SixLabors.ImageSharp.Formats
Imports SixLabors.ImageSharp.Formats.Bmp
Imports SixLabors.ImageSharp.Formats.Gif
Imports SixLabors.ImageSharp.Formats.Jpeg
Imports SixLabors.ImageSharp.Formats.Png
Imports SixLabors.ImageSharp.Formats.Tiff
Imports SixLabors.ImageSharp.Formats.Webp
Imports Color = System.Windows.Media.Color
Imports Image = System.Windows.Controls.Image

Public Class ImageConverterWindow
    Inherits Window

    ''' <summary>
    ''' Full source paths, kept in the same order as fileList items, which show only file names.
    ''' PreviewSelection maps a list index straight into this list, so both must always be added to
    ''' and cleared together.
    ''' </summary>
    Private ReadOnly selectedFiles As New List(Of String)
    Private ReadOnly fileList As New ListBox()
    ''' <summary>
    ''' Holds the chosen format as one of the strings "JPG", "PNG", "WEBP", "BMP", "GIF" or "TIFF".
    ''' The format cards write SelectedItem, and ConvertImagesAsync reads it and passes it unchanged
    ''' to ConvertOne.
    ''' </summary>
    Private ReadOnly formatBox As New ComboBox()
    Private ReadOnly qualitySlider As New Slider()
    Private ReadOnly qualityText As New TextBlock()
    Private ReadOnly preview As New Image()
    Private ReadOnly previewInfo As New TextBlock()
    Private ReadOnly statusText As New TextBlock()
    Private ReadOnly progress As New ProgressBar()
    Private ReadOnly outputText As New TextBlock()
    ''' <summary>
    ''' Nothing (or whitespace) means each converted file is written beside its source; ConvertOne
    ''' applies that rule per file.
    ''' </summary>
    Private outputFolder As String = Nothing

    Private ReadOnly navy As Brush = New SolidColorBrush(Color.FromRgb(6, 17, 29))
    Private ReadOnly panel As Brush = New SolidColorBrush(Color.FromRgb(12, 31, 49))
    Private ReadOnly cyan As Brush = New SolidColorBrush(Color.FromRgb(61, 190, 255))
    Private ReadOnly muted As Brush = New SolidColorBrush(Color.FromRgb(164, 187, 207))

    Public Sub New()
        Title = "TELVITIA Tools - Image Converter"
        Width = 1280
        Height = 760
        MinWidth = 1050
        MinHeight = 620
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = navy
        Content = BuildUi()
    End Sub

    ''' <summary>
    ''' Shared style for the toolbar and convert buttons; the right margin of 10 spaces toolbar
    ''' buttons apart, and callers override Margin or Height where needed.
    ''' </summary>
    Private Function MakeButton(label As String, color As Color) As Button
        Return New Button() With {
            .Content = label,
            .Height = 40,
            .Padding = New Thickness(18, 0, 18, 0),
            .Margin = New Thickness(0, 0, 10, 0),
            .FontWeight = FontWeights.Bold,
            .Foreground = Brushes.White,
            .Background = New SolidColorBrush(color),
            .BorderThickness = New Thickness(0),
            .Cursor = Cursors.Hand
        }
    End Function

    ''' <summary>
    ''' Rounded panel used for the three main columns; its right margin of 12 forms the gap between
    ''' columns, which is why the last (settings) card resets Margin to 0.
    ''' </summary>
    Private Function Card(titleText As String) As Border
        Return New Border() With {
            .Background = panel,
            .CornerRadius = New CornerRadius(12),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(31, 88, 126)),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(16),
            .Margin = New Thickness(0, 0, 12, 0)
        }
    End Function

    ''' <summary>
    ''' Builds a four-row root grid: header, toolbar, a star-sized main area that takes all leftover
    ''' height, and the status/convert bar.
    ''' </summary>
    Private Function BuildUi() As UIElement
        Dim root As New Grid() With {.Margin = New Thickness(22)}
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim top As New StackPanel() With {.Margin = New Thickness(0, 0, 0, 20)}
        top.Children.Add(New TextBlock() With {.Text = "IMAGE CONVERTER", .FontSize = 32, .FontWeight = FontWeights.Bold, .Foreground = Brushes.White})
        top.Children.Add(New TextBlock() With {.Text = "Convert images in batches - fast, local and private", .FontSize = 14, .Foreground = muted})
        root.Children.Add(top)

        Dim toolbar As New Border() With {.Background = panel, .CornerRadius = New CornerRadius(12), .Padding = New Thickness(16), .Margin = New Thickness(0, 0, 0, 16)}
        Dim toolbarStack As New WrapPanel() With {.Orientation = Orientation.Horizontal}
        toolbar.Child = toolbarStack
        Dim addButton = MakeButton("+ SELECT IMAGES", Color.FromRgb(26, 153, 255))
        AddHandler addButton.Click, AddressOf AddImages
        toolbarStack.Children.Add(addButton)
        Dim clearButton = MakeButton("CLEAR LIST", Color.FromRgb(44, 69, 91))
        ' Clears the path list and the display list together so their indexes stay aligned; the
        ' chosen output folder and the progress bar keep their values.
        AddHandler clearButton.Click, Sub(s, e)
                                          selectedFiles.Clear()
                                          fileList.Items.Clear()
                                          preview.Source = Nothing
                                          previewInfo.Text = "Select images to preview"
                                          statusText.Text = "Ready"
                                      End Sub
        toolbarStack.Children.Add(clearButton)
        Dim folderButton = MakeButton("OUTPUT FOLDER", Color.FromRgb(29, 106, 155))
        folderButton.Margin = New Thickness(6, 0, 0, 0)
        AddHandler folderButton.Click, AddressOf ChooseFolder
        toolbarStack.Children.Add(folderButton)
        ' These names must match the Select Case labels in ConvertOne exactly, because Select Case
        ' on strings is case-sensitive here. SelectedItem is set before the SelectionChanged
        ' handler is attached further down, so that handler does not run for this default.
        formatBox.Items.Add("JPG")
        formatBox.Items.Add("PNG")
        formatBox.Items.Add("WEBP")
        formatBox.Items.Add("BMP")
        formatBox.Items.Add("GIF")
        formatBox.Items.Add("TIFF")
        formatBox.SelectedItem = "PNG"
        Grid.SetRow(toolbar, 1)
        root.Children.Add(toolbar)

        Dim main As New Grid()
        ' Star ratios 0.78 : 1.65 : 1 give the preview the widest column; with 1000 px available
        ' the columns get about 227, 481 and 292 px.
        main.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.78, GridUnitType.Star)})
        main.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.65, GridUnitType.Star)})
        main.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim files = Card("FILES")
        Dim fileStack As New Grid()
        fileStack.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        fileStack.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        fileStack.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        fileStack.Children.Add(New TextBlock() With {.Text = "SELECTED IMAGES", .Foreground = Brushes.White, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)})
        fileList.Background = New SolidColorBrush(Color.FromRgb(8, 24, 39))
        fileList.Foreground = Brushes.White
        fileList.BorderThickness = New Thickness(0)
        AddHandler fileList.SelectionChanged, AddressOf PreviewSelection
        Grid.SetRow(fileList, 1)
        fileStack.Children.Add(fileList)
        outputText.Text = "Output: same folder as each source image"
        outputText.Foreground = muted
        outputText.TextWrapping = TextWrapping.Wrap
        outputText.Margin = New Thickness(0, 12, 0, 0)
        Grid.SetRow(outputText, 2)
        fileStack.Children.Add(outputText)
        files.Child = fileStack
        main.Children.Add(files)

        Dim previewCard = Card("PREVIEW")
        Grid.SetColumn(previewCard, 1)
        Dim previewStack As New Grid()
        previewStack.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        previewStack.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        previewStack.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        previewStack.Children.Add(New TextBlock() With {.Text = "IMAGE PREVIEW", .Foreground = Brushes.White, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)})
        Dim previewBorder As New Border() With {.Background = New SolidColorBrush(Color.FromRgb(235, 240, 245)), .CornerRadius = New CornerRadius(8), .Padding = New Thickness(10)}
        preview.Stretch = Stretch.Uniform
        previewBorder.Child = preview
        Grid.SetRow(previewBorder, 1)
        previewStack.Children.Add(previewBorder)
        previewInfo.Text = "Select images to preview"
        previewInfo.Foreground = muted
        previewInfo.TextWrapping = TextWrapping.Wrap
        previewInfo.Margin = New Thickness(0, 12, 0, 0)
        Grid.SetRow(previewInfo, 2)
        previewStack.Children.Add(previewInfo)
        previewCard.Child = previewStack
        main.Children.Add(previewCard)

        Dim settings = Card("OUTPUT SETTINGS")
        settings.Margin = New Thickness(0)
        Grid.SetColumn(settings, 2)
        Dim settingsStack As New StackPanel()
        settingsStack.Children.Add(New TextBlock() With {.Text = "OUTPUT FORMAT", .Foreground = Brushes.White, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)})
        ' The six cards fill this 2×3 grid in loop order, so the rows read PNG/JPG, WEBP/BMP,
        ' TIFF/GIF.
        Dim formatGrid As New Primitives.UniformGrid() With {.Columns = 2, .Rows = 3}
        ' Case-insensitive maps from format name to its card border and checkmark badge, letting
        ' the formatBox handler restyle every card without walking the visual tree.
        Dim formatButtons As New Dictionary(Of String, Border)(StringComparer.OrdinalIgnoreCase)
        Dim formatBadges As New Dictionary(Of String, TextBlock)(StringComparer.OrdinalIgnoreCase)
        For Each fmt As String In {"PNG", "JPG", "WEBP", "BMP", "TIFF", "GIF"}
            Dim subtitle As String = ""
            Dim detail As String = ""
            Dim markerColor As Color
            Select Case fmt
                Case "PNG"
                    subtitle = "High Quality"
                    detail = "Transparency"
                    markerColor = Color.FromRgb(57, 187, 255)
                Case "JPG"
                    subtitle = "Smaller Size"
                    detail = "Best for Web"
                    markerColor = Color.FromRgb(255, 138, 91)
                Case "WEBP"
                    subtitle = "Modern Format"
                    detail = "Smaller Size"
                    markerColor = Color.FromRgb(55, 218, 154)
                Case "BMP"
                    subtitle = "High Quality"
                    detail = "Large Size"
                    markerColor = Color.FromRgb(145, 175, 250)
                Case "TIFF"
                    subtitle = "Print Ready"
                    detail = "High Quality"
                    markerColor = Color.FromRgb(171, 112, 246)
                ' Only GIF reaches this branch, since the loop array holds six fixed names and the
                ' other five have their own cases.
                Case Else
                    subtitle = "Animated"
                    detail = "1st Frame"
                    markerColor = Color.FromRgb(246, 104, 167)
            End Select
            Dim buttonCard As New Border() With {.Background = New SolidColorBrush(Color.FromRgb(17, 45, 68)), .BorderBrush = New SolidColorBrush(Color.FromRgb(29, 72, 102)), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(9), .Margin = New Thickness(4), .Padding = New Thickness(8), .Height = 91}
            Dim cardGrid As New Grid()
            cardGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(39)})
            cardGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            Dim markerBorder As New Border() With {.Width = 33, .Height = 39, .CornerRadius = New CornerRadius(5), .Background = New SolidColorBrush(markerColor), .VerticalAlignment = VerticalAlignment.Center}
            ' Four-letter names (WEBP, TIFF) get 9 pt and three-letter names get 10 pt, so they
            ' fit inside the 33-px-wide marker.
            Dim formatLabel As New TextBlock() With {.Text = fmt, .FontSize = If(fmt.Length > 3, 9, 10), .FontWeight = FontWeights.Bold, .Foreground = Brushes.Black, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
            markerBorder.Child = formatLabel
            cardGrid.Children.Add(markerBorder)
            Dim infoStack As New StackPanel() With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(4, 0, 0, 0)}
            infoStack.Children.Add(New TextBlock() With {.Text = fmt, .Foreground = Brushes.White, .FontSize = 13, .FontWeight = FontWeights.Bold})
            infoStack.Children.Add(New TextBlock() With {.Text = subtitle, .Foreground = muted, .FontSize = 10, .TextTrimming = TextTrimming.CharacterEllipsis})
            infoStack.Children.Add(New TextBlock() With {.Text = detail, .Foreground = muted, .FontSize = 10, .TextTrimming = TextTrimming.CharacterEllipsis})
            Grid.SetColumn(infoStack, 1)
            cardGrid.Children.Add(infoStack)
            ' Checkmark badge, collapsed until its format is selected; it has no column set, so it
            ' sits top-right within the 39-px marker column.
            Dim badge As New TextBlock() With {.Text = ChrW(&H2713), .Foreground = Brushes.White, .Background = New SolidColorBrush(Color.FromRgb(0, 150, 255)), .FontSize = 12, .FontWeight = FontWeights.Bold, .Padding = New Thickness(4, 0, 4, 1), .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Top, .Visibility = Visibility.Collapsed}
            cardGrid.Children.Add(badge)
            buttonCard.Child = cardGrid
            ' Tag carries the format name so the shared click lambda can read back which card was
            ' pressed.
            Dim formatButton As New Button() With {.Content = buttonCard, .Tag = fmt, .Padding = New Thickness(0), .Background = Brushes.Transparent, .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand, .HorizontalContentAlignment = HorizontalAlignment.Stretch, .VerticalContentAlignment = VerticalAlignment.Stretch}
            AddHandler formatButton.Click, Sub(sender, args)
                                                ' A click only changes formatBox.SelectedItem; all
                                                ' restyling happens in formatBox's SelectionChanged
                                                ' handler, so the cards and the combo box stay in
                                                ' step through one code path.
                                                formatBox.SelectedItem = CStr(DirectCast(sender, Button).Tag)
                                            End Sub
            formatButtons(fmt) = buttonCard
            formatBadges(fmt) = badge
            formatGrid.Children.Add(formatButton)
        Next
        ' Restyles every card on each change: the selected one gets a darker fill, a 2-px cyan
        ' border and a visible badge, and all others revert to the default fill, 1-px border and
        ' hidden badge.
        AddHandler formatBox.SelectionChanged, Sub(sender, args)
                                                  For Each entry As KeyValuePair(Of String, Border) In formatButtons
                                                      Dim isSelected As Boolean = String.Equals(entry.Key, CStr(formatBox.SelectedItem), StringComparison.OrdinalIgnoreCase)
                                                      entry.Value.Background = New SolidColorBrush(If(isSelected, Color.FromRgb(12, 53, 82), Color.FromRgb(17, 45, 68)))
                                                      entry.Value.BorderBrush = If(isSelected, cyan, New SolidColorBrush(Color.FromRgb(29, 72, 102)))
                                                      entry.Value.BorderThickness = New Thickness(If(isSelected, 2, 1))
                                                      formatBadges(entry.Key).Visibility = If(isSelected, Visibility.Visible, Visibility.Collapsed)
                                                  Next
                                              End Sub
        ' Applies the selected style to PNG by hand, because its selection was made before the
        ' handler above existed and so never triggered it.
        formatButtons("PNG").Background = New SolidColorBrush(Color.FromRgb(12, 53, 82))
        formatButtons("PNG").BorderBrush = cyan
        formatButtons("PNG").BorderThickness = New Thickness(2)
        formatBadges("PNG").Visibility = Visibility.Visible
        settingsStack.Children.Add(formatGrid)
        settingsStack.Children.Add(New TextBlock() With {.Text = "QUALITY", .Foreground = Brushes.White, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 20, 0, 8)})
        ' Range 10–100 with a default of 90. ConvertOne passes this value only to the JPG and WEBP
        ' encoders. Because snapping is not enabled, values are continuous, and CInt rounds them
        ' half to even: 72.5 becomes 72, while 73.5 becomes 74.
        qualitySlider.Minimum = 10
        qualitySlider.Maximum = 100
        qualitySlider.Value = 90
        qualitySlider.TickFrequency = 5
        qualitySlider.Margin = New Thickness(0, 0, 0, 6)
        AddHandler qualitySlider.ValueChanged, Sub(sender, args)
                                                   qualityText.Text = CInt(qualitySlider.Value).ToString() & "%"
                                               End Sub
        settingsStack.Children.Add(qualitySlider)
        ' Set by hand because Value was assigned before the ValueChanged handler was attached, so
        ' the handler never wrote the initial text.
        qualityText.Text = "90%"
        qualityText.Foreground = cyan
        qualityText.FontWeight = FontWeights.Bold
        settingsStack.Children.Add(qualityText)
        settingsStack.Children.Add(New TextBlock() With {.Text = "Quality applies to JPG and WEBP. PNG and lossless formats keep their own encoding.", .Foreground = muted, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 14, 0, 0)})
        ' Wraps the settings stack in a ScrollViewer so the six cards and the quality controls can
        ' scroll when the window is short.
        Dim scrollable As Border = settings
        Dim scrollViewer As New ScrollViewer()
        scrollViewer.Content = settingsStack
        scrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        scrollable.Child = scrollViewer
        main.Children.Add(settings)

        Grid.SetRow(main, 2)
        root.Children.Add(main)

        Dim bottom As New Grid() With {.Margin = New Thickness(0, 18, 0, 0)}
        bottom.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        bottom.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        ' Status text and progress bar take the star column; the convert button sits in the
        ' auto-sized column on the right.
        Dim statusPanel As New StackPanel() With {.Margin = New Thickness(0, 0, 18, 0)}
        statusText.Text = "Ready - select images to begin"
        statusText.Foreground = cyan
        statusText.Margin = New Thickness(0, 0, 0, 8)
        statusPanel.Children.Add(statusText)
        progress.Minimum = 0
        progress.Maximum = 100
        progress.Height = 8
        progress.Foreground = cyan
        statusPanel.Children.Add(progress)
        bottom.Children.Add(statusPanel)
        Dim convertButton = MakeButton("CONVERT IMAGES", Color.FromRgb(255, 103, 0))
        convertButton.Height = 48
        ' ConvertImagesAsync is an Async Sub event handler; its exceptions per file are caught
        ' inside the loop.
        AddHandler convertButton.Click, AddressOf ConvertImagesAsync
        Grid.SetColumn(convertButton, 1)
        bottom.Children.Add(convertButton)
        Grid.SetRow(bottom, 3)
        root.Children.Add(bottom)
        Return root
    End Function

    ''' <summary>
    ''' Shows the dialog owned by this window first. If that raises InvalidOperationException, it
    ''' retries without an owner. Any other failure shows a warning and returns False. Cancel (a
    ''' Nothing result) also becomes False through GetValueOrDefault.
    ''' </summary>
    Private Function ShowOpenFileDialogSafe(dlg As OpenFileDialog) As Boolean
        Try
            Return dlg.ShowDialog(Me).GetValueOrDefault(False)
        Catch ex As InvalidOperationException
            Try
                Return dlg.ShowDialog().GetValueOrDefault(False)
            Catch innerEx As Exception
                MessageBox.Show("File picker could not be opened." & Environment.NewLine & innerEx.Message, "TELVITIA Tools", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End Try
        Catch outerEx As Exception
            MessageBox.Show("File picker could not be opened." & Environment.NewLine & outerEx.Message, "TELVITIA Tools", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same owner-then-ownerless fallback as ShowOpenFileDialogSafe, for the folder picker.
    ''' </summary>
    Private Function ShowOpenFolderDialogSafe(dlg As OpenFolderDialog) As Boolean
        Try
            Return dlg.ShowDialog(Me).GetValueOrDefault(False)
        Catch ex As InvalidOperationException
            Try
                Return dlg.ShowDialog().GetValueOrDefault(False)
            Catch innerEx As Exception
                MessageBox.Show("Folder picker could not be opened." & Environment.NewLine & innerEx.Message, "TELVITIA Tools", MessageBoxButton.OK, MessageBoxImage.Warning)
                Return False
            End Try
        Catch outerEx As Exception
            MessageBox.Show("Folder picker could not be opened." & Environment.NewLine & outerEx.Message, "TELVITIA Tools", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends newly picked files, skipping paths already listed. If nothing is selected yet, it
    ''' selects the first item, which raises SelectionChanged and loads a preview.
    ''' </summary>
    Private Sub AddImages(sender As Object, e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog() With {.Title = "Select images to convert", .Multiselect = True, .Filter = "Images|*.jpg;*.jpeg;*.png;*.webp;*.bmp;*.gif;*.tif;*.tiff|All files|*.*"}
        If ShowOpenFileDialogSafe(dlg) Then
            For Each file As String In dlg.FileNames
                ' The duplicate check compares full paths ignoring case, so two files with the
                ' same name in different folders are both kept and show identical names in the
                ' list.
                If Not selectedFiles.Contains(file, StringComparer.OrdinalIgnoreCase) Then
                    selectedFiles.Add(file)
                    fileList.Items.Add(Path.GetFileName(file))
                End If
            Next
            ' Reports the total list size, not just the files added by this pick.
            statusText.Text = selectedFiles.Count.ToString() & " image(s) selected"
            If fileList.SelectedIndex < 0 AndAlso fileList.Items.Count > 0 Then fileList.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The chosen folder applies to every later conversion until another folder is picked;
    ''' cancelling leaves the previous choice in place.
    ''' </summary>
    Private Sub ChooseFolder(sender As Object, e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFolderDialog() With {.Title = "Select converted images folder"}
        If ShowOpenFolderDialogSafe(dlg) Then
            outputFolder = dlg.FolderName
            outputText.Text = "Output: " & outputFolder
        End If
    End Sub

    ''' <summary>
    ''' Shared and free of window state, so it can run on the thread pool. target must be one of the
    ''' six uppercase names; anything else throws before any file is touched, and the caller records
    ''' that as a failed file.
    ''' </summary>
    Private Shared Sub ConvertOne(source As String, target As String, quality As Integer, outputFolder As String)
        Dim ext As String
        Select Case target
            Case "JPG" : ext = ".jpg"
            Case "PNG" : ext = ".png"
            Case "WEBP" : ext = ".webp"
            Case "BMP" : ext = ".bmp"
            Case "GIF" : ext = ".gif"
            Case "TIFF" : ext = ".tiff"
            Case Else : Throw New InvalidOperationException("Unsupported format: " & target)
        End Select

        ' CreateDirectory does nothing if the folder already exists and creates missing parents
        ' otherwise.
        Dim folder As String = If(String.IsNullOrWhiteSpace(outputFolder), Path.GetDirectoryName(source), outputFolder)
        Directory.CreateDirectory(folder)
        Dim baseName As String = Path.GetFileNameWithoutExtension(source)
        Dim outputPath As String = Path.Combine(folder, baseName & ext)
        ' Avoids overwriting the source or an existing file. Converting photo.png to PNG in the
        ' same folder gives photo_converted.png, then photo_converted_2.png, _3 and so on if those
        ' exist. Likewise, a.jpg and a.bmp both converted to PNG yield a.png and then
        ' a_converted.png.
        If String.Equals(Path.GetFullPath(source), Path.GetFullPath(outputPath), StringComparison.OrdinalIgnoreCase) OrElse File.Exists(outputPath) Then
            outputPath = Path.Combine(folder, baseName & "_converted" & ext)
            Dim i As Integer = 2
            While File.Exists(outputPath)
                outputPath = Path.Combine(folder, baseName & "_converted_" & i.ToString() & ext)
                i += 1
            End While
        End If

        ' Image.Load detects the input format from the file content rather than its extension. The
        ' encoder choice below covers the same six names as the extension switch, so one branch
        ' always runs.
        Using sourceImage As SixLabors.ImageSharp.Image = SixLabors.ImageSharp.Image.Load(source)
            Select Case target
                Case "JPG"
                    ' JpegEncoder and WebpEncoder both take quality on a 1–100 scale, and the
                    ' slider's 10–100 stays inside it.
                    sourceImage.Save(outputPath, New JpegEncoder() With {.Quality = quality})
                Case "PNG"
                    sourceImage.Save(outputPath, New PngEncoder())
                Case "WEBP"
                    sourceImage.Save(outputPath, New WebpEncoder() With {.Quality = quality})
                Case "BMP"
                    sourceImage.Save(outputPath, New BmpEncoder())
                Case "GIF"
                    sourceImage.Save(outputPath, New GifEncoder())
                Case "TIFF"
                    sourceImage.Save(outputPath, New TiffEncoder())
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Decodes the selected file with ImageSharp on the thread pool and re-encodes it to PNG bytes,
    ''' so WPF's BitmapImage only ever decodes PNG whatever the source format. It also captures the
    ''' image's pixel size for the info line.
    ''' </summary>
    Private Async Sub PreviewSelection(sender As Object, e As SelectionChangedEventArgs)
        Dim index As Integer = fileList.SelectedIndex
        ' Index is -1 when the list is cleared or loses its selection; returning leaves whatever
        ' the clear handler set.
        If index < 0 OrElse index >= selectedFiles.Count Then Return
        Dim filePath As String = selectedFiles(index)
        previewInfo.Text = "Loading preview..."
        Try
            Dim decoded = Await Task.Run(Function()
                                             Using img As SixLabors.ImageSharp.Image = SixLabors.ImageSharp.Image.Load(filePath)
                                                 Using ms As New MemoryStream()
                                                     img.SaveAsPng(ms)
                                                     Return Tuple.Create(ms.ToArray(), img.Width, img.Height)
                                                 End Using
                                             End Using
                                         End Function)
            ' Drops a stale result. If the user picked another item while this decode ran, the
            ' newer preview must not be overwritten by this older one.
            If index <> fileList.SelectedIndex Then Return
            Dim bitmap As New BitmapImage()
            Using memory As New MemoryStream(decoded.Item1)
                bitmap.BeginInit()
                ' OnLoad reads the whole stream during EndInit, which is what allows the
                ' MemoryStream to be disposed right after. Freeze then makes the bitmap immutable.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.StreamSource = memory
                bitmap.EndInit()
            End Using
            bitmap.Freeze()
            preview.Source = bitmap
            ' Size is bytes / 1024 with one decimal; 153600 bytes shows as 150.0 KB. The length is
            ' read from disk on the UI thread.
            previewInfo.Text = $"{Path.GetFileName(filePath)}   |   {decoded.Item2} x {decoded.Item3} px   |   {(New FileInfo(filePath).Length / 1024.0):0.0} KB"
        Catch ex As Exception
            preview.Source = Nothing
            previewInfo.Text = "Preview unavailable: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Snapshots the format, quality, file list and output folder before the first await. Edits
    ''' made while the batch runs therefore don't affect it. Files are converted one at a time, each
    ''' on the thread pool, and status and progress are updated on the UI thread between awaits.
    ''' </summary>
    Private Async Sub ConvertImagesAsync(sender As Object, e As RoutedEventArgs)
        If selectedFiles.Count = 0 Then
            MessageBox.Show("Select images first.", "TELVITIA Tools", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim clickedButton = TryCast(sender, Button)
        ' Disabling the clicked button blocks a second overlapping batch from it; Finally
        ' re-enables it even if the summary step throws.
        If clickedButton IsNot Nothing Then clickedButton.IsEnabled = False
        Dim target As String = CStr(formatBox.SelectedItem)
        Dim quality As Integer = CInt(qualitySlider.Value)
        Dim sources = selectedFiles.ToArray()
        Dim outputFolder As String = Me.outputFolder
        Dim completed As Integer = 0
        Dim errors As New List(Of String)()
        progress.Value = 0
        Try
            For i As Integer = 0 To sources.Length - 1
                Dim source As String = sources(i)
                statusText.Text = $"Converting {i + 1} of {sources.Length}: {Path.GetFileName(source)}"
                ' The per-file Try records a failure under the file's name and keeps going, so one
                ' bad image doesn't stop the batch.
                Try
                    Await Task.Run(Sub() ConvertOne(source, target, quality, outputFolder))
                    completed += 1
                Catch ex As Exception
                    errors.Add(Path.GetFileName(source) & ": " & ex.Message)
                End Try
                ' Progress counts processed files, failed ones included; with 3 files it reads
                ' 33.3, 66.7 and then 100.
                progress.Value = (i + 1) * 100.0 / sources.Length
            Next
            statusText.Text = $"Complete: {completed} converted, {errors.Count} failed"
            If errors.Count > 0 Then
                ' Only the first 12 error lines are shown, while the status line above counts
                ' every failure.
                MessageBox.Show(String.Join(Environment.NewLine, errors.Take(12)), "Conversion issues", MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                MessageBox.Show($"{completed} image(s) converted successfully.", "TELVITIA Tools", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Finally
            If clickedButton IsNot Nothing Then clickedButton.IsEnabled = True
        End Try
    End Sub
End Class
