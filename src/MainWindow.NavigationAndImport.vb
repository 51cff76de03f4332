' Runs the window's module navigation, the zoom controls of the two preview scroll viewers, some
' small styling helpers, and the import, preview, select and delete cycle for vector parts.
' Navigation items are borders tagged with a module name and kept in navigationButtons; a click
' swaps moduleHost.Content and then restyles every item from activeModule. Wheel and button zooms
' go through Change*Zoom, then Set*Zoom (clamp and label), then ApplyZoom, which keeps the anchor
' point fixed on screen. Import fills currentSvg, resets the nesting state and rebuilds partsList
' and the source canvas. partsList rows and currentSvg.Parts share positions, and
' sourcePathByIndex maps each part number to its drawn path, so selection, clicking and deletion
' must keep all three aligned.
Imports Microsoft.Win32
Imports PdfToSvg
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' UseShellExecute hands the address to the shell so the default browser opens it; any failure
    ''' is shown as a warning instead of escaping the click handler.
    ''' </summary>
    Private Sub OpenSolteBexWebsite(sender As Object, e As RoutedEventArgs)
        Try
            Process.Start(New ProcessStartInfo With {
                .FileName = "https://vendor-site.example/",
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show("Website could not be opened: " & ex.Message,
                            "SyveLin", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The Tag carries the module name back to NavigateToModule, and the same name keys
    ''' navigationButtons so UpdateNavigation can restyle the item later; a repeated name would
    ''' replace the dictionary entry while both borders stay in the panel.
    ''' </summary>
    Private Sub AddNavigation(parent As StackPanel, name As String)
        Dim item = NavButton(name, name = activeModule)
        item.Cursor = Cursors.Hand
        item.Tag = name
        AddHandler item.MouseLeftButtonUp, AddressOf NavigateToModule
        navigationButtons(name) = item
        parent.Children.Add(item)
    End Sub

    Private Sub NavigateToModule(sender As Object, e As MouseButtonEventArgs)
        Dim item = TryCast(sender, Border)
        If item Is Nothing Then Return

        Dim moduleName = CStr(item.Tag)
        ' Clicking the module already shown does nothing, so its view is neither rebuilt nor
        ' restyled.
        If moduleName = activeModule Then Return

        Try
            ' The nesting view is a prebuilt field and is never put in the moduleViews cache.
            If moduleName = "SVG Nesting" Then
                moduleHost.Content = nestingView
            Else
                ' Each other module is built once and cached, so switching back shows the same
                ' element with whatever state it was left in.
                If Not moduleViews.ContainsKey(moduleName) Then
                    Dim moduleWindow As Window = Nothing

                    Select Case moduleName
                        Case "File Converter"
                            moduleWindow = New VectorConverterWindow()
                        Case "Image Resize"
                            moduleWindow = New ImageResizeWindow()
                        Case "Image Background Remove"
                            moduleWindow = New BackgroundRemoveWindow()
                        Case "Image Converter"
                            moduleWindow = New ImageConverterWindow()
                        Case "Cutting Studio"
                            moduleWindow = New CuttingStudioWindow()
                        Case "PPF Cost Calculator"
                            moduleWindow = New PpfCostCalculatorWindow()
                    End Select

                    ' An unrecognised name returns before activeModule changes, so the highlight
                    ' stays on the current module.
                    If moduleWindow Is Nothing Then Return

                    ' The content is detached from its window before it is hosted, because an
                    ' element can have only one logical parent; the window itself is never shown.
                    Dim view = TryCast(moduleWindow.Content, UIElement)
                    moduleWindow.Content = Nothing
                    moduleViews(moduleName) = view
                End If

                moduleHost.Content = moduleViews(moduleName)
            End If

            ' activeModule changes only after the content swap succeeds, so if an exception is
            ' thrown the previous module stays highlighted.
            activeModule = moduleName
            UpdateNavigation()
        Catch ex As Exception
            MessageBox.Show("Unable to open " & moduleName & ": " & ex.Message,
                            "SyveLin", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub UpdateNavigation()
        For Each pair In navigationButtons
            ' Exactly the entries matching activeModule get the filled, bordered look with white
            ' text, and all others are transparent with the pale label colour, using the same
            ' colours as NavButton.
            Dim active = String.Equals(pair.Key, activeModule, StringComparison.OrdinalIgnoreCase)
            pair.Value.Background = If(active,
                New SolidColorBrush(Color.FromRgb(9, 70, 126)),
                Brushes.Transparent)
            pair.Value.BorderBrush = If(active, blue, Brushes.Transparent)
            pair.Value.BorderThickness = New Thickness(If(active, 1, 0))

            Dim label = TryCast(pair.Value.Child, TextBlock)
            If label IsNot Nothing Then
                label.Foreground = If(active, textWhite, New SolidColorBrush(Color.FromRgb(199, 214, 228)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The zoom label is an existing field (txtSourceZoom or txtNestZoom), so Set*Zoom can update
    ''' it later. The out factor is 1/1.2, so one out click undoes one in click: 1.0 × 1.2 = 1.2,
    ''' then × 0.8333 = 1.0.
    ''' </summary>
    Private Function BuildZoomBar(isSource As Boolean) As UIElement
        Dim zoomOut = New Button With {.Content = "−", .Width = 36, .Height = 28, .Margin = New Thickness(3, 0, 3, 0)}
        Dim zoomIn = New Button With {.Content = "+", .Width = 36, .Height = 28, .Margin = New Thickness(3, 0, 3, 0)}
        Dim zoomReset = New Button With {.Content = "100%", .MinWidth = 58, .Height = 28, .Margin = New Thickness(3, 0, 3, 0)}
        Dim zoomText = If(isSource, txtSourceZoom, txtNestZoom)
        zoomText.Text = "Zoom 100%"
        zoomText.Foreground = muted
        zoomText.VerticalAlignment = VerticalAlignment.Center
        zoomText.Margin = New Thickness(8, 0, 8, 0)

        For Each zoomButton In New Button() {zoomOut, zoomIn, zoomReset}
            StyleZoomButton(zoomButton)
        Next

        If isSource Then
            ' Button zooms pass no anchor, so ApplyZoom keeps the middle of the viewport fixed.
            AddHandler zoomOut.Click, Sub(sender, e) ChangeSourceZoom(0.8333333333333334, Nothing)
            AddHandler zoomIn.Click, Sub(sender, e) ChangeSourceZoom(1.2, Nothing)
            AddHandler zoomReset.Click, Sub(sender, e) SetSourceZoom(1.0, Nothing)
        Else
            AddHandler zoomOut.Click, Sub(sender, e) ChangeNestZoom(0.8333333333333334, Nothing)
            AddHandler zoomIn.Click, Sub(sender, e) ChangeNestZoom(1.2, Nothing)
            AddHandler zoomReset.Click, Sub(sender, e) SetNestZoom(1.0, Nothing)
        End If

        Dim zoomBar As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 8, 2, 0)
        }
        zoomBar.Children.Add(zoomOut)
        zoomBar.Children.Add(zoomText)
        zoomBar.Children.Add(zoomIn)
        zoomBar.Children.Add(zoomReset)
        Return zoomBar
    End Function

    Private Sub StyleZoomButton(button As Button)
        button.Background = New SolidColorBrush(Color.FromRgb(15, 45, 68))
        button.Foreground = Brushes.White
        button.BorderBrush = New SolidColorBrush(Color.FromRgb(34, 111, 162))
        button.BorderThickness = New Thickness(1)
        button.FontWeight = FontWeights.SemiBold
        button.Cursor = Cursors.Hand
    End Sub

    Private Sub SourceScroll_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim anchor = e.GetPosition(sourceScroll)
        ' A positive wheel delta zooms in by 1.15 and a negative one zooms out by 1/1.15, anchored
        ' at the cursor's position in the viewer.
        ChangeSourceZoom(If(e.Delta > 0, 1.15, 1 / 1.15), anchor)
        ' Marking the event handled stops the scroll viewer from also scrolling on the same wheel
        ' turn.
        e.Handled = True
    End Sub

    Private Sub NestScroll_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim anchor = e.GetPosition(nestScroll)
        ChangeNestZoom(If(e.Delta > 0, 1.15, 1 / 1.15), anchor)
        e.Handled = True
    End Sub

    Private Sub ChangeSourceZoom(factor As Double, anchor As Point?)
        ' Zoom changes multiply the current level; the range limit is applied in SetSourceZoom.
        SetSourceZoom(sourceZoom * factor, anchor)
    End Sub

    Private Sub ChangeNestZoom(factor As Double, anchor As Point?)
        SetNestZoom(nestZoom * factor, anchor)
    End Sub

    Private Sub SetSourceZoom(value As Double, anchor As Point?)
        Dim oldZoom = sourceZoom
        ' oldZoom is captured before clamping so ApplyZoom can convert the old offsets; a request
        ' outside MinZoom..MaxZoom is held at the limit.
        sourceZoom = Math.Clamp(value, MinZoom, MaxZoom)
        ApplyZoom(sourceScroll, sourceZoomTransform, oldZoom, sourceZoom, anchor)
        ' The label rounds to a whole percent, e.g. two in clicks from 100% give 1.44 and show
        ' "Zoom 144%".
        txtSourceZoom.Text = $"Zoom {sourceZoom * 100:0}%"
    End Sub

    Private Sub SetNestZoom(value As Double, anchor As Point?)
        Dim oldZoom = nestZoom
        nestZoom = Math.Clamp(value, MinZoom, MaxZoom)
        ApplyZoom(nestScroll, nestZoomTransform, oldZoom, nestZoom, anchor)
        txtNestZoom.Text = $"Zoom {nestZoom * 100:0}%"
    End Sub

    ''' <summary>
    ''' Converts the anchor's viewport position into unscaled content coordinates, rescales, then
    ''' scrolls so that content point lands under the anchor again. Example: zoom 1, offset 100,
    ''' anchor x 200 gives contentX 300; at zoom 1.2 that point is at 360, so the new offset is 360
    ''' − 200 = 160.
    ''' </summary>
    Private Shared Sub ApplyZoom(scroll As ScrollViewer,
                                 transform As ScaleTransform,
                                 oldZoom As Double,
                                 newZoom As Double,
                                 anchor As Point?)
        Dim oldOffsetX = scroll.HorizontalOffset
        Dim oldOffsetY = scroll.VerticalOffset
        ' Without an anchor the middle of the viewport is used.
        Dim viewportPoint = If(anchor, New Point(scroll.ViewportWidth / 2, scroll.ViewportHeight / 2))
        ' The 0.0001 floor keeps a zero old zoom from dividing by zero.
        Dim contentX = (oldOffsetX + viewportPoint.X) / Math.Max(0.0001, oldZoom)
        Dim contentY = (oldOffsetY + viewportPoint.Y) / Math.Max(0.0001, oldZoom)

        transform.ScaleX = newZoom
        transform.ScaleY = newZoom
        ' Layout is brought up to date here so the offsets below are applied against the rescaled
        ' content rather than the previous layout.
        scroll.UpdateLayout()

        ' Negative offsets are cut to zero, which happens when the anchor is near the top-left
        ' edge of the content.
        scroll.ScrollToHorizontalOffset(Math.Max(0, contentX * newZoom - viewportPoint.X))
        scroll.ScrollToVerticalOffset(Math.Max(0, contentY * newZoom - viewportPoint.Y))
    End Sub

    ''' <summary>
    ''' Builds the initial look of a navigation item; its colours must match those UpdateNavigation
    ''' applies, or an item would change look on its first restyle.
    ''' </summary>
    Private Function NavButton(label As String, active As Boolean) As Border
        Dim b As New Border With {
            .CornerRadius = New CornerRadius(8),
            .Margin = New Thickness(0, 4, 0, 4),
            .Padding = New Thickness(14, 12, 14, 12)
        }
        If active Then
            b.Background = New SolidColorBrush(Color.FromRgb(9, 70, 126))
            b.BorderBrush = blue
            b.BorderThickness = New Thickness(1)
        Else
            b.Background = Brushes.Transparent
        End If
        b.Child = New TextBlock With {.Text = label, .Foreground = If(active, textWhite, New SolidColorBrush(Color.FromRgb(199, 214, 228))), .FontSize = 15}
        Return b
    End Function

    Private Function ActionButton(label As String, bg As Brush) As Button
        Dim b As New Button With {.Content = label}
        StyleActionButton(b, bg)
        Return b
    End Function

    Private Sub StyleActionButton(b As Button, bg As Brush)
        b.Background = bg
        b.Foreground = Brushes.White
        b.BorderThickness = New Thickness(0)
        b.Padding = New Thickness(16, 10, 16, 10)
        ' The right margin spaces buttons that are placed side by side.
        b.Margin = New Thickness(0, 0, 10, 0)
        b.FontWeight = FontWeights.SemiBold
        b.Cursor = Cursors.Hand
    End Sub

    Private Function LabelText(t As String) As TextBlock
        Return New TextBlock With {.Text = t, .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 0, 0)}
    End Function

    ''' <summary>
    ''' Returns the border; callers add their content to the DockPanel inside it after the title.
    ''' </summary>
    Private Function PanelBox(title As String) As Border
        Dim b As New Border With {
            .Background = panel,
            .CornerRadius = New CornerRadius(10),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(30, 89, 126)),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(10)
        }
        ' A DockPanel, not a StackPanel, so the last child fills the rest of the panel's height and
        ' a scroll viewer in it gets a finite height to scroll within.
        Dim sp As New DockPanel
        sp.Children.Add(New TextBlock With {.Text = title, .Foreground = textWhite, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(2, 0, 0, 8)})
        ' Only the title is docked to the top, so the last child added later fills the remaining
        ' space.
        DockPanel.SetDock(sp.Children(0), Dock.Top)
        b.Child = sp
        Return b
    End Function

    ''' <summary>
    ''' SVG files load directly; for a PDF only the first page is converted to a temporary SVG,
    ''' which is then loaded along with the PDF path. Success resets every piece of nesting state,
    ''' while failure clears the document and previews.
    ''' </summary>
    Private Sub ImportSvg(sender As Object, e As RoutedEventArgs)
        Dim dlg As New OpenFileDialog With {
            .Filter = "Vector files (*.svg;*.pdf)|*.svg;*.pdf|SVG files (*.svg)|*.svg|PDF files (*.pdf)|*.pdf",
            .Multiselect = False,
            .Title = "Import SVG / PDF"
        }
        ' ShowDialog returns a nullable Boolean, so this test covers both cancel and a null
        ' result.
        If dlg.ShowDialog() <> True Then Return

        Dim ext = IO.Path.GetExtension(dlg.FileName).ToLowerInvariant()
        Dim tempSvg As String = Nothing

        Try
            If ext = ".svg" Then
                txtStatus.Text = "Reading SVG vector parts..."
                currentSvg = SvgDocumentData.Load(dlg.FileName)
            ElseIf ext = ".pdf" Then
                txtStatus.Text = "Converting PDF to vector SVG..."
                ' A fresh GUID folder per import keeps repeated imports from sharing a temporary
                ' file, and the Finally block removes the whole folder.
                Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "SyveLinPdfImport", Guid.NewGuid().ToString("N"))
                IO.Directory.CreateDirectory(folder)
                tempSvg = IO.Path.Combine(folder, "page_001.svg")

                Using doc = PdfDocument.Open(dlg.FileName)
                    Dim pageCount = 0
                    ' Every page is walked to count the pages, but only the first is written to
                    ' SVG.
                    For Each page In doc.Pages
                        pageCount += 1
                        If pageCount = 1 Then page.SaveAsSvg(tempSvg)
                    Next
                    If pageCount = 0 Then Throw New IO.InvalidDataException("The PDF contains no pages.")
                    ' A multi-page PDF still imports; the message only reports that page 1 was
                    ' used.
                    If pageCount > 1 Then MessageBox.Show($"This PDF has {pageCount} pages. Page 1 was imported for nesting.", "Multi-page PDF", MessageBoxButton.OK, MessageBoxImage.Information)
                End Using

                If Not IO.File.Exists(tempSvg) Then Throw New IO.InvalidDataException("PDF could not be converted to SVG.")
                currentSvg = SvgDocumentData.LoadPdfConverted(tempSvg, dlg.FileName)
            Else
                ' Any other extension goes to the Catch block, which clears the current document.
                Throw New IO.InvalidDataException("Only SVG and PDF vector files are supported.")
            End If

            ' A plan built for the previous parts is dropped, and nestVariation and the button
            ' text go back to their starting values.
            currentPlan = Nothing
            nestVariation = 0
            btnNest.Content = "Auto Nest"
            btnExport.IsEnabled = False
            partsList.Items.Clear()
            sourcePathByIndex.Clear()
            nestCanvas.Children.Clear()

            For Each part In currentSvg.Parts
                ' Rows are added in Parts order, which keeps list position equal to Parts
                ' position, e.g. "Part 007    120.5 x 40 mm".
                partsList.Items.Add($"Part {part.Index:000}    {part.WidthMm:0.##} x {part.HeightMm:0.##} mm")
            Next

            DrawSourcePreview()
            txtSummary.Text = $"{currentSvg.Parts.Count} vector part(s) detected • {currentSvg.WidthMm:0.0} x {currentSvg.HeightMm:0.0} mm"
            txtStatus.Text = If(ext = ".pdf",
                                $"PDF imported: {currentSvg.Parts.Count} vector part(s) • size normalized to mm",
                                $"SVG imported: {currentSvg.Parts.Count} real vector part(s)")
        Catch ex As Exception
            ' The old document is dropped, so its plan, list and previews go with it.
            currentSvg = Nothing
            currentPlan = Nothing
            btnExport.IsEnabled = False
            partsList.Items.Clear()
            nestCanvas.Children.Clear()
            ' With currentSvg set to Nothing, this call only empties the source canvas and the
            ' path map.
            DrawSourcePreview()
            MessageBox.Show(ex.Message, "Vector Import Error", MessageBoxButton.OK, MessageBoxImage.Error)
            txtStatus.Text = "Vector import error"
        Finally
            ' tempSvg is set only on the PDF path, so SVG imports skip cleanup; cleanup errors are
            ' swallowed so they cannot replace the import result or its message.
            If Not String.IsNullOrWhiteSpace(tempSvg) Then
                Try
                    Dim tempFolder = IO.Path.GetDirectoryName(tempSvg)
                    If Not String.IsNullOrWhiteSpace(tempFolder) AndAlso IO.Directory.Exists(tempFolder) Then
                        IO.Directory.Delete(tempFolder, True)
                    End If
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Draws one clickable path per part and rebuilds sourcePathByIndex. The canvas is at least 300
    ''' px each way, otherwise the document size in mm times the scale plus 18 px on each side; at a
    ''' scale of 2 px per mm, a 200 mm wide document gives 436 px.
    ''' </summary>
    Private Sub DrawSourcePreview()
        sourceCanvas.Children.Clear()
        sourcePathByIndex.Clear()
        If currentSvg Is Nothing Then Return

        Dim scale As Double = PreviewPxPerMm
        Dim padding As Double = 18

        sourceCanvas.Width = Math.Max(300, currentSvg.WidthMm * scale + padding * 2)
        sourceCanvas.Height = Math.Max(300, currentSvg.HeightMm * scale + padding * 2)

        For Each part In currentSvg.Parts
            ' The transform is set on a copy, so part.Geometry stays as loaded and can be redrawn
            ' again.
            Dim g = part.Geometry.CloneCurrentValue()

            ' Scaling goes from the part's units to mm and then from mm to pixels; the shift comes
            ' last, so the padding stays 18 px at any scale.
            Dim tg As New TransformGroup()
            tg.Children.Add(New ScaleTransform(part.UnitScaleMm, part.UnitScaleMm))
            tg.Children.Add(New ScaleTransform(scale, scale))
            tg.Children.Add(New TranslateTransform(padding, padding))
            g.Transform = tg

            ' The Tag holds the part's own number, not its list position, because the two drift
            ' apart after deletions.
            Dim p As New Path With {
                .Data = g,
                .Fill = Brushes.Black,
                .Stroke = New SolidColorBrush(Color.FromRgb(18, 72, 105)),
                .StrokeThickness = 0.7,
                .SnapsToDevicePixels = True,
                .Tag = part.Index,
                .Cursor = Cursors.Hand
            }
            AddHandler p.MouseLeftButtonDown, AddressOf SourcePart_MouseLeftButtonDown
            sourcePathByIndex(part.Index) = p
            sourceCanvas.Children.Add(p)
        Next
    End Sub

    Private Sub PartsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        HighlightSelectedSourcePart()
    End Sub

    ''' <summary>
    ''' Every path is reset to the normal stroke first, so only the current selection stays orange.
    ''' </summary>
    Private Sub HighlightSelectedSourcePart()
        For Each item In sourcePathByIndex
            item.Value.Stroke = New SolidColorBrush(Color.FromRgb(18, 72, 105))
            item.Value.StrokeThickness = 0.7
        Next

        ' The list position indexes currentSvg.Parts directly, which relies on both staying in the
        ' same order.
        If currentSvg Is Nothing OrElse partsList.SelectedIndex < 0 OrElse partsList.SelectedIndex >= currentSvg.Parts.Count Then Return
        Dim part = currentSvg.Parts(partsList.SelectedIndex)
        Dim p As Path = Nothing
        If sourcePathByIndex.TryGetValue(part.Index, p) Then
            p.Stroke = orange
            p.StrokeThickness = 3
            ' The raised z-index draws the highlighted part above any overlapping parts.
            System.Windows.Controls.Panel.SetZIndex(p, 1000)
            p.BringIntoView()
            txtStatus.Text = $"Selected Part {part.Index:000} • {part.WidthMm:0.##} x {part.HeightMm:0.##} mm"
        End If
    End Sub

    Private Sub SourcePart_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim p As Path = TryCast(sender, Path)
        If p Is Nothing OrElse currentSvg Is Nothing OrElse p.Tag Is Nothing Then Return
        Dim targetPartIndex As Integer = CInt(p.Tag)
        ' The part number is mapped back to a list position: after Part 002 is deleted, Part 003
        ' sits at position 1.
        Dim listIndex = currentSvg.Parts.FindIndex(Function(part) part.Index = targetPartIndex)
        If listIndex >= 0 Then
            ' Setting SelectedIndex raises SelectionChanged, which highlights the part.
            partsList.SelectedIndex = listIndex
            partsList.ScrollIntoView(partsList.SelectedItem)
        End If
        ' Marking the event handled stops the click from also reaching elements under the path.
        e.Handled = True
    End Sub

    Private Sub PartsList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' PreviewKeyDown catches Delete before the list box handles the key itself.
        If e.Key = Key.Delete Then
            DeleteSelectedPart()
            e.Handled = True
        End If
    End Sub

    Private Sub DeleteSelectedPart_Click(sender As Object, e As RoutedEventArgs)
        DeleteSelectedPart()
    End Sub

    ''' <summary>
    ''' Removes the part from the document and the list at the same position, which keeps them
    ''' aligned, then drops the plan and redraws the preview. Only the in-memory document changes
    ''' here.
    ''' </summary>
    Private Sub DeleteSelectedPart()
        If currentSvg Is Nothing OrElse partsList.SelectedIndex < 0 OrElse partsList.SelectedIndex >= currentSvg.Parts.Count Then Return

        Dim listIndex = partsList.SelectedIndex
        Dim part = currentSvg.Parts(listIndex)
        currentSvg.Parts.RemoveAt(listIndex)
        partsList.Items.RemoveAt(listIndex)

        currentPlan = Nothing
        nestVariation = 0
        btnNest.Content = "Auto Nest"
        btnExport.IsEnabled = False
        nestCanvas.Children.Clear()
        DrawSourcePreview()

        ' Selection moves to the row now at the deleted position, or to the last row; deleting
        ' position 4 of 5 selects position 3. It is set after the redraw so the highlight finds
        ' the new paths.
        If partsList.Items.Count > 0 Then
            partsList.SelectedIndex = Math.Min(listIndex, partsList.Items.Count - 1)
        End If

        txtSummary.Text = $"{currentSvg.Parts.Count} vector part(s) remaining • deleted Part {part.Index:000} from current working layout"
        txtStatus.Text = $"Part {part.Index:000} deleted from working SVG. Original disk file unchanged."
    End Sub
End Class
