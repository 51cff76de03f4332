' Keeps the selected canvas object in sync with the text and property editor boxes, records undo
' history, shows the machine cut-area boundary and turns canvas shapes into point paths for
' cutting. Editor edits flow through ApplyTextEditorToSelected or ApplyProperties onto
' selectedItem, and UpdateProperties then reads the applied values back into the boxes. History is
' kept in two parallel forms: XAML snapshots of every item (CommitHistory, RestoreHistoryState),
' and stacks of paired undo/redo delegates that Ctrl+Z/Ctrl+Y and the undo buttons replay. The
' restoringHistory flag is set during any replay so that nothing replayed is recorded again.
' SetPhysicalCutArea sizes the canvas in millimetres, and BuildMachineCutPaths measures each shape
' against that page.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Net.Http
Imports Microsoft.Win32
Imports System.Windows.Media

Imports System.Xml.Linq
Imports ImageSharp = SixLabors.ImageSharp
Imports ImageSharpImage = SixLabors.ImageSharp.Image
Imports WpfImage = System.Windows.Controls.Image
Imports TextBlock = System.Windows.Controls.TextBlock
Imports WpfPath = System.Windows.Shapes.Path
Imports WpfPoint = System.Windows.Point

Partial Public Class CuttingStudioWindow
    Inherits Window

    ''' <summary>
    ''' Only a selected TextBlock is edited. The order matters: content, font, size, style and
    ''' colour are set first, then layout is forced so that UpdateProperties and the resize visuals
    ''' read the new measured size, and only then is the layer caption rebuilt.
    ''' </summary>
    Private Sub ApplyTextEditorToSelected()
        Dim editedText = TryCast(selectedItem, TextBlock)
        If editedText Is Nothing Then
            Return
        End If

        editedText.Text = textContentBox.Text

        ' An item chosen from the font list wins over typed text in the editable box.
        Dim fontName = If(textFontBox.SelectedItem IsNot Nothing, textFontBox.SelectedItem.ToString(), textFontBox.Text)
        If Not String.IsNullOrWhiteSpace(fontName) Then
            ' Any exception from building the family is swallowed, so the previous font stays.
            Try
                editedText.FontFamily = New System.Windows.Media.FontFamily(fontName.Trim())
            Catch
            End Try
        End If

        ' Typed text wins. The list selection is used only when the box is blank. Parsing is
        ' invariant, so "12.5" applies but "12,5" fails and the size stays unchanged.
        Dim sizeText = If(String.IsNullOrWhiteSpace(textSizeBox.Text) AndAlso textSizeBox.SelectedItem IsNot Nothing, textSizeBox.SelectedItem.ToString(), textSizeBox.Text)
        Dim newFontSize As Double
        If Double.TryParse(sizeText, NumberStyles.Float, CultureInfo.InvariantCulture, newFontSize) Then
            ' Out-of-range sizes are pinned rather than rejected: 600 becomes 400 and 2 becomes 4.
            editedText.FontSize = Math.Clamp(newFontSize, 4, 400)
        End If

        ' Weight and slant are matched by substring, so "Bold Italic" sets both, and a missing
        ' selection means regular upright text.
        Dim styleName = If(textStyleBox.SelectedItem Is Nothing, "Regular", textStyleBox.SelectedItem.ToString())
        editedText.FontWeight = If(styleName.Contains("Bold", StringComparison.OrdinalIgnoreCase), FontWeights.Bold, FontWeights.Normal)
        editedText.FontStyle = If(styleName.Contains("Italic", StringComparison.OrdinalIgnoreCase), FontStyles.Italic, FontStyles.Normal)

        ' A missing colour selection falls back to black, the same result TextBrushFromName gives
        ' for unknown names.
        Dim colorName = If(textColorBox.SelectedItem Is Nothing, "Black", textColorBox.SelectedItem.ToString())
        editedText.Foreground = TextBrushFromName(colorName)

        editedText.UpdateLayout()
        designCanvas.UpdateLayout()
        UpdateProperties()
        UpdateTextResizeVisuals()

        ' items and layersList are parallel by index. The bounds check skips the caption update if
        ' the two lists differ in length.
        Dim itemIndex = items.IndexOf(editedText)
        If itemIndex >= 0 AndAlso itemIndex < layersList.Items.Count Then
            ' For example, a 30-character text becomes its first 24 characters plus an ellipsis.
            ' Only Environment.NewLine sequences are flattened to spaces.
            Dim caption = If(String.IsNullOrWhiteSpace(editedText.Text), "Text", editedText.Text.Replace(Environment.NewLine, " ").Trim())
            If caption.Length > 24 Then
                caption = caption.Substring(0, 24) & "…"
            End If
            ' Tag carries the layer label. RestoreHistoryState and ReAddExistingItem read it back,
            ' so the caption survives XAML snapshots.
            editedText.Tag = "Text - " & caption
            layersList.Items(itemIndex) = editedText.Tag.ToString()
        End If

        ShowStatus("Text updated | " & editedText.FontFamily.Source & " | " & editedText.FontSize.ToString("0.#", CultureInfo.InvariantCulture) & " pt")
    End Sub

    ''' <summary>
    ''' Matching ignores case and surrounding spaces, and a null name is treated as empty. Every
    ''' unlisted name, including empty, gives black.
    ''' </summary>
    Private Shared Function TextBrushFromName(name As String) As Brush
        Dim normalized = If(name, "").Trim().ToLowerInvariant()
        Select Case normalized
            Case "white"
                Return Brushes.White
            Case "red"
                Return Brushes.Red
            Case "blue"
                Return Brushes.Blue
            Case "orange"
                Return Brushes.Orange
            Case "green"
                Return Brushes.Green
            Case "gray", "grey"
                Return Brushes.Gray
            Case Else
                Return Brushes.Black
        End Select
    End Function

    ''' <summary>
    ''' Inverse of TextBrushFromName for its six named colours, so Brushes.Gray maps to "Gray" and
    ''' back. Any other solid colour, any non-solid brush and Nothing all report "Black".
    ''' </summary>
    Private Shared Function BrushName(brush As Brush) As String
        Dim solid = TryCast(brush, SolidColorBrush)
        If solid Is Nothing Then
            Return "Black"
        End If
        Dim solidColor = solid.Color
        If solidColor = Colors.White Then Return "White"
        If solidColor = Colors.Red Then Return "Red"
        If solidColor = Colors.Blue Then Return "Blue"
        If solidColor = Colors.Orange Then Return "Orange"
        If solidColor = Colors.Green Then Return "Green"
        If solidColor = Colors.Gray Then Return "Gray"
        Return "Black"
    End Function

    ''' <summary>
    ''' Each box is applied on its own, so an unparsable box is skipped and the others still apply.
    ''' Positions and sizes are typed in the display unit, converted to mm by DisplayToMm and then
    ''' scaled by PixelsPerMm to canvas pixels.
    ''' </summary>
    Private Sub ApplyProperties(sender As Object, e As RoutedEventArgs)
        If selectedItem Is Nothing Then
            Return
        End If

        Dim x As Double
        If Double.TryParse(xBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, x) Then
            Canvas.SetLeft(selectedItem, DisplayToMm(x) * PixelsPerMm)
        End If

        Dim y As Double
        If Double.TryParse(yBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
            Canvas.SetTop(selectedItem, DisplayToMm(y) * PixelsPerMm)
        End If

        Dim w As Double
        ' Width and height are applied only when positive, and never to Line or Polyline shapes,
        ' whose extent comes from their points.
        If Double.TryParse(widthBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, w) AndAlso w > 0 AndAlso TypeOf selectedItem IsNot System.Windows.Shapes.Line AndAlso TypeOf selectedItem IsNot System.Windows.Shapes.Polyline Then
            selectedItem.Width = DisplayToMm(w) * PixelsPerMm
        End If

        Dim h As Double
        If Double.TryParse(heightBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, h) AndAlso h > 0 AndAlso TypeOf selectedItem IsNot System.Windows.Shapes.Line AndAlso TypeOf selectedItem IsNot System.Windows.Shapes.Polyline Then
            selectedItem.Height = DisplayToMm(h) * PixelsPerMm
        End If

        Dim r As Double
        ' The rotation value is passed to SetItemRotation as typed, without any unit conversion.
        If Double.TryParse(rotationBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, r) Then
            SetItemRotation(selectedItem, r)
        End If

        ' Reading back overwrites every box with the applied state, so a rejected entry shows the
        ' current value again.
        UpdateProperties()
        UpdateTextResizeVisuals()
        ShowStatus("Object properties applied in " & UnitSuffix())
    End Sub

    ''' <summary>
    ''' Reverses ApplyProperties: canvas pixels are divided by PixelsPerMm, then converted to the
    ''' display unit. At 4 pixels per mm, a left of 40 px would give 10 mm before MmToDisplay.
    ''' </summary>
    Private Sub UpdateProperties()
        If selectedItem Is Nothing Then
            Return
        End If

        Dim logicalLeft = SafeCanvasLeft(selectedItem) / PixelsPerMm
        Dim logicalTop = SafeCanvasTop(selectedItem) / PixelsPerMm
        xBox.Text = FormatDisplayValue(MmToDisplay(logicalLeft))
        yBox.Text = FormatDisplayValue(MmToDisplay(logicalTop))
        ' Size comes from the item's bounds, not from Width and Height, so lines, polylines and
        ' auto-sized text report their real extent. Empty bounds show as 0.
        Dim itemBounds = GetItemBounds(selectedItem)
        Dim logicalWidth As Double = 0
        Dim logicalHeight As Double = 0
        If Not itemBounds.IsEmpty Then
            logicalWidth = itemBounds.Width / PixelsPerMm
            logicalHeight = itemBounds.Height / PixelsPerMm
        End If
        widthBox.Text = FormatDisplayValue(MmToDisplay(Math.Max(0, logicalWidth)))
        heightBox.Text = FormatDisplayValue(MmToDisplay(Math.Max(0, logicalHeight)))
        rotationBox.Text = GetCurrentRotation(selectedItem).ToString("0.0", CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Only the box texts are reset. No item is changed.
    ''' </summary>
    Private Sub ClearProperties()
        xBox.Text = "0.0"
        yBox.Text = "0.0"
        widthBox.Text = "0.0"
        heightBox.Text = "0.0"
        rotationBox.Text = "0.0"
    End Sub

    ''' <summary>
    ''' An element that was never positioned returns NaN from Canvas.GetLeft, and the canvas draws
    ''' such an element at 0, so 0 is reported.
    ''' </summary>
    Private Shared Function SafeCanvasLeft(fe As FrameworkElement) As Double
        Dim value = Canvas.GetLeft(fe)
        Return If(Double.IsNaN(value), 0, value)
    End Function

    Private Shared Function SafeCanvasTop(fe As FrameworkElement) As Double
        Dim value = Canvas.GetTop(fe)
        Return If(Double.IsNaN(value), 0, value)
    End Function

    ''' <summary>
    ''' A NaN or infinite value is set as 0, the value SafeCanvasLeft and SafeCanvasTop read for an
    ''' unpositioned element.
    ''' </summary>
    Private Shared Sub SetSafeCanvasLeftTop(fe As FrameworkElement, left As Double, top As Double)
        Canvas.SetLeft(fe, If(Double.IsFinite(left), left, 0))
        Canvas.SetTop(fe, If(Double.IsFinite(top), top, 0))
    End Sub

    ''' <summary>
    ''' The selection look is removed before serialising so that snapshots never store the
    ''' highlight. Finally puts it back even if XamlWriter.Save throws. The selection is iterated
    ''' from a copy.
    ''' </summary>
    Private Function CaptureHistoryState() As List(Of String)
        Dim state As New List(Of String)()
        Dim selectedItemsSnapshot = selectedItems.ToList()
        For Each item In selectedItemsSnapshot
            ClearSelectionVisual(item)
        Next

        Try
            For Each item In items
                state.Add(System.Windows.Markup.XamlWriter.Save(item))
            Next
        Finally
            For Each item In selectedItemsSnapshot
                ApplySelectionVisual(item)
            Next
        End Try

        Return state
    End Function

    ''' <summary>
    ''' While restoringHistory is set, replayed actions do not record themselves. Any new action
    ''' clears the redo stack, so redo only ever follows a chain of undos.
    ''' </summary>
    Private Sub PushDirectAction(name As String, undoAction As Action, redoAction As Action)
        If restoringHistory OrElse undoAction Is Nothing OrElse redoAction Is Nothing Then
            Return
        End If

        directUndoActions.Push(New StudioDirectAction With {
            .Name = name,
            .UndoAction = undoAction,
            .RedoAction = redoAction
        })
        directRedoActions.Clear()
    End Sub

    ''' <summary>
    ''' The step is popped, its undo delegate runs with restoringHistory set, and then the step
    ''' moves to the redo stack. The empty-stack message shows whenever no direct actions are
    ''' stacked.
    ''' </summary>
    Private Sub DirectUndo()
        If directUndoActions.Count = 0 Then
            ShowStatus("Nothing to undo - imported SVG is protected")
            Return
        End If

        Dim stepAction = directUndoActions.Pop()
        restoringHistory = True
        Try
            stepAction.UndoAction.Invoke()
        Finally
            restoringHistory = False
        End Try
        directRedoActions.Push(stepAction)
        ' The replayed action may have removed or re-added the selected item, so the primary
        ' selection and layout are refreshed afterwards.
        UpdatePrimarySelection()
        designCanvas.UpdateLayout()
        ShowStatus($"Undo: {stepAction.Name} | {directUndoActions.Count} step(s) remain")
    End Sub

    ''' <summary>
    ''' Mirrors DirectUndo with the stacks swapped: a redone step returns to the undo stack.
    ''' </summary>
    Private Sub DirectRedo()
        If directRedoActions.Count = 0 Then
            ShowStatus("Nothing to redo")
            Return
        End If

        Dim stepAction = directRedoActions.Pop()
        restoringHistory = True
        Try
            stepAction.RedoAction.Invoke()
        Finally
            restoringHistory = False
        End Try
        directUndoActions.Push(stepAction)
        UpdatePrimarySelection()
        designCanvas.UpdateLayout()
        ShowStatus($"Redo: {stepAction.Name} | {directRedoActions.Count} step(s) remain")
    End Sub

    Private Sub RemoveExistingItem(item As FrameworkElement)
        If item Is Nothing Then
            Return
        End If

        selectedItems.Remove(item)
        If selectedItem Is item Then
            selectedItem = Nothing
        End If

        ' The index is captured before removal so that the layer row at the same position is
        ' removed too. No history is recorded here.
        Dim index = items.IndexOf(item)
        If designCanvas.Children.Contains(item) Then
            designCanvas.Children.Remove(item)
        End If
        If index >= 0 Then
            items.RemoveAt(index)
            If index < layersList.Items.Count Then
                layersList.Items.RemoveAt(index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An item already in items is ignored, so a repeated replay cannot duplicate it. A valid
    ''' insertIndex restores the item's old layer position; -1 or an out-of-range index appends it.
    ''' </summary>
    Private Sub ReAddExistingItem(item As FrameworkElement, Optional insertIndex As Integer = -1)
        If item Is Nothing OrElse items.Contains(item) Then
            Return
        End If

        If Not designCanvas.Children.Contains(item) Then
            designCanvas.Children.Add(item)
        End If

        If insertIndex >= 0 AndAlso insertIndex <= items.Count Then
            items.Insert(insertIndex, item)
            ' Math.Min keeps the list insert in range if layersList has fallen shorter than items.
            layersList.Items.Insert(Math.Min(insertIndex, layersList.Items.Count), If(TryCast(item.Tag, String), "Object"))
            Return
        End If

        items.Add(item)
        layersList.Items.Add(If(TryCast(item.Tag, String), "Object"))
    End Sub

    ''' <summary>
    ''' Snapshot undo: entries after historyIndex are discarded, the new state is appended and the
    ''' history is capped at 60. With 60 entries at index 59, an append makes 61, the oldest is
    ''' dropped and the index returns to 59.
    ''' </summary>
    Private Sub CommitHistory()
        If restoringHistory Then
            Return
        End If

        Dim state = CaptureHistoryState()
        If historyIndex < history.Count - 1 Then
            history.RemoveRange(historyIndex + 1, history.Count - historyIndex - 1)
        End If

        history.Add(state)
        historyIndex = history.Count - 1
        If history.Count > 60 Then
            history.RemoveAt(0)
            historyIndex -= 1
        End If
    End Sub

    ''' <summary>
    ''' Clears both history forms and any pending before-state, so nothing from an earlier document
    ''' can be undone.
    ''' </summary>
    Private Sub ResetHistory()
        history.Clear()
        historyIndex = -1
        directUndoActions.Clear()
        directRedoActions.Clear()
        pendingBeforeState = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the design from a snapshot with restoringHistory set, so registering the restored
    ''' items records no history. Only items are removed from the canvas; the boundary and selection
    ''' visuals stay. An entry that does not parse to a FrameworkElement is skipped, and a
    ''' XamlReader.Parse exception propagates after the flag is cleared.
    ''' </summary>
    Private Sub RestoreHistoryState(state As List(Of String))
        restoringHistory = True
        Try
            ClearSelection()
            For Each oldItem In items.ToList()
                designCanvas.Children.Remove(oldItem)
            Next
            items.Clear()
            layersList.Items.Clear()

            For Each itemXaml In state
                Dim restored = TryCast(System.Windows.Markup.XamlReader.Parse(itemXaml), FrameworkElement)
                If restored IsNot Nothing Then
                    designCanvas.Children.Add(restored)
                    RegisterExistingCanvasItem(restored, If(TryCast(restored.Tag, String), "Object"))
                End If
            Next

            selectionRect.Visibility = Visibility.Collapsed
            ShowStatus($"History restored | {items.Count} object(s)")
        Finally
            restoringHistory = False
        End Try
    End Sub

    ''' <summary>
    ''' PreviewKeyDown runs before the focused control, so the Ctrl shortcuts work even while a text
    ''' box has focus. Delete is left to a focused TextBox so that it still edits text.
    ''' </summary>
    Private Sub CuttingStudio_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            If e.Key = Key.Z Then
                DirectUndo()
                e.Handled = True
                Return
            End If
            If e.Key = Key.Y Then
                DirectRedo()
                e.Handled = True
                Return
            End If
            If e.Key = Key.D Then
                DuplicateSelected(Nothing, New RoutedEventArgs())
                e.Handled = True
                Return
            End If
        End If

        If e.Key = Key.Delete AndAlso Not (TypeOf Keyboard.FocusedElement Is TextBox) Then
            DeleteSelected(Nothing, New RoutedEventArgs())
            e.Handled = True
        End If
    End Sub

    Private Sub UndoAction(sender As Object, e As RoutedEventArgs)
        DirectUndo()
    End Sub

    Private Sub RedoAction(sender As Object, e As RoutedEventArgs)
        DirectRedo()
    End Sub

    Private Sub FitCanvas(sender As Object, e As RoutedEventArgs)
        FitImportedArtworkToView()
        ' Only the view zoom changes; the item sizes in mm stay the same.
        ShowStatus($"Fit to view | Zoom {currentViewZoom * 100:0}% | physical dimensions unchanged")
    End Sub

    Private Sub MachineSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Both prepared-profile flags are cleared on any machine change.
        cameoProfilePrepared = False
        graphtecProfilePrepared = False
        If machineBox.SelectedItem IsNot Nothing Then
            ShowMachineCutAreaBoundary()
        End If
        UpdateMachineSettingsUi()
    End Sub

    ''' <summary>
    ''' Re-selecting the same machine raises no SelectionChanged event, so closing the drop-down
    ''' shows the boundary again.
    ''' </summary>
    Private Sub MachineDropDownClosed(sender As Object, e As EventArgs)
        If machineBox.SelectedItem IsNot Nothing Then
            ShowMachineCutAreaBoundary()
        End If
    End Sub

    ''' <summary>
    ''' The rectangle is added once and then resized to the canvas on every call. The 0.75 inset is
    ''' half the 1.5 stroke, so the whole stroke lies inside the canvas: it ends 0.75 from the right
    ''' and bottom edges. Z-index 4900 keeps it above items with lower z-indexes.
    ''' </summary>
    Private Sub EnsureCutAreaBoundaryVisual()
        If Not designCanvas.Children.Contains(cutAreaBoundaryRect) Then
            designCanvas.Children.Add(cutAreaBoundaryRect)
        End If

        cutAreaBoundaryRect.Stroke = New SolidColorBrush(Color.FromRgb(68, 74, 80))
        cutAreaBoundaryRect.StrokeThickness = 1.5
        cutAreaBoundaryRect.Width = Math.Max(1, designCanvas.Width - 1.5)
        cutAreaBoundaryRect.Height = Math.Max(1, designCanvas.Height - 1.5)
        Canvas.SetLeft(cutAreaBoundaryRect, 0.75)
        Canvas.SetTop(cutAreaBoundaryRect, 0.75)
        System.Windows.Controls.Panel.SetZIndex(cutAreaBoundaryRect, 4900)
    End Sub

    Private Sub ShowMachineCutAreaBoundary()
        ' The flag makes SetPhysicalCutArea resize the boundary whenever the canvas size changes
        ' later.
        machineBoundaryActivated = True
        cutAreaBorder.BorderBrush = Brushes.Transparent
        cutAreaBorder.BorderThickness = New Thickness(0)
        EnsureCutAreaBoundaryVisual()
        cutAreaBoundaryRect.Visibility = Visibility.Visible
        System.Windows.Controls.Panel.SetZIndex(cutAreaBoundaryRect, 4900)
    End Sub

    Private Sub HideMachineCutAreaBoundary()
        machineBoundaryActivated = False
        cutAreaBorder.BorderBrush = Brushes.Transparent
        cutAreaBorder.BorderThickness = New Thickness(0)
        cutAreaBoundaryRect.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Only an exact "Cameo 4" selection enables the speed, force, depth and passes boxes; any
    ''' other machine dims them to 0.45 opacity.
    ''' </summary>
    Private Sub UpdateMachineSettingsUi()
        If machineBox Is Nothing OrElse machineBox.SelectedItem Is Nothing Then
            Return
        End If

        Dim machine = machineBox.SelectedItem.ToString()
        Dim isCameo = machine = "Cameo 4"
        speedBox.IsEnabled = isCameo
        forceBox.IsEnabled = isCameo
        depthBox.IsEnabled = isCameo
        passesBox.IsEnabled = isCameo
        Dim settingsOpacity = If(isCameo, 1.0, 0.45)
        speedBox.Opacity = settingsOpacity
        forceBox.Opacity = settingsOpacity
        depthBox.Opacity = settingsOpacity
        passesBox.Opacity = settingsOpacity

        If machine = "Mimaki CG-60AR" Then
            ShowStatus("Mimaki CG-60AR selected | paper size will be detected automatically | cutter condition stays on Mimaki panel")
        ElseIf machine = "Graphtec CE6000-120" Then
            ShowStatus("Graphtec CE6000-120 selected | first CUT sets width 1190 mm | Force/Speed stay on Graphtec panel")
        Else
            ShowStatus("Cameo 4 selected | Force 1-33, Speed 1-10, Depth 0-10, Passes 1-10")
        End If
    End Sub

    ''' <summary>
    ''' lengthMm sets the horizontal extent and widthMm the vertical one, each held to at least 1
    ''' mm, so 1190 by 500 mm gives a wide canvas. materialWidthBox shows the unclamped widthMm.
    ''' Scrolling returns to the origin before the rulers are redrawn.
    ''' </summary>
    Private Sub SetPhysicalCutArea(lengthMm As Double, widthMm As Double)
        importedDocumentWidthMm = Math.Max(1, lengthMm)
        importedDocumentHeightMm = Math.Max(1, widthMm)
        designCanvas.Width = Math.Max(1, lengthMm * PixelsPerMm)
        designCanvas.Height = Math.Max(1, widthMm * PixelsPerMm)
        If machineBoundaryActivated Then
            ShowMachineCutAreaBoundary()
        End If
        materialWidthBox.Text = FormatDisplayValue(MmToDisplay(widthMm))
        designCanvas.UpdateLayout()
        canvasScroll.UpdateLayout()
        canvasScroll.ScrollToHorizontalOffset(0)
        canvasScroll.ScrollToVerticalOffset(0)
        UpdateRulers()
    End Sub


    ''' <summary>
    ''' Only Shape items are cut; any other item counts as excluded. Each rendered geometry is
    ''' flattened to straight segments within 0.125 px and mapped into canvas coordinates, which
    ''' include position and rotation. Items are all-or-nothing: one point outside the page excludes
    ''' the whole item, and any exception also counts as an exclusion.
    ''' </summary>
    Private Function BuildMachineCutPaths(pageLengthMm As Double, pageWidthMm As Double) As CutPathBuildResult
        Dim result As New CutPathBuildResult()
        ' The page polygon is built in canvas pixels, the same space as the transformed points.
        Dim pagePolygon = MachineCutArea.BuildCutAreaRectPolygon(pageLengthMm * PixelsPerMm, pageWidthMm * PixelsPerMm)

        ' Layout is forced first so that RenderedGeometry and TransformToAncestor reflect the
        ' latest edits.
        designCanvas.UpdateLayout()

        For Each item In items.ToList()
            Dim shape = TryCast(item, System.Windows.Shapes.Shape)
            If shape Is Nothing Then
                result.ExcludedObjects += 1
                Continue For
            End If

            Try
                shape.UpdateLayout()
                Dim geometry = shape.RenderedGeometry
                If geometry Is Nothing OrElse geometry.Bounds.IsEmpty Then
                    result.ExcludedObjects += 1
                    Continue For
                End If

                Dim flattened = geometry.GetFlattenedPathGeometry(0.125, ToleranceType.Absolute)
                Dim transform = shape.TransformToAncestor(designCanvas)
                Dim itemPaths As New List(Of List(Of WpfPoint))()
                Dim itemIsOutside = False

                For Each figure In flattened.Figures
                    Dim points As New List(Of WpfPoint) From {
                        transform.Transform(figure.StartPoint)
                    }

                    ' Flattening leaves only straight segments. Any segment that is neither a
                    ' polyline nor a line adds no points.
                    For Each segment In figure.Segments
                        Dim polyLineSegment = TryCast(segment, System.Windows.Media.PolyLineSegment)
                        If polyLineSegment IsNot Nothing Then
                            For Each polyPoint In polyLineSegment.Points
                                points.Add(transform.Transform(polyPoint))
                            Next
                            Continue For
                        End If

                        Dim lineSegment = TryCast(segment, System.Windows.Media.LineSegment)
                        If lineSegment IsNot Nothing Then
                            points.Add(transform.Transform(lineSegment.Point))
                        End If
                    Next

                    ' A closed square flattened to four corners gains its start point again,
                    ' giving five points, so the cut returns to its start.
                    If figure.IsClosed AndAlso points.Count > 1 AndAlso points(0) <> points(points.Count - 1) Then
                        points.Add(points(0))
                    End If

                    ' A figure with a single point is dropped without excluding its item.
                    If points.Count > 1 Then
                        If points.Any(Function(p) Not MachineCutArea.IsPointInsideMachineCutArea(p, pagePolygon)) Then
                            itemIsOutside = True
                            Exit For
                        End If

                        itemPaths.Add(points)
                    End If
                Next

                ' An item whose figures were all dropped has no path and counts as excluded.
                If itemIsOutside OrElse itemPaths.Count = 0 Then
                    result.ExcludedObjects += 1
                Else
                    result.Paths.AddRange(itemPaths)
                    result.IncludedObjects += 1
                End If
            Catch
                result.ExcludedObjects += 1
            End Try
        Next

        Return result
    End Function
End Class
