' Adds a second SVG file to the canvas as separate parts placed below the existing artwork, and
' manages display units, rulers and view zoom for the design canvas. The SVG import turns each
' vector part into a stroked Path, keeps the parts' relative layout, grows the canvas to fit,
' selects the new parts and records an undo/redo action. Lengths are kept in millimetres and
' converted through a per-unit millimetre factor only for display. Scrolling, zooming, fitting and
' unit changes all share currentViewZoom, currentUnit and canvasZoomTransform, and each ends by
' calling UpdateRulers so the tick marks match the visible area.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Microsoft.Win32

Partial Public Class CuttingStudioWindow
    Inherits Window


    Private Sub AddOtherSvg(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {
            .Title = "Add Another SVG to Cutting Studio",
            .Filter = "SVG files (*.svg)|*.svg",
            .Multiselect = False
        }
        ' Cancelling the dialog returns before anything on the canvas changes.
        If dialog.ShowDialog() <> True Then Return

        Try
            Dim document = SvgDocumentData.Load(dialog.FileName)
            If document.Parts.Count = 0 Then Throw New InvalidDataException("No vector parts found.")
            ' Brings layout up to date before the existing items are measured, so the insert
            ' position reflects what is on screen.
            designCanvas.UpdateLayout()
            ' New artwork is left-aligned with the leftmost existing item and placed under the
            ' lowest one; an empty canvas falls back to 20 pixels from each edge.
            Dim existingBounds = items.Select(Function(fe) GetItemBounds(fe)).Where(Function(r) Not r.IsEmpty).ToList()
            Dim insertLeft As Double = 20
            Dim insertBottom As Double = 20
            If existingBounds.Count > 0 Then
                insertLeft = existingBounds.Min(Function(r) r.Left)
                insertBottom = existingBounds.Max(Function(r) r.Bottom)
            End If
            Dim targetGapMm As Double = 10
            Dim targetLeft = insertLeft
            ' The 10 mm gap is converted to canvas pixels, so the gap keeps its physical size
            ' whatever PixelsPerMm is.
            Dim targetTop = insertBottom + targetGapMm * PixelsPerMm
            Dim createdParts As New List(Of Tuple(Of FrameworkElement, Double, Double, Double, Double))
            For Each part In document.Parts
                ' Works on a modifiable copy, so setting Transform below leaves the loaded
                ' document's geometry untouched.
                Dim geometry = part.Geometry.CloneCurrentValue()
                Dim scaleGroup As New TransformGroup()
                ' Scales the part's source units to millimetres, then millimetres to canvas
                ' pixels.
                scaleGroup.Children.Add(New ScaleTransform(part.UnitScaleMm, part.UnitScaleMm))
                scaleGroup.Children.Add(New ScaleTransform(PixelsPerMm, PixelsPerMm))
                geometry.Transform = scaleGroup
                ' Bounds include the 0.7 stroke the Path is drawn with; plain geometry bounds are
                ' the fallback, and a part with neither is skipped.
                Dim bounds = geometry.GetRenderBounds(New Pen(Brushes.Black, 0.7))
                If bounds.IsEmpty Then bounds = geometry.Bounds
                If bounds.IsEmpty Then Continue For
                ' Matrix is a structure, so this edits a copy; the offset moves the part's
                ' top-left corner to 0,0 inside its Path, and the original position is stored in
                ' the tuple and reapplied through Canvas.Left and Top.
                Dim offsetMatrix = If(geometry.Transform Is Nothing, Matrix.Identity, geometry.Transform.Value)
                offsetMatrix.OffsetX -= bounds.X
                offsetMatrix.OffsetY -= bounds.Y
                geometry.Transform = New MatrixTransform(offsetMatrix)
                Dim shapePath = New Shapes.Path With {
                    .Data = geometry,
                    .Fill = Brushes.Transparent,
                    .Stroke = Brushes.Black,
                    .StrokeThickness = 0.7,
                    .SnapsToDevicePixels = True,
                    .Cursor = Cursors.SizeAll
                }
                ' Tuple items are the element, then X, Y, width and height in canvas pixels before
                ' placement.
                createdParts.Add(Tuple.Create(CType(shapePath, FrameworkElement), bounds.X, bounds.Y, bounds.Width, bounds.Height))
            Next

            If createdParts.Count = 0 Then Throw New InvalidDataException("No visible vector parts found.")
            ' Each part keeps its offset from the group's top-left corner: parts at X 50 and 80
            ' with a target left of 20 land at 20 and 50.
            Dim sourceMinX = createdParts.Min(Function(x) x.Item2)
            Dim sourceMinY = createdParts.Min(Function(x) x.Item3)
            Dim newItems As New List(Of FrameworkElement)()
            For Each entry In createdParts
                Dim fe = entry.Item1
                Dim deltaX = entry.Item2 - sourceMinX
                Dim deltaY = entry.Item3 - sourceMinY
                Canvas.SetLeft(fe, targetLeft + deltaX)
                Canvas.SetTop(fe, targetTop + deltaY)
                RegisterItem(fe, "SVG Part")
                newItems.Add(fe)
            Next

            ' Layout is refreshed so the new parts can be measured at their placed positions.
            designCanvas.UpdateLayout()
            Dim insertedBounds = newItems.Select(Function(fe) GetItemBounds(fe)).Where(Function(r) Not r.IsEmpty).ToList()
            If insertedBounds.Count > 0 Then
                ' Adds a 20 pixel margin; the Math.Max calls below only grow the canvas, never
                ' shrink it.
                Dim requiredWidth = insertedBounds.Max(Function(r) r.Right) + 20
                Dim requiredHeight = insertedBounds.Max(Function(r) r.Bottom) + 20
                designCanvas.Width = Math.Max(designCanvas.Width, requiredWidth)
                designCanvas.Height = Math.Max(designCanvas.Height, requiredHeight)
            End If

            EnsureCanvasContainsAllItems(MaxViewZoom)
            ClearSelection()
            For Each fe In newItems
                AddToSelection(fe)
            Next
            UpdatePrimarySelection()
            ' A separate list is captured by both lambdas, so later changes to newItems cannot
            ' alter what undo and redo act on.
            Dim addItemsList = newItems.ToList()
            PushDirectAction("Add Other SVG",
                Sub()
                    ' Undo removes the parts from the canvas, items and the layer rows. Redo adds
                    ' them back in the same order and selects them again.
                    For Each fe In addItemsList
                        RemoveExistingItem(fe)
                    Next
                End Sub,
                Sub()
                    For Each fe In addItemsList
                        ReAddExistingItem(fe)
                    Next
                    ClearSelection()
                    For Each fe In addItemsList
                        AddToSelection(fe)
                    Next
                    UpdatePrimarySelection()
                End Sub)
            UpdateRulers()
            ShowStatus($"Added SVG below existing artwork: {newItems.Count} part(s) | {IO.Path.GetFileName(dialog.FileName)}")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Cutting Studio - Add Other SVG", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub FitImportedArtworkToView()
        designCanvas.UpdateLayout()
        canvasScroll.UpdateLayout()
        ' Leaves 24 pixels of padding, and Math.Max keeps the sizes positive so the division
        ' cannot hit zero or go negative.
        Dim viewportWidth = Math.Max(1, canvasScroll.ViewportWidth - 24)
        Dim viewportHeight = Math.Max(1, canvasScroll.ViewportHeight - 24)
        ' The smaller ratio makes the whole canvas fit: an 800 by 600 viewport with a 1600 by 900
        ' canvas gives min(0.5, 0.667) = 0.5, then the zoom limits clamp it.
        Dim scale = Math.Min(viewportWidth / Math.Max(1, designCanvas.Width), viewportHeight / Math.Max(1, designCanvas.Height))
        currentViewZoom = Math.Clamp(scale, MinViewZoom, MaxViewZoom)
        canvasZoomTransform.ScaleX = currentViewZoom
        canvasZoomTransform.ScaleY = currentViewZoom
        ' Layout is refreshed first so the scroll offsets apply to the new zoomed extent.
        canvasScroll.UpdateLayout()
        canvasScroll.ScrollToHorizontalOffset(0)
        canvasScroll.ScrollToVerticalOffset(0)
        UpdateRulers()
    End Sub

    Private Sub CanvasScroll_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        UpdateRulers()
    End Sub

    ''' <summary>
    ''' Millimetres per display unit; any unit code not listed is treated as millimetres.
    ''' </summary>
    Private Function UnitMmPerDisplay() As Double
        Select Case currentUnit
            Case "cm"
                Return 10.0
            Case "in"
                Return 25.4
            Case "m"
                Return 1000.0
            Case Else
                Return 1.0
        End Select
    End Function

    Private Function UnitSuffix() As String
        Return currentUnit
    End Function

    Private Function MmToDisplay(mmValue As Double) As Double
        Return mmValue / UnitMmPerDisplay()
    End Function

    Private Function DisplayToMm(displayValue As Double) As Double
        Return displayValue * UnitMmPerDisplay()
    End Function

    Private Function FormatDisplayValue(value As Double) As String
        ' Metre values are small, so they get four decimals instead of three.
        Dim format = If(currentUnit = "m", "0.####", "0.###")
        Return value.ToString(format, CultureInfo.InvariantCulture)
    End Function

    Private Function FormatRulerValue(value As Double) As String
        ' Values within 0.000001 of a whole number print with no decimals, which hides
        ' floating-point drift from adding up ruler steps.
        If Math.Abs(value - Math.Round(value)) < 0.000001 Then Return Math.Round(value).ToString(CultureInfo.InvariantCulture)
        Return FormatDisplayValue(value)
    End Function

    ''' <summary>
    ''' The material width is read in the old unit and held in millimetres before the unit changes,
    ''' then written back in the new unit: 30 cm becomes 300 mm, which shows as 11.811 in inches.
    ''' </summary>
    Private Sub UnitSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If unitBox.SelectedItem Is Nothing Then Return
        Dim previousUnitMm = UnitMmPerDisplay()
        Dim previousParsedDisplayValue As Double
        ' An unparseable width falls back to this default length instead of keeping the bad text.
        Dim previousMaterialLengthMm = CameoMaxLengthMm
        If Double.TryParse(materialWidthBox.Text, NumberStyles.Float, CultureInfo.InvariantCulture, previousParsedDisplayValue) Then
            previousMaterialLengthMm = previousParsedDisplayValue * previousUnitMm
        End If
        ' Maps the combo item's text to a unit code, and anything not recognised becomes
        ' millimetres.
        Select Case unitBox.SelectedItem.ToString()
            Case "Centimeter"
                currentUnit = "cm"
            Case "Inch"
                currentUnit = "in"
            Case "Meter"
                currentUnit = "m"
            Case Else
                currentUnit = "mm"
        End Select
        materialWidthBox.Text = FormatDisplayValue(MmToDisplay(previousMaterialLengthMm))
        materialUnitText.Text = UnitSuffix()
        For Each pair In propertyUnitLabels
            pair.Value.Text = UnitSuffix()
        Next
        rulerCorner.Child = New TextBlock With {
            .Text = UnitSuffix(),
            .Foreground = New SolidColorBrush(Color.FromRgb(57, 78, 94)),
            .FontSize = 9,
            .FontWeight = FontWeights.SemiBold,
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center
        }
        UpdateRulers()
        UpdateProperties()
        ShowStatus("Units: " & unitBox.SelectedItem.ToString() & " | physical artwork size unchanged")
    End Sub

    Private Function GetRulerMajorStepMm() As Double
        ' The zoom floor of 0.0001 keeps the division below away from zero.
        Dim screenPixelsPerMm = PixelsPerMm * Math.Max(currentViewZoom, 0.0001)
        ' Aims for about 85 screen pixels between major ticks, then takes the smallest listed step
        ' at or above that: at 4 screen pixels per mm in centimetres, 85 / 4 / 10 = 2.125, so 5 cm
        ' (50 mm) is chosen.
        Dim desiredDisplayStep = 85.0 / screenPixelsPerMm / UnitMmPerDisplay()
        Dim niceDisplaySteps = New Double() {0.001, 0.002, 0.005, 0.01, 0.02, 0.05, 0.1, 0.2, 0.5, 1, 2, 5, 10, 20, 50, 100, 200, 500, 1000, 2000, 5000, 10000}
        For Each [step] In niceDisplaySteps
            If [step] >= desiredDisplayStep Then Return [step] * UnitMmPerDisplay()
        Next
        ' At extreme zoom-out the largest step is used.
        Return 10000 * UnitMmPerDisplay()
    End Function


    Private Sub UpdateRulers()
        If topRulerCanvas Is Nothing OrElse leftRulerCanvas Is Nothing Then Return
        ' Nothing is drawn until both rulers have been laid out with a real size.
        If topRulerCanvas.ActualWidth <= 0 OrElse leftRulerCanvas.ActualHeight <= 0 Then Return

        topRulerCanvas.Children.Clear()
        leftRulerCanvas.Children.Clear()

        Dim labelBrush = New SolidColorBrush(Color.FromRgb(57, 78, 94))
        Dim majorBrush = New SolidColorBrush(Color.FromRgb(118, 137, 151))
        Dim minorBrush = New SolidColorBrush(Color.FromRgb(205, 216, 226))
        Dim screenPixelsPerMm = PixelsPerMm * Math.Max(currentViewZoom, 0.0001)
        Dim majorStepMm = GetRulerMajorStepMm()
        ' Each major interval holds five minor ticks.
        Dim minorStepMm = majorStepMm / 5.0

        ' Baselines sit along the inner edge of each ruler, at y 29 on the top ruler and x 43 on
        ' the left one.
        topRulerCanvas.Children.Add(New Line With {.X1 = 0, .Y1 = 29, .X2 = topRulerCanvas.ActualWidth, .Y2 = 29, .Stroke = minorBrush, .StrokeThickness = 1, .IsHitTestVisible = False})
        leftRulerCanvas.Children.Add(New Line With {.X1 = 43, .Y1 = 0, .X2 = 43, .Y2 = leftRulerCanvas.ActualHeight, .Stroke = minorBrush, .StrokeThickness = 1, .IsHitTestVisible = False})

        Dim horizontalStartMm = canvasScroll.HorizontalOffset / screenPixelsPerMm
        Dim horizontalEndMm = (canvasScroll.HorizontalOffset + topRulerCanvas.ActualWidth) / screenPixelsPerMm
        ' Starts at the minor step at or before the visible start and runs one step past the
        ' visible end, so the ticks at both edges are drawn.
        Dim mm = Math.Floor(horizontalStartMm / minorStepMm) * minorStepMm
        While mm <= horizontalEndMm + minorStepMm
            ' Converts the canvas millimetre position to a ruler pixel by applying zoom and
            ' removing the scroll offset.
            Dim x = mm * screenPixelsPerMm - canvasScroll.HorizontalOffset
            ' The 0.0001 tolerance lets accumulated floating-point error still register as a major
            ' tick; major ticks are 11 pixels long and minor ones 6.
            Dim isMajor = Math.Abs(mm / majorStepMm - Math.Round(mm / majorStepMm)) < 0.0001
            Dim len = If(isMajor, 11, 6)
            topRulerCanvas.Children.Add(New Line With {.X1 = x, .Y1 = 30 - len, .X2 = x, .Y2 = 29, .Stroke = majorBrush, .StrokeThickness = 1, .IsHitTestVisible = False})
            ' Labels are only placed when they start inside the ruler, with 5 pixels of slack at
            ' each end.
            If isMajor AndAlso x > -5 AndAlso x < topRulerCanvas.ActualWidth - 5 Then
                Dim label = New TextBlock With {.Text = FormatRulerValue(MmToDisplay(mm)), .Foreground = labelBrush, .FontSize = 10, .IsHitTestVisible = False}
                Canvas.SetLeft(label, x + 3)
                Canvas.SetTop(label, 3)
                topRulerCanvas.Children.Add(label)
            End If
            mm += minorStepMm
        End While

        Dim verticalStartMm = canvasScroll.VerticalOffset / screenPixelsPerMm
        Dim verticalEndMm = (canvasScroll.VerticalOffset + leftRulerCanvas.ActualHeight) / screenPixelsPerMm
        mm = Math.Floor(verticalStartMm / minorStepMm) * minorStepMm
        While mm <= verticalEndMm + minorStepMm
            Dim y = mm * screenPixelsPerMm - canvasScroll.VerticalOffset
            Dim isMajor = Math.Abs(mm / majorStepMm - Math.Round(mm / majorStepMm)) < 0.0001
            Dim len = If(isMajor, 11, 6)
            leftRulerCanvas.Children.Add(New Line With {.X1 = 44 - len, .Y1 = y, .X2 = 43, .Y2 = y, .Stroke = majorBrush, .StrokeThickness = 1, .IsHitTestVisible = False})
            If isMajor AndAlso y > -5 AndAlso y < leftRulerCanvas.ActualHeight - 5 Then
                Dim label = New TextBlock With {.Text = FormatRulerValue(MmToDisplay(mm)), .Foreground = labelBrush, .FontSize = 9, .IsHitTestVisible = False}
                ' Left-ruler labels are turned to read vertically; LayoutTransform makes the
                ' turned size count in layout.
                label.LayoutTransform = New RotateTransform(-90)
                Canvas.SetLeft(label, 2)
                Canvas.SetTop(label, y + 3)
                leftRulerCanvas.Children.Add(label)
            End If
            mm += minorStepMm
        End While
    End Sub

    Private Sub CanvasScroll_MouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim oldZoom = currentViewZoom
        ' Each wheel event changes zoom by a fixed 15 percent step, whatever the size of the
        ' delta.
        Dim factor = If(e.Delta > 0, 1.15, 1.0 / 1.15)
        Dim newZoom = Math.Clamp(oldZoom * factor, MinViewZoom, MaxViewZoom)
        ' Once zoom is clamped at a limit, further wheel turns change nothing and are left for
        ' normal handling.
        If Math.Abs(newZoom - oldZoom) < 0.000001 Then Return
        currentViewZoom = newZoom
        canvasZoomTransform.ScaleX = newZoom
        canvasZoomTransform.ScaleY = newZoom
        canvasScroll.UpdateLayout()
        ' Scroll is reset to the origin after each zoom, which keeps the ruler origin at 0,0.
        canvasScroll.ScrollToHorizontalOffset(0)
        canvasScroll.ScrollToVerticalOffset(0)
        canvasScroll.UpdateLayout()
        UpdateRulers()
        ShowStatus($"View Zoom {(currentViewZoom * 100):0}% | Ruler origin locked at 0,0 | Physical size unchanged")
        ' Marks the event handled so the scroll viewer does not also scroll the content.
        e.Handled = True
    End Sub
End Class
