' Builds a window where the user collects SVG and PDF files, picks one output format and an
' optional output folder, and converts each queued file with an external command-line converter.
' The paths are held in a list that stays index-aligned with the visible list box, so a selection
' in the box maps straight to a path for the size preview. The format cards, the output folder and
' the path list are shared state that the Convert handler copies before it starts. Each file is
' validated, converted on a worker thread through a child process with a timeout, and validated
' again before it counts as converted.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32

''' <summary>
''' Builds its whole content tree in code through BuildUi, called from the constructor.
''' </summary>
Public Class VectorConverterWindow
    Inherits Window

    ''' <summary>
    ''' Full paths of the queued files. Entry i matches item i of fileList, which shows only the
    ''' file name, so every add and clear touches both together.
    ''' </summary>
    Private ReadOnly files As New List(Of String)()
    Private ReadOnly fileList As New ListBox()
    Private ReadOnly previewPanel As New Grid()
    ''' <summary>
    ''' In VB each name in a declaration with As New gets its own instance, so these are three
    ''' separate text blocks.
    ''' </summary>
    Private ReadOnly fileInfo, outputInfo, status As New TextBlock()
    Private ReadOnly bar As New ProgressBar()
    ''' <summary>
    ''' Format cards keyed by format name, filled by AddFormat and restyled by SelectFormat.
    ''' </summary>
    Private ReadOnly formatButtons As New Dictionary(Of String, Border)()
    Private ReadOnly selectedCount As New TextBlock()
    Private ReadOnly keepSize, cleanPaths, mergeLayers, highQuality As New CheckBox()
    ''' <summary>
    ''' Chosen output format in upper case. ConvertClicked compares it exactly with "SVG" and "PDF",
    ''' and ConvertLocal lowercases it into the output extension.
    ''' </summary>
    Private target As String = "SVG"
    Private ReadOnly convertButton As New Button()
    ''' <summary>
    ''' Output folder chosen by the user. Nothing makes ConvertLocal write into a "Converted" folder
    ''' beside each source file.
    ''' </summary>
    Private folder As String = Nothing
    ''' <summary>
    ''' Shared brushes for the window background, card fill, selection highlight and secondary text.
    ''' </summary>
    Private ReadOnly bg As Brush = New SolidColorBrush(Color.FromRgb(5, 20, 34))
    Private ReadOnly panel As Brush = New SolidColorBrush(Color.FromRgb(9, 31, 50))
    Private ReadOnly accent As Brush = New SolidColorBrush(Color.FromRgb(0, 166, 255))
    Private ReadOnly pale As Brush = New SolidColorBrush(Color.FromRgb(162, 193, 220))

    ''' <summary>
    ''' Sets the size limits and builds the content once; the controls held in fields are placed
    ''' into that tree by BuildUi.
    ''' </summary>
    Public Sub New()
        Title = "SyveLin - File Converter"
        Width = 1320
        Height = 850
        MinWidth = 1050
        MinHeight = 680
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Background = bg
        Content = BuildUi()
    End Sub

    ''' <summary>
    ''' Makes a wrapping text block, white when bright is set and pale otherwise.
    ''' </summary>
    Private Function Txt(ByVal value As String, ByVal size As Double, Optional ByVal bright As Boolean = False) As TextBlock
        Return New TextBlock() With {.Text = value, .FontSize = size, .Foreground = If(bright, Brushes.White, pale), .TextWrapping = TextWrapping.Wrap}
    End Function
    ''' <summary>
    ''' Rounded card border used for every panel, so only padding and margin vary between them.
    ''' </summary>
    Private Function BoxCard(Optional ByVal padding As Double = 14) As Border
        Return New Border() With {.Background = panel, .BorderBrush = New SolidColorBrush(Color.FromRgb(22, 82, 118)), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(12), .Padding = New Thickness(padding)}
    End Function
    ''' <summary>
    ''' The right margin of 10 keeps a gap between buttons placed side by side in a horizontal row.
    ''' </summary>
    Private Function Btn(ByVal caption As String, ByVal color As Color) As Button
        Return New Button() With {.Content = caption, .Background = New SolidColorBrush(color), .Foreground = Brushes.White, .FontWeight = FontWeights.SemiBold, .Height = 45, .MinWidth = 125, .Padding = New Thickness(16, 0, 16, 0), .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand, .Margin = New Thickness(0, 0, 10, 0)}
    End Function

    Private Function BuildUi() As UIElement
        ' Rows 0, 1 and 3 size to content and row 2 takes the remaining height, so only the
        ' workspace grows with the window.
        Dim r As New Grid() With {.Margin = New Thickness(16)} : r.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto}) : r.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto}) : r.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)}) : r.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Dim h As New StackPanel() With {.Margin = New Thickness(2, 0, 0, 12)} : h.Children.Add(New TextBlock() With {.Text = "File Converter", .FontSize = 30, .FontWeight = FontWeights.Bold, .Foreground = Brushes.White}) : h.Children.Add(Txt("Convert SVG to PDF and PDF to SVG - local conversion", 14)) : r.Children.Add(h)
        ' Toolbar splits its width 2:1 between the add/clear buttons and the file count card.
        Dim t As New Grid() With {.Margin = New Thickness(0, 0, 0, 12)} : t.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(2, GridUnitType.Star)}) : t.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        Dim lp = BoxCard(12) : lp.Margin = New Thickness(0, 0, 10, 0)
        Dim rowAdd As New StackPanel() With {.Orientation = Orientation.Horizontal}
        Dim addFilesButton = Btn("+  Add Files", Color.FromRgb(0, 131, 246)) : AddHandler addFilesButton.Click, AddressOf AddFiles : rowAdd.Children.Add(addFilesButton)
        Dim addFolderButton = Btn("Add Folder", Color.FromRgb(20, 60, 90)) : AddHandler addFolderButton.Click, AddressOf AddFolder : rowAdd.Children.Add(addFolderButton)
        Dim clear = Btn("Clear List", Color.FromRgb(23, 49, 73))
        ' Empties the path list and the list box together so their indexes stay aligned, then
        ' resets preview, status and progress. Any SelectionChanged this raises has no selection,
        ' which PreviewSelected ignores.
        AddHandler clear.Click, Sub(s, e)
                                    files.Clear()
                                    fileList.Items.Clear()
                                    selectedCount.Text = "0 files selected"
                                    previewPanel.Children.Clear()
                                    fileInfo.Text = "Select a file to preview"
                                    status.Text = "Ready"
                                    bar.Value = 0
                                End Sub
        rowAdd.Children.Add(clear)
        lp.Child = rowAdd : t.Children.Add(lp)
        ' The count text set here is rewritten later by UpdateCount.
        Dim rp = BoxCard(12) : selectedCount.Text = "0 files selected" : selectedCount.FontSize = 16 : selectedCount.FontWeight = FontWeights.Bold : selectedCount.Foreground = Brushes.White
        Dim summary As New StackPanel() With {.VerticalAlignment = VerticalAlignment.Center}
        summary.Children.Add(selectedCount)
        summary.Children.Add(Txt("Supports: SVG and PDF", 12))
        rp.Child = summary
        Grid.SetColumn(rp, 1) : t.Children.Add(rp) : Grid.SetRow(t, 1) : r.Children.Add(t)
        ' Workspace columns share the width in the ratio 0.95 : 1.6 : 1.28 for the file list, the
        ' preview and the options.
        Dim ws As New Grid() : ws.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(0.95, GridUnitType.Star)}) : ws.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.6, GridUnitType.Star)}) : ws.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.28, GridUnitType.Star)})
        ' SelectionChanged drives PreviewSelected, so any change of selection refreshes the
        ' preview, including the automatic one in UpdateCount.
        Dim filesCard = BoxCard(14) : filesCard.Margin = New Thickness(0, 0, 10, 0) : Dim filesGrid = New Grid() : filesGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto}) : filesGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)}) : filesGrid.Children.Add(New TextBlock() With {.Text = "SELECTED FILES", .Foreground = Brushes.White, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)}) : fileList.Background = New SolidColorBrush(Color.FromRgb(6, 24, 40)) : fileList.Foreground = Brushes.White : fileList.BorderThickness = New Thickness(0) : fileList.FontSize = 14 : AddHandler fileList.SelectionChanged, AddressOf PreviewSelected : Grid.SetRow(fileList, 1) : filesGrid.Children.Add(fileList) : filesCard.Child = filesGrid : ws.Children.Add(filesCard)
        ' previewPanel is cleared and refilled by PreviewSelected, and fileInfo below it shows
        ' name and size.
        Dim prev = BoxCard(14) : prev.Margin = New Thickness(0, 0, 10, 0) : Grid.SetColumn(prev, 1) : Dim pg = New Grid() : pg.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto}) : pg.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)}) : pg.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto}) : pg.Children.Add(New TextBlock() With {.Text = "FILE PREVIEW", .Foreground = Brushes.White, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)}) : Dim pb As New Border() With {.Background = New SolidColorBrush(Color.FromRgb(22, 43, 62)), .BorderBrush = New SolidColorBrush(Color.FromRgb(40, 74, 96)), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(6), .Padding = New Thickness(12)} : pb.Child = previewPanel : previewPanel.Children.Add(New TextBlock() With {.Text = "Select a vector file", .Foreground = pale, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}) : Grid.SetRow(pb, 1) : pg.Children.Add(pb) : fileInfo.Text = "Select a file to preview" : fileInfo.Foreground = pale : fileInfo.Margin = New Thickness(0, 12, 0, 0) : fileInfo.TextWrapping = TextWrapping.Wrap : Grid.SetRow(fileInfo, 2) : pg.Children.Add(fileInfo) : prev.Child = pg : ws.Children.Add(prev)
        ' Two format cards share one row, followed by four check boxes and the output folder row
        ' with its picker button docked right. A ScrollViewer wraps it all so the options stay
        ' reachable when the window is short.
        Dim opts = BoxCard(14) : Grid.SetColumn(opts, 2) : Dim op As New StackPanel() : op.Children.Add(New TextBlock() With {.Text = "CONVERT TO", .Foreground = Brushes.White, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)}) : Dim formatGrid As New UniformGrid() With {.Columns = 2, .Rows = 1} : AddFormat(formatGrid, "SVG", "Vector", "Web / Cutting", "#FF753B") : AddFormat(formatGrid, "PDF", "Document", "Universal", "#F14659") : op.Children.Add(formatGrid) : op.Children.Add(New TextBlock() With {.Text = "OPTIONS", .Foreground = Brushes.White, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 12, 0, 5)}) : AddCheck(op, keepSize, "Maintain original size", True) : AddCheck(op, cleanPaths, "Optimize paths (clean)", False) : AddCheck(op, mergeLayers, "Merge layers (if supported)", False) : AddCheck(op, highQuality, "Use high quality conversion", True) : op.Children.Add(New TextBlock() With {.Text = "OUTPUT FOLDER", .Foreground = Brushes.White, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 12, 0, 5)}) : Dim outputRow As New DockPanel() : outputInfo.Text = "Same folder / Converted" : outputInfo.Foreground = pale : outputInfo.TextTrimming = TextTrimming.CharacterEllipsis : outputInfo.VerticalAlignment = VerticalAlignment.Center : outputInfo.Margin = New Thickness(0, 0, 8, 0) : Dim chooseOutputButton = Btn("...", Color.FromRgb(19, 76, 116)) : chooseOutputButton.MinWidth = 45 : chooseOutputButton.Width = 45 : chooseOutputButton.Margin = New Thickness(0) : AddHandler chooseOutputButton.Click, AddressOf ChooseOutput : DockPanel.SetDock(chooseOutputButton, Dock.Right) : outputRow.Children.Add(chooseOutputButton) : outputRow.Children.Add(outputInfo) : op.Children.Add(outputRow) : Dim scrollViewer As New ScrollViewer() With {.VerticalScrollBarVisibility = ScrollBarVisibility.Auto} : scrollViewer.Content = op : opts.Child = scrollViewer : ws.Children.Add(opts) : Grid.SetRow(ws, 2) : r.Children.Add(ws)
        ' A fixed 260-pixel column holds the Convert button, and the rest holds the progress bar
        ' and status line.
        Dim bottomCard = BoxCard(14) : bottomCard.Margin = New Thickness(0, 12, 0, 0) : Dim bottomGrid = New Grid() : bottomGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)}) : bottomGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(260)}) : Dim progress As New StackPanel() With {.Margin = New Thickness(0, 0, 18, 0)} : progress.Children.Add(New TextBlock() With {.Text = "Conversion Progress", .Foreground = Brushes.White, .FontSize = 17, .FontWeight = FontWeights.Bold}) : bar.Height = 12 : bar.Margin = New Thickness(0, 12, 0, 8) : bar.Foreground = New SolidColorBrush(Color.FromRgb(30, 205, 117)) : progress.Children.Add(bar) : status.Text = "Ready - add vector files to begin" : status.Foreground = pale : progress.Children.Add(status) : bottomGrid.Children.Add(progress) : convertButton.Content = "CONVERT FILES" : convertButton.Background = New SolidColorBrush(Color.FromRgb(0, 132, 250)) : convertButton.Foreground = Brushes.White : convertButton.FontWeight = FontWeights.Bold : convertButton.BorderThickness = New Thickness(0) : convertButton.Height = 66 : convertButton.Margin = New Thickness(0) : AddHandler convertButton.Click, AddressOf ConvertClicked : Grid.SetColumn(convertButton, 1) : bottomGrid.Children.Add(convertButton) : bottomCard.Child = bottomGrid : Grid.SetRow(bottomCard, 3) : r.Children.Add(bottomCard)
        ' Must run after both AddFormat calls have filled formatButtons; otherwise the SVG card
        ' would not be highlighted even though target is already "SVG".
        SelectFormat("SVG") : Return r
    End Function

    ''' <summary>
    ''' Sets the label and starting state and appends the box to parent; the box itself lives in a
    ''' field so ConvertClicked can read it.
    ''' </summary>
    Private Sub AddCheck(ByVal parent As Panel, ByVal check As CheckBox, ByVal label As String, ByVal initial As Boolean)
        check.Content = label : check.IsChecked = initial : check.Foreground = pale : check.Margin = New Thickness(0, 4, 0, 4) : parent.Children.Add(check)
    End Sub
    ''' <summary>
    ''' Builds one clickable format card with a colored badge and three lines of text, registers it
    ''' under name and adds it to parent.
    ''' </summary>
    Private Sub AddFormat(ByVal parent As Panel, ByVal name As String, ByVal subtitle As String, ByVal detail As String, ByVal colorHex As String)
        Dim card As New Border() With {
            .CornerRadius = New CornerRadius(9),
            .Background = New SolidColorBrush(Color.FromRgb(13, 44, 68)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(28, 72, 104)),
            .BorderThickness = New Thickness(1),
            .Margin = New Thickness(3),
            .Padding = New Thickness(9),
            .Cursor = Cursors.Hand,
            .MinHeight = 82
        }

        Dim row As New StackPanel() With {.Orientation = Orientation.Horizontal, .VerticalAlignment = VerticalAlignment.Center}

        ' BrushConverter parses a hex color string such as "#FF753B" into the badge brush.
        Dim icon As New Border() With {
            .Background = CType(New BrushConverter().ConvertFromString(colorHex), Brush),
            .CornerRadius = New CornerRadius(5),
            .Width = 39,
            .Height = 43,
            .Margin = New Thickness(0, 0, 9, 0),
            .Child = New TextBlock() With {
                .Text = name,
                .Foreground = Brushes.White,
                .FontSize = 11,
                .FontWeight = FontWeights.Bold,
                .VerticalAlignment = VerticalAlignment.Center,
                .HorizontalAlignment = HorizontalAlignment.Center
            }
        }
        row.Children.Add(icon)

        Dim text As New StackPanel()
        text.Children.Add(New TextBlock() With {
                          .Text = name,
                          .Foreground = Brushes.White,
                          .FontWeight = FontWeights.Bold,
                          .FontSize = 15
                          })
        text.Children.Add(Txt(subtitle, 11))
        text.Children.Add(Txt(detail, 10))
        row.Children.Add(text)

        card.Child = row
        ' The lambda captures this card's name, so a click anywhere on the card selects that
        ' format.
        AddHandler card.MouseLeftButtonUp, Sub(s, e) SelectFormat(name)
        ' Assigning by key replaces any card registered earlier under the same name instead of
        ' adding a second one.
        formatButtons(name) = card
        parent.Children.Add(card)
    End Sub

    ''' <summary>
    ''' Records the format and restyles every card. The chosen card gets the accent border at
    ''' thickness 2 and a lighter fill; the others go back to the default border and fill.
    ''' </summary>
    Private Sub SelectFormat(ByVal fmt As String)
        target = fmt

        For Each entry In formatButtons
            entry.Value.BorderBrush = If(entry.Key = fmt, accent, New SolidColorBrush(Color.FromRgb(28, 72, 104)))
            entry.Value.BorderThickness = New Thickness(If(entry.Key = fmt, 2, 1))
            entry.Value.Background = New SolidColorBrush(If(entry.Key = fmt, Color.FromRgb(10, 65, 105), Color.FromRgb(13, 44, 68)))
        Next
    End Sub

    ''' <summary>
    ''' Shows the picker owned by this window only when the window is loaded and visible. If that
    ''' throws InvalidOperationException, or the window is not shown yet, it uses an ownerless
    ''' dialog instead. A cancelled owned dialog returns False with no fallback. Other exception
    ''' types from the first attempt reach the caller, and a failing fallback is reported and
    ''' returns False.
    ''' </summary>
    Private Function ShowFileDialogSafe(ByVal dlg As OpenFileDialog) As Boolean
        Try
            If IsLoaded AndAlso IsVisible Then Return dlg.ShowDialog(Me).GetValueOrDefault(False)
        Catch ex As InvalidOperationException
        End Try

        Try
            Return dlg.ShowDialog().GetValueOrDefault(False)
        Catch ex As Exception
            MessageBox.Show("Could not open the file picker." & Environment.NewLine & ex.Message, "SyveLin", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same owner-then-ownerless sequence as ShowFileDialogSafe, for the folder picker.
    ''' </summary>
    Private Function ShowFolderDialogSafe(ByVal dlg As OpenFolderDialog) As Boolean
        Try
            If IsLoaded AndAlso IsVisible Then Return dlg.ShowDialog(Me).GetValueOrDefault(False)
        Catch ex As InvalidOperationException
        End Try

        Try
            Return dlg.ShowDialog().GetValueOrDefault(False)
        Catch ex As Exception
            MessageBox.Show("Could not open the folder picker." & Environment.NewLine & ex.Message, "SyveLin", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues the picked files, skipping blank names, files that no longer exist and paths already
    ''' queued, compared case-insensitively. For example, picking C:\A\x.svg while c:\a\X.SVG is
    ''' queued adds nothing. UpdateCount then refreshes the count and may select the first file.
    ''' </summary>
    Private Sub AddFiles(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim dlg As New Microsoft.Win32.OpenFileDialog() With {.Title = "Choose vector files", .Multiselect = True, .Filter = "Vector files|*.svg;*.pdf|SVG files|*.svg|PDF files|*.pdf"}
            If Not ShowFileDialogSafe(dlg) Then Exit Sub
            For Each file In dlg.FileNames
                If Not String.IsNullOrWhiteSpace(file) AndAlso IO.File.Exists(file) AndAlso Not files.Any(Function(f) String.Equals(f, file, StringComparison.OrdinalIgnoreCase)) Then files.Add(file) : fileList.Items.Add(Path.GetFileName(file))
            Next
            UpdateCount()
        Catch ex As Exception
            MessageBox.Show("Could not add files." & Environment.NewLine & ex.Message, "SyveLin", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Queues SVG and PDF files from the top level of the chosen folder only, without searching
    ''' subfolders. The extension test is case-insensitive, so "Plan.PDF" is accepted, and
    ''' duplicates are skipped as in AddFiles.
    ''' </summary>
    Private Sub AddFolder(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim dialog As New Microsoft.Win32.OpenFolderDialog() With {.Title = "Choose folder with vector files"}
            ' Stops on a cancelled picker or on an empty or missing folder name.
            If Not ShowFolderDialogSafe(dialog) OrElse String.IsNullOrWhiteSpace(dialog.FolderName) OrElse Not Directory.Exists(dialog.FolderName) Then Exit Sub
            For Each file In Directory.EnumerateFiles(dialog.FolderName)
                Dim ext = Path.GetExtension(file).ToLowerInvariant()
                If (ext = ".svg" OrElse ext = ".pdf") AndAlso Not files.Any(Function(f) String.Equals(f, file, StringComparison.OrdinalIgnoreCase)) Then files.Add(file) : fileList.Items.Add(Path.GetFileName(file))
            Next
            UpdateCount()
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("This folder cannot be accessed." & Environment.NewLine & ex.Message, "SyveLin", MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As Exception
            MessageBox.Show("Could not add folder." & Environment.NewLine & ex.Message, "SyveLin", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the count into the status line. When files exist but none is selected, it selects the
    ''' first, which raises SelectionChanged and fills the preview.
    ''' </summary>
    Private Sub UpdateCount()
        selectedCount.Text = files.Count.ToString() & " files selected"
        status.Text = selectedCount.Text
        If fileList.SelectedIndex < 0 AndAlso files.Count > 0 Then fileList.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' Shows name and size for the selected file; the preview area shows only the upper-case
    ''' extension and a notice text.
    ''' </summary>
    Private Sub PreviewSelected(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim idx = fileList.SelectedIndex
        ' An index of -1 arrives when the selection is cleared; the upper bound guards against the
        ' box and the list being out of step.
        If idx < 0 OrElse idx >= files.Count Then Exit Sub
        ' Size is shown in KiB with one decimal. For example, 2560 bytes shows as "2.5 KB". A file
        ' moved or deleted since it was listed shows as not found.
        Dim file = files(idx) : previewPanel.Children.Clear() : fileInfo.Text = Path.GetFileName(file) & "   |   " & If(IO.File.Exists(file), ((New IO.FileInfo(file)).Length / 1024).ToString("0.0") & " KB", "file not found")
        previewPanel.Children.Add(New TextBlock() With {.Text = Path.GetExtension(file).TrimStart("."c).ToUpperInvariant() & " VECTOR FILE" & Environment.NewLine & Environment.NewLine & "Preview rendering will be enabled with the conversion engine.", .Foreground = pale, .TextAlignment = TextAlignment.Center, .TextWrapping = TextWrapping.Wrap, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center})
    End Sub
    ''' <summary>
    ''' Stores the chosen folder for later runs. A cancelled picker keeps the previous choice,
    ''' including Nothing for the default.
    ''' </summary>
    Private Sub ChooseOutput(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim dialog As New Microsoft.Win32.OpenFolderDialog() With {.Title = "Choose output folder"}
            If ShowFolderDialogSafe(dialog) Then folder = dialog.FolderName : outputInfo.Text = folder
        Catch ex As Exception
            MessageBox.Show("Could not choose the output folder." & Environment.NewLine & ex.Message, "SyveLin", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the file as XML, so malformed XML throws from Load. It then requires the root's local
    ''' name to be "svg", ignoring namespace, and at least one element anywhere whose local name is
    ''' in the list. A document whose root holds only an empty g element is rejected.
    ''' </summary>
    Private Shared Sub ValidateSvgVector(ByVal path As String)
        Dim doc = System.Xml.Linq.XDocument.Load(path)
        If doc.Root Is Nothing OrElse doc.Root.Name.LocalName <> "svg" Then Throw New InvalidDataException("Invalid SVG document.")
        Dim vectors = New String() {"path", "rect", "circle", "ellipse", "line", "polyline", "polygon", "text", "use"}
        If Not doc.Descendants().Any(Function(el) vectors.Contains(el.Name.LocalName)) Then Throw New InvalidDataException("SVG has no vector shapes. Conversion rejected to avoid an empty cutting file.")
    End Sub
    ''' <summary>
    ''' Rejects files shorter than 100 bytes, then requires the first five bytes to read "%PDF-" in
    ''' ASCII; a short read counts as invalid. Nothing past the header is checked.
    ''' </summary>
    Private Shared Sub ValidatePdfBasic(ByVal path As String)
        Using input As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            If input.Length < 100 Then Throw New InvalidDataException("PDF file is too small or empty.")
            ' An upper bound of 4 in VB gives five elements, one per header character.
            Dim header(4) As Byte
            If input.Read(header, 0, header.Length) <> header.Length OrElse System.Text.Encoding.ASCII.GetString(header) <> "%PDF-" Then Throw New InvalidDataException("Invalid PDF header.")
        End Using
    End Sub
    ''' <summary>
    ''' Builds candidate paths in priority order: two locations under the application folder, two
    ''' under Program Files, then one per PATH entry. Returns the first that exists, or Nothing when
    ''' none does.
    ''' </summary>
    Private Shared Function FindInkscape() As String
        Dim candidates As New List(Of String) From {IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConverterEngine", "bin", "inkscape.exe"),
                                                    IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConverterEngine", "inkscape.exe"),
                                                    IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Inkscape", "bin", "inkscape.exe"),
                                                    IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Inkscape", "inkscape.exe")
                                                   }

        ' PATH is split on semicolons; blank segments are skipped and the rest trimmed before the
        ' file name is appended.
        For Each dir As String In If(Environment.GetEnvironmentVariable("PATH"), "").Split(";"c, StringSplitOptions.None)
            If Not String.IsNullOrWhiteSpace(dir) Then candidates.Add(IO.Path.Combine(dir.Trim(), "inkscape.exe"))
        Next

        Return candidates.FirstOrDefault(Function(candidate) IO.File.Exists(candidate))
    End Function

    ''' <summary>
    ''' Converts one file and returns the output path. It checks the format pair, validates the
    ''' input, picks a free output name, runs the converter and validates the output. Any failure
    ''' deletes the output file and rethrows.
    ''' </summary>
    Private Shared Function ConvertLocal(ByVal exe As String, ByVal source As String, ByVal format As String, ByVal outputDir As String) As String
        ' This local target holds the output extension with its dot, so "PDF" becomes ".pdf".
        Dim sourceExt = IO.Path.GetExtension(source).ToLowerInvariant(), target = "." & format.ToLowerInvariant()
        If Not ((sourceExt = ".svg" AndAlso target = ".pdf") OrElse (sourceExt = ".pdf" AndAlso target = ".svg")) Then Throw New NotSupportedException("Only SVG to PDF and PDF to SVG are supported.")
        If sourceExt = ".svg" Then ValidateSvgVector(source) Else ValidatePdfBasic(source)
        ' With no folder given, output goes to a "Converted" subfolder next to the source;
        ' CreateDirectory does nothing when the folder already exists.
        Dim outputFolder = If(String.IsNullOrWhiteSpace(outputDir), IO.Path.Combine(IO.Path.GetDirectoryName(source), "Converted"), outputDir) : IO.Directory.CreateDirectory(outputFolder)
        ' For example, C:\work\logo.svg converted to PDF first tries C:\work\Converted\logo.pdf.
        Dim baseName = IO.Path.GetFileNameWithoutExtension(source), outputFile = IO.Path.Combine(outputFolder, baseName & target), copy = 1
        ' While the name is taken or resolves to the source itself, tries baseName_converted_1,
        ' then _2 and so on. With logo.pdf and logo_converted_1.pdf present, logo_converted_2.pdf
        ' is used.
        Do While IO.File.Exists(outputFile) OrElse String.Equals(IO.Path.GetFullPath(outputFile), IO.Path.GetFullPath(source), StringComparison.OrdinalIgnoreCase)
            outputFile = IO.Path.Combine(outputFolder, baseName & "_converted_" & copy.ToString() & target) : copy += 1
        Loop
        ' Starts the converter directly with no window and captures both output streams so their
        ' text can go into the error message.
        Dim startInfo As New ProcessStartInfo() With {.FileName = exe, .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' ArgumentList passes each argument separately, so paths containing spaces need no manual
        ' quoting.
        startInfo.ArgumentList.Add(source) : startInfo.ArgumentList.Add("--export-filename=" & outputFile)
        Try
            Using process As New Process() With {.StartInfo = startInfo}
                ' Both streams are read asynchronously before waiting; otherwise a child that
                ' fills a pipe buffer would block and never exit.
                process.Start() : Dim errorTask = process.StandardError.ReadToEndAsync(), outputTask = process.StandardOutput.ReadToEndAsync()
                ' Waits at most 120000 ms. On timeout the process and its child processes are
                ' killed, a failed kill is ignored, and the TimeoutException passes through the
                ' Catch below.
                If Not process.WaitForExit(120000) Then
                    Try
                        process.Kill(True)
                    Catch
                    End Try
                    Throw New TimeoutException("Conversion exceeded 120 seconds.")
                End If
                Dim errorStr = errorTask.GetAwaiter().GetResult(), outputStr = outputTask.GetAwaiter().GetResult()
                ' Success needs exit code 0 and a non-empty output file. Otherwise the exception
                ' carries the captured error and output text, trimmed.
                If process.ExitCode <> 0 OrElse Not IO.File.Exists(outputFile) OrElse (New IO.FileInfo(outputFile)).Length = 0 Then Throw New InvalidOperationException("Inkscape conversion failed: " & (errorStr & " " & outputStr).Trim())
            End Using
            ' The output is checked with the same validators used for inputs, so an SVG output
            ' with no drawing elements fails here and is deleted.
            If target = ".svg" Then ValidateSvgVector(outputFile) Else ValidatePdfBasic(outputFile)
            Return outputFile
        Catch
            ' Removes any output on failure so no partial or rejected file is left. A delete error
            ' is ignored so the original exception is rethrown unchanged.
            If IO.File.Exists(outputFile) Then
                Try
                    IO.File.Delete(outputFile)
                Catch
                End Try
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs the batch on the UI thread and hands each blocking conversion to the thread pool with
    ''' Await, so the window stays responsive and updates between files.
    ''' </summary>
    Private Async Sub ConvertClicked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If files.Count = 0 Then MessageBox.Show("Please add SVG or PDF files first.", "SyveLin", MessageBoxButton.OK, MessageBoxImage.Information) : Return
        ' Either unsupported option blocks the whole run before any file is touched.
        If cleanPaths.IsChecked = True OrElse mergeLayers.IsChecked = True Then MessageBox.Show("Optimize paths and Merge layers are not supported. Please uncheck them.", "SyveLin", MessageBoxButton.OK, MessageBoxImage.Warning) : Return

        ' A missing converter also stops the run before anything changes.
        Dim engine = FindInkscape()
        If String.IsNullOrWhiteSpace(engine) Then MessageBox.Show("Inkscape is required for PDF / SVG conversion. Install Inkscape or bundle ConverterEngine\bin\inkscape.exe with the application.", "Converter engine missing", MessageBoxButton.OK, MessageBoxImage.Warning) : Return
        ' The copies mean that adding, clearing or switching format during the awaits does not
        ' change this batch.
        Dim input = files.ToArray(), output = target, targetFolder = folder
        ' Disabling the button keeps a second batch from starting while this one is awaiting.
        convertButton.IsEnabled = False : bar.Value = 0 : Dim converted = 0 : Dim failed = New List(Of String)()
        Try
            For index = 0 To input.Length - 1
                Dim file = input(index), shortName = Path.GetFileName(file) : status.Text = "Converting " & (index + 1).ToString() & "/" & input.Length.ToString() & ": " & shortName
                Try
                    Dim currentExt = Path.GetExtension(file).ToLowerInvariant()
                    ' One format applies to the whole batch, so a file whose type does not pair
                    ' with it fails with this message while the rest proceed. Three SVGs and one
                    ' PDF with PDF chosen give 3 converted and 1 failed.
                    If Not ((currentExt = ".svg" AndAlso output = "PDF") OrElse (currentExt = ".pdf" AndAlso output = "SVG")) Then Throw New InvalidOperationException("Choose PDF for an SVG input, or SVG for a PDF input.")
                    ' The count rises only when ConvertLocal returns. Its exceptions arrive here
                    ' through the Await and are recorded per file.
                    Await Task.Run(Function() ConvertLocal(engine, file, output, targetFolder)) : converted += 1
                Catch ex As Exception
                    failed.Add(shortName & ": " & ex.Message)
                End Try
                ' Progress advances after each file whether or not it failed: 33.3, 66.7, then 100
                ' for three files.
                bar.Value = 100.0 * (index + 1) / input.Length
            Next
            status.Text = converted.ToString() & " converted; " & failed.Count.ToString() & " failed"
            ' The failure message lists at most the first 12 entries; the rest are counted but not
            ' shown.
            If failed.Count > 0 Then MessageBox.Show("Converted: " & converted.ToString() & Environment.NewLine & "Failed: " & failed.Count.ToString() & Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, failed.Take(12)), "Conversion results", MessageBoxButton.OK, MessageBoxImage.Warning) Else MessageBox.Show(converted.ToString() & " file(s) converted. Check the drawing and physical dimensions before cutting.", "SyveLin", MessageBoxButton.OK, MessageBoxImage.Information)
        Finally
            ' Re-enables the button even if something outside the per-file Catch throws.
            convertButton.IsEnabled = True
        End Try
    End Sub
End Class
