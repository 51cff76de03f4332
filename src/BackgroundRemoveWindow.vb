' Builds a WPF window where the user picks image files, previews each original beside its
' processed result, and converts them in a batch to transparent PNGs by launching an external
' worker executable. SelectImages fills the shared selected list and derives a default output
' folder. RemoveAllAsync writes a tab-separated manifest of source and output paths, then
' RunBatchWorkerAsync runs the worker and reads its standard output line by line to update the
' counters, progress bar and summary. The busy flag is set for the whole run and checked by the
' selection, folder and remove handlers, so none of them changes state mid-batch. OutputPath is
' the single rule mapping a source file to its PNG, used both when writing the manifest and when
' looking for finished results to preview.
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

''' <summary>
''' The window builds its whole layout in code. Controls that later handlers read or update are held
''' in ReadOnly fields, so BuildUi can place them and the handlers can reach them afterwards.
''' </summary>
Public Class BackgroundRemoveWindow
    Inherits Window

    ''' <summary>
    ''' Palette brushes shared by the helper builders below; each is created once per window.
    ''' </summary>
    Private ReadOnly navy As Brush = New SolidColorBrush(Color.FromRgb(6, 17, 29))
    Private ReadOnly panel As Brush = New SolidColorBrush(Color.FromRgb(12, 31, 49))
    Private ReadOnly muted As Brush = New SolidColorBrush(Color.FromRgb(155, 177, 199))
    Private ReadOnly cyan As Brush = New SolidColorBrush(Color.FromRgb(61, 190, 255))
    Private ReadOnly blue As Brush = New SolidColorBrush(Color.FromRgb(26, 153, 255))
    Private ReadOnly orange As Brush = New SolidColorBrush(Color.FromRgb(255, 103, 0))

    ''' <summary>
    ''' Full paths of the images picked in the last dialog, in dialog order. Indexes into this list
    ''' match fileList indexes because the list box is bound to a projection of it.
    ''' </summary>
    Private ReadOnly selected As New List(Of String)
    Private ReadOnly fileList As New ListBox()
    Private ReadOnly originalPreview As New Controls.Image()
    Private ReadOnly removedPreview As New Controls.Image()
    Private ReadOnly selectedLabel As New TextBlock()
    Private ReadOnly outputLabel As New TextBlock()
    Private ReadOnly summaryLabel As New TextBlock()
    Private ReadOnly progress As New ProgressBar()
    Private ReadOnly btnRemove As New Button()
    Private ReadOnly loadingCard As New Border()
    Private ReadOnly loadingDetail As New TextBlock()
    ''' <summary>
    ''' Transform applied to the sliding bar inside the loader; StartLoading and StopLoading animate
    ''' its X offset.
    ''' </summary>
    Private ReadOnly barShift As New TranslateTransform()
    ''' <summary>
    ''' OutputPath reads this on every call, so toggling it after a run changes which output file
    ''' the preview looks for.
    ''' </summary>
    Private ReadOnly keepNames As New CheckBox() With {.Content = "Keep original file name", .IsChecked = True, .Foreground = Brushes.White}

    ''' <summary>
    ''' Empty until images are selected or a folder is chosen; each new selection resets it to a
    ''' folder next to the first image.
    ''' </summary>
    Private outputFolder As String = ""
    ''' <summary>
    ''' RunBatchWorkerAsync increments these as result lines arrive, and UpdateSummary and the
    ''' completion message read them.
    ''' </summary>
    Private successCount As Integer = 0
    Private failedCount As Integer = 0
    ''' <summary>
    ''' True only while RemoveAllAsync is running a batch; it blocks re-entry and the dialog
    ''' handlers during that time.
    ''' </summary>
    Private busy As Boolean = False

    Public Sub New()
        Title = "SyveLin - Image Background Remove"
        Width = 1550
        Height = 860
        MinWidth = 1160
        MinHeight = 670
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Background = navy
        Content = BuildUi()
    End Sub

    ''' <summary>
    ''' Wrapping text block helper; a null brush falls back to white.
    ''' </summary>
    Private Function Txt(value As String, Optional size As Double = 14, Optional fg As Brush = Nothing) As TextBlock
        Dim t As New TextBlock With {.Text = value, .FontSize = size}
        t.Foreground = If(fg Is Nothing, Brushes.White, fg)
        t.TextWrapping = TextWrapping.Wrap
        Return t
    End Function

    ''' <summary>
    ''' Returns a panel that already holds a bold heading, so callers append their content beneath
    ''' it.
    ''' </summary>
    Private Function PanelBox(heading As String) As StackPanel
        Dim p As New StackPanel With {.Margin = New Thickness(14)}
        p.Children.Add(New TextBlock With {.Text = heading, .Foreground = Brushes.White, .FontSize = 17, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 16)})
        Return p
    End Function

    ''' <summary>
    ''' Wraps content in the rounded, bordered card used for every section. The 12-unit right margin
    ''' spaces cards that share a row, and callers override it where a card stands alone.
    ''' </summary>
    Private Function Card(child As UIElement) As Border
        Return New Border With {.Child = child, .Background = panel, .CornerRadius = New CornerRadius(10), .BorderBrush = New SolidColorBrush(Color.FromRgb(30, 89, 126)), .BorderThickness = New Thickness(1), .Margin = New Thickness(0, 0, 12, 0)}
    End Function

    Private Function ActionButton(label As String, color As Brush, Optional width As Double = 160) As Button
        Return New Button With {.Content = label, .Width = width, .Height = 46, .Background = color, .Foreground = Brushes.White, .BorderThickness = New Thickness(0), .FontWeight = FontWeights.Bold, .Margin = New Thickness(6, 0, 6, 0), .Cursor = Cursors.Hand}
    End Function

    ''' <summary>
    ''' Lays out three rows: a header with the title and the hidden loader, an action bar, and a
    ''' star-sized content row split into file list, preview and settings columns. Handlers are
    ''' wired here, so this must run once from the constructor before any interaction.
    ''' </summary>
    Private Function BuildUi() As UIElement
        Dim root As New Grid With {.Margin = New Thickness(20)}
        root.RowDefinitions.Add(New Controls.RowDefinition With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New Controls.RowDefinition With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New Controls.RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim header As New Grid With {.Margin = New Thickness(0, 0, 0, 16)}
        header.ColumnDefinitions.Add(New Controls.ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        header.ColumnDefinitions.Add(New Controls.ColumnDefinition With {.Width = GridLength.Auto})
        Dim titleBox As New StackPanel()
        titleBox.Children.Add(New TextBlock With {.Text = "Image Background Remove", .FontSize = 31, .FontWeight = FontWeights.Bold, .Foreground = Brushes.White})
        titleBox.Children.Add(Txt("Remove backgrounds from images and export transparent PNG", 14, muted))
        header.Children.Add(titleBox)
        ' BuildLoader must run before loadingCard is placed, since it fills the card's content and
        ' collapses it.
        BuildLoader()
        Grid.SetColumn(loadingCard, 1)
        header.Children.Add(loadingCard)
        root.Children.Add(header)

        Dim action As New StackPanel With {.Orientation = Orientation.Horizontal, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 0, 16)}
        selectedLabel.Text = "No images selected"
        selectedLabel.Foreground = cyan
        selectedLabel.FontWeight = FontWeights.SemiBold
        selectedLabel.Width = 240
        selectedLabel.VerticalAlignment = VerticalAlignment.Center
        action.Children.Add(selectedLabel)
        Dim selectButton = ActionButton("SELECT IMAGES", blue, 165)
        AddHandler selectButton.Click, AddressOf SelectImages
        action.Children.Add(selectButton)
        action.Children.Add(New TextBlock With {.Text = "Output: PNG (Transparent)", .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(16, 0, 16, 0)})
        btnRemove.Content = "REMOVE BACKGROUND"
        btnRemove.Width = 215
        btnRemove.Height = 46
        btnRemove.Background = orange
        btnRemove.Foreground = Brushes.White
        btnRemove.FontWeight = FontWeights.Bold
        btnRemove.BorderThickness = New Thickness(0)
        btnRemove.Cursor = Cursors.Hand
        AddHandler btnRemove.Click, AddressOf RemoveAllAsync
        action.Children.Add(btnRemove)
        Dim actionCard = Card(action)
        actionCard.Padding = New Thickness(16)
        actionCard.Margin = New Thickness(0, 0, 0, 14)
        Grid.SetRow(actionCard, 1)
        root.Children.Add(actionCard)

        Dim content As New Grid()
        ' Star widths share the space in the ratio 0.85 : 1.45 : 0.85, so out of 3.15 units the
        ' preview column gets about 46 percent.
        content.ColumnDefinitions.Add(New Controls.ColumnDefinition With {.Width = New GridLength(0.85, GridUnitType.Star)})
        content.ColumnDefinitions.Add(New Controls.ColumnDefinition With {.Width = New GridLength(1.45, GridUnitType.Star)})
        content.ColumnDefinitions.Add(New Controls.ColumnDefinition With {.Width = New GridLength(0.85, GridUnitType.Star)})
        Grid.SetRow(content, 2)
        root.Children.Add(content)

        Dim fileBox = PanelBox("FILES LIST")
        fileList.Background = New SolidColorBrush(Color.FromRgb(8, 24, 39))
        fileList.Foreground = Brushes.White
        fileList.BorderThickness = New Thickness(0)
        fileList.MinHeight = 320
        ' The list is bound to FileInfo objects, so it shows only the file name while SelectedItem
        ' still carries the full path.
        fileList.DisplayMemberPath = "Name"
        AddHandler fileList.SelectionChanged, AddressOf FileSelectionChanged
        fileBox.Children.Add(fileList)
        Dim filesCard = Card(fileBox)
        Grid.SetColumn(filesCard, 0)
        content.Children.Add(filesCard)

        Dim previewBox = PanelBox("PREVIEW")
        Dim previewGrid As New Grid()
        previewGrid.ColumnDefinitions.Add(New Controls.ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        previewGrid.ColumnDefinitions.Add(New Controls.ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Dim origBox As New StackPanel() With {.Margin = New Thickness(0, 0, 6, 0)}
        origBox.Children.Add(Txt("Original Image", 13, muted))
        Dim origFrame As New Border With {.Background = Brushes.White, .Margin = New Thickness(0, 10, 0, 0), .MinHeight = 360}
        originalPreview.Stretch = Media.Stretch.Uniform
        origFrame.Child = originalPreview
        origBox.Children.Add(origFrame)
        previewGrid.Children.Add(origBox)
        Dim removeBox As New StackPanel() With {.Margin = New Thickness(6, 0, 0, 0)}
        removeBox.Children.Add(Txt("Background Removed", 13, muted))
        ' The removed-background frame uses a checkerboard so transparent pixels in the result are
        ' visible, while the original frame stays plain white.
        Dim removeFrame As New Border With {.Background = MakeCheckerboard(), .Margin = New Thickness(0, 10, 0, 0), .MinHeight = 360}
        removedPreview.Stretch = Media.Stretch.Uniform
        removeFrame.Child = removedPreview
        removeBox.Children.Add(removeFrame)
        Grid.SetColumn(removeBox, 1)
        previewGrid.Children.Add(removeBox)
        previewBox.Children.Add(previewGrid)
        Dim previewCard = Card(previewBox)
        Grid.SetColumn(previewCard, 1)
        content.Children.Add(previewCard)

        Dim right As New StackPanel()
        Dim settings = PanelBox("OUTPUT SETTINGS")
        settings.Children.Add(Txt("Output Format", 13, muted))
        settings.Children.Add(Txt("PNG (Transparent)", 15, cyan))
        settings.Children.Add(New Border() With {.Height = 18, .Background = Brushes.Transparent})
        settings.Children.Add(Txt("Background Option", 13, muted))
        settings.Children.Add(Txt("Automatic Best Removal", 15, cyan))
        settings.Children.Add(New Border() With {.Height = 18, .Background = Brushes.Transparent})
        settings.Children.Add(Txt("Output Folder", 13, muted))
        outputLabel.Foreground = cyan
        outputLabel.TextWrapping = TextWrapping.Wrap
        outputLabel.Margin = New Thickness(0, 6, 0, 10)
        outputLabel.Text = "Select images to set output folder"
        settings.Children.Add(outputLabel)
        Dim folderButton = ActionButton("CHOOSE FOLDER", blue, 160)
        AddHandler folderButton.Click, AddressOf ChooseFolder
        settings.Children.Add(folderButton)
        keepNames.Margin = New Thickness(0, 18, 0, 4)
        settings.Children.Add(keepNames)
        Dim settingsCard = Card(settings)
        settingsCard.Margin = New Thickness(0, 0, 0, 12)
        right.Children.Add(settingsCard)

        Dim summaryBox = PanelBox("BATCH SUMMARY")
        summaryLabel.Foreground = muted
        summaryLabel.FontSize = 14
        summaryLabel.Text = "Select images to begin."
        summaryBox.Children.Add(summaryLabel)
        progress.Minimum = 0
        progress.Maximum = 100
        progress.Height = 12
        progress.Margin = New Thickness(0, 16, 0, 12)
        summaryBox.Children.Add(progress)
        right.Children.Add(Card(summaryBox))

        Grid.SetColumn(right, 2)
        content.Children.Add(right)
        Return root
    End Function

    ''' <summary>
    ''' Draws one 20 by 20 white tile with gray 10 by 10 squares in its top-left and bottom-right
    ''' corners. The tile repeats at a fixed absolute size, so the squares stay 10 units wide
    ''' whatever the frame's size.
    ''' </summary>
    Private Function MakeCheckerboard() As Brush
        Dim dg As New DrawingGroup()
        dg.Children.Add(New GeometryDrawing(Brushes.White, Nothing, New RectangleGeometry(New Rect(0, 0, 20, 20))))
        Dim gray As New SolidColorBrush(Color.FromRgb(211, 215, 219))
        dg.Children.Add(New GeometryDrawing(gray, Nothing, New RectangleGeometry(New Rect(0, 0, 10, 10))))
        dg.Children.Add(New GeometryDrawing(gray, Nothing, New RectangleGeometry(New Rect(10, 10, 10, 10))))
        Dim tile As New DrawingBrush(dg)
        tile.TileMode = TileMode.Tile
        tile.Viewport = New Rect(0, 0, 20, 20)
        tile.ViewportUnits = BrushMappingMode.Absolute
        tile.Stretch = Stretch.None
        Return tile
    End Function

    ''' <summary>
    ''' Assembles the collapsed loader card: a label, the detail text that the batch updates, and a
    ''' 274-wide clipped track holding a 78-wide gradient bar moved by barShift.
    ''' </summary>
    Private Sub BuildLoader()
        loadingCard.Visibility = Visibility.Collapsed
        loadingCard.Background = New SolidColorBrush(Color.FromRgb(9, 28, 44))
        loadingCard.BorderBrush = cyan
        loadingCard.BorderThickness = New Thickness(1)
        loadingCard.CornerRadius = New CornerRadius(9)
        loadingCard.Padding = New Thickness(12)
        loadingCard.Width = 305
        Dim spotlight As New StackPanel()
        spotlight.Children.Add(Txt("REMOVING BACKGROUND     WORKING", 12, cyan))
        loadingDetail.Text = "Preparing images..."
        loadingDetail.Foreground = muted
        loadingDetail.Margin = New Thickness(0, 7, 0, 8)
        spotlight.Children.Add(loadingDetail)
        Dim track As New Border With {.Width = 274, .Height = 5, .Background = New SolidColorBrush(Color.FromRgb(22, 52, 72)), .ClipToBounds = True, .CornerRadius = New CornerRadius(3)}
        Dim lane As New Canvas With {.Width = 274, .Height = 5}
        Dim bar As New Border With {.Width = 78, .Height = 5, .CornerRadius = New CornerRadius(3), .Background = New LinearGradientBrush(Color.FromRgb(25, 154, 255), Color.FromRgb(255, 112, 18), 0), .RenderTransform = barShift}
        lane.Children.Add(bar)
        track.Child = lane
        spotlight.Children.Add(track)
        loadingCard.Child = spotlight
    End Sub

    ''' <summary>
    ''' Clearing any running animation first keeps repeated starts from stacking. The bar runs from
    ''' -82, where its 78-unit width ends at -4 and is fully hidden, to 276, just past the 274-unit
    ''' track. The clipped track therefore shows it sweeping across and out, repeating every 1.15
    ''' seconds.
    ''' </summary>
    Private Sub StartLoading()
        loadingCard.Visibility = Visibility.Visible
        barShift.BeginAnimation(TranslateTransform.XProperty, Nothing)
        Dim motion As New DoubleAnimation() With {.From = -82, .To = 276, .Duration = New Duration(TimeSpan.FromSeconds(1.15)), .RepeatBehavior = RepeatBehavior.Forever}
        barShift.BeginAnimation(TranslateTransform.XProperty, motion)
    End Sub

    ''' <summary>
    ''' Passing Nothing removes the animation, so the offset returns to its base value while the
    ''' card is hidden.
    ''' </summary>
    Private Sub StopLoading()
        barShift.BeginAnimation(TranslateTransform.XProperty, Nothing)
        loadingCard.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Replaces the whole selection, rebinds the list, and resets counters and progress; cancelling
    ''' the dialog leaves everything as it was.
    ''' </summary>
    Private Sub SelectImages(sender As Object, e As RoutedEventArgs)
        If busy Then Return
        Dim dlg As New OpenFileDialog()
        dlg.Title = "Select images"
        dlg.Filter = "Image files|*.png;*.jpg;*.jpeg;*.webp;*.bmp;*.tif;*.tiff"
        dlg.Multiselect = True
        If dlg.ShowDialog() <> True Then Return
        selected.Clear()
        selected.AddRange(dlg.FileNames)
        ' Clearing the source first drops the old items and selection before the new FileInfo list
        ' is bound.
        fileList.ItemsSource = Nothing
        fileList.ItemsSource = selected.Select(Function(path) New FileInfo(path)).ToList()
        selectedLabel.Text = $"{selected.Count} images selected"
        If selected.Count > 0 Then
            ' For example, picking C:\Photos\a.jpg sets the output to C:\Photos\BG Removed,
            ' overriding any folder chosen earlier.
            outputFolder = Path.Combine(Path.GetDirectoryName(selected(0)), "BG Removed")
            outputLabel.Text = outputFolder
            ' Selecting the first row raises SelectionChanged, which loads its preview.
            fileList.SelectedIndex = 0
        End If
        successCount = 0
        failedCount = 0
        progress.Value = 0
        UpdateSummary(0)
    End Sub

    ''' <summary>
    ''' Uses a save dialog as a folder picker: the user navigates to a folder and confirms the
    ''' placeholder name, and only the directory part of the returned path is kept.
    ''' </summary>
    Private Sub ChooseFolder(sender As Object, e As RoutedEventArgs)
        If busy Then Return
        Dim dlg As New SaveFileDialog()
        dlg.Title = "Choose output folder (select any filename)"
        dlg.FileName = "Select This Folder"
        dlg.Filter = "Folder selection|*.folder"
        If dlg.ShowDialog() = True Then
            outputFolder = Path.GetDirectoryName(dlg.FileName)
            outputLabel.Text = outputFolder
        End If
    End Sub

    ''' <summary>
    ''' Shows the chosen original and, if its computed output already exists on disk, the processed
    ''' PNG. Otherwise the right-hand preview is cleared so a stale result is not shown.
    ''' </summary>
    Private Sub FileSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim item = TryCast(fileList.SelectedItem, FileInfo)
        If item Is Nothing Then Return
        LoadPreview(originalPreview, item.FullName)
        Dim output = OutputPath(item.FullName)
        If File.Exists(output) Then
            LoadPreview(removedPreview, output)
        Else
            removedPreview.Source = Nothing
        End If
    End Sub

    ''' <summary>
    ''' OnLoad reads the whole file during EndInit, so the image does not keep the file open and the
    ''' worker can later overwrite an output being previewed. Freezing makes the bitmap immutable.
    ''' Any load or decode failure leaves the target empty.
    ''' </summary>
    Private Sub LoadPreview(target As Controls.Image, path As String)
        Try
            Dim bitmap As New BitmapImage()
            bitmap.BeginInit()
            bitmap.CacheOption = BitmapCacheOption.OnLoad
            bitmap.UriSource = New Uri(path, UriKind.Absolute)
            bitmap.EndInit()
            bitmap.Freeze()
            target.Source = bitmap
        Catch
            target.Source = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Maps a source path to its PNG in the current output folder. With keepNames unchecked,
    ''' D:\in\cat.jpg becomes cat_no_bg.png inside outputFolder; with it checked, the name is
    ''' cat.png. Sources that differ only by extension, such as cat.jpg and cat.bmp, map to the same
    ''' output path.
    ''' </summary>
    Private Function OutputPath(source As String) As String
        Dim baseName = Path.GetFileNameWithoutExtension(source)
        If keepNames.IsChecked <> True Then
            baseName &= "_no_bg"
        End If
        Return Path.Combine(outputFolder, baseName & ".png")
    End Function

    ''' <summary>
    ''' Remaining is clamped at zero; with 8 selected and 3 processed it shows 5.
    ''' </summary>
    Private Sub UpdateSummary(processed As Integer)
        summaryLabel.Text = $"Total Images: {selected.Count}" & vbCrLf &
                             $"Processed: {processed}" & vbCrLf &
                             $"Remaining: {Math.Max(0, selected.Count - processed)}" & vbCrLf &
                             $"Success: {successCount}" & vbCrLf &
                             $"Failed: {failedCount}"
    End Sub

    ''' <summary>
    ''' This is an Async Sub because it is a click handler, and every failure is caught inside so
    ''' nothing escapes to the dispatcher. Code after each Await resumes on the UI thread, which is
    ''' why the worker loop can update controls directly.
    ''' </summary>
    Private Async Sub RemoveAllAsync(sender As Object, e As RoutedEventArgs)
        If busy OrElse selected.Count = 0 Then
            ' A click while busy returns silently; only an empty selection produces a message.
            If selected.Count = 0 Then
                MessageBox.Show("Please select images first.")
            End If
            Return
        End If
        ' The worker is looked up in a BackgroundEngine folder under the application's base
        ' directory, and the batch does not start without it.
        Dim worker = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BackgroundEngine", "AR_Remove_Background_Worker.exe")
        If Not File.Exists(worker) Then
            MessageBox.Show("AR_Remove_Background_Worker.exe not found in BackgroundEngine folder.", "Missing worker")
            Return
        End If

        ' State is locked and reset before any file work, so the Finally block can always undo it
        ' whatever fails.
        busy = True
        btnRemove.IsEnabled = False
        successCount = 0
        failedCount = 0
        progress.Value = 0
        StartLoading()
        ' A fresh GUID per run gives each manifest its own name in the temp folder.
        Dim manifest = Path.Combine(Path.GetTempPath(), $"TELVITIA_BG_{Guid.NewGuid():N}.tsv")
        Try
            ' Creates the output folder, or does nothing if it already exists, before the worker
            ' is asked to write into it.
            Directory.CreateDirectory(outputFolder)
            Dim lines As New List(Of String)
            For Each source In selected
                ' One line per image: the source path, a tab, and the target PNG path, in
                ' selection order.
                lines.Add(source & vbTab & OutputPath(source))
            Next
            File.WriteAllLines(manifest, lines, Encoding.UTF8)
            loadingDetail.Text = "Preparing background removal..."
            Dim result = Await RunBatchWorkerAsync(worker, manifest)
            ' The worker's error text is shown only when it exited non-zero and reported no
            ' per-image result at all. Otherwise the counts in the completion message describe
            ' what happened.
            If result.Item1 <> 0 AndAlso successCount + failedCount = 0 Then
                MessageBox.Show(result.Item2, "Background removal error", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
            ' The bounds check guards the index into selected. The preview is refreshed because
            ' the selected item's output may have just been created.
            If fileList.SelectedIndex >= 0 AndAlso fileList.SelectedIndex < selected.Count Then
                Dim output = OutputPath(selected(fileList.SelectedIndex))
                If File.Exists(output) Then LoadPreview(removedPreview, output)
            End If
            MessageBox.Show($"Completed. Success: {successCount}, Failed: {failedCount}" & vbCrLf & outputFolder, "SyveLin")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Background removal error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Deleting the manifest is best effort; a failure there is swallowed so the loader,
            ' button and busy flag are still restored.
            Try
                If File.Exists(manifest) Then File.Delete(manifest)
            Catch
            End Try
            StopLoading()
            btnRemove.IsEnabled = True
            busy = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the worker's exit code paired with a message: the last FATAL line if there is one,
    ''' otherwise the first FAIL line, otherwise everything the worker wrote to standard error.
    ''' </summary>
    Private Async Function RunBatchWorkerAsync(workerExe As String, manifest As String) As Task(Of Tuple(Of Integer, String))
        Dim startInfo As New ProcessStartInfo() With {
            .FileName = workerExe,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .WorkingDirectory = Path.GetDirectoryName(workerExe)
        }
        ' ArgumentList quotes each item separately, so a manifest path containing spaces reaches
        ' the worker as one argument.
        startInfo.ArgumentList.Add("--manifest")
        startInfo.ArgumentList.Add(manifest)
        ' Fixed model argument, passed to the worker unchanged.
        startInfo.ArgumentList.Add("--model")
        startInfo.ArgumentList.Add("u2netp")

        Using process As New Process()
            process.StartInfo = startInfo
            process.Start()
            ' Standard error is drained concurrently with the stdout loop, because reading the two
            ' pipes one after the other could stall if the worker fills the unread one.
            Dim errorTask = process.StandardError.ReadToEndAsync()
            Dim processed As Integer = 0
            Dim fatal As String = ""

            While True
                ' ReadLineAsync yields Nothing once the worker closes its output, which ends the
                ' loop.
                Dim line = Await process.StandardOutput.ReadLineAsync()
                If line Is Nothing Then Exit While
                ' Only lines starting with OK| or FAIL| count as processed images; of the
                ' remaining lines, only those starting with FATAL| are used.
                If line.StartsWith("OK|") OrElse line.StartsWith("FAIL|") Then
                    processed += 1
                    If line.StartsWith("OK|") Then
                        successCount += 1
                    Else
                        failedCount += 1
                        ' Only the first failure line is kept, and a FATAL line arriving later
                        ' still replaces it.
                        If fatal = "" Then fatal = line
                    End If
                    loadingDetail.Text = $"Processed {processed} / {selected.Count} images"
                    UpdateSummary(processed)
                    ' Percentage of the whole selection: 3 of 8 processed sets the bar to 37.5.
                    ' selected.Count is non-zero here because RemoveAllAsync refuses an empty
                    ' selection.
                    progress.Value = processed * 100.0 / selected.Count
                ElseIf line.StartsWith("FATAL|") Then
                    fatal = line
                End If
            End While

            ' Waiting for exit after stdout closes makes ExitCode valid. Standard error is awaited
            ' last, since that read completes only when the worker closes the stream.
            Await process.WaitForExitAsync()
            Dim errorText = Await errorTask
            Return Tuple.Create(process.ExitCode, If(fatal <> "", fatal, errorText))
        End Using
    End Function
End Class
