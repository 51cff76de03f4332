' Mirrors, vertically aligns, drags and rotates the selected items on the design canvas. Mirror
' and align record each item's canvas position before and after the change (mirror also records
' rotation and flip state). They pass an undo closure and a redo closure built from those records
' to PushDirectAction. ItemMouseDown sets the selection and fills dragStart, groupStartPositions
' and isDragging, which ItemMouseMove reads to move the items. ItemMouseMove can instead rotate
' the selection from the group rotation fields. After every change, EnsureCanvasContainsAllItems,
' UpdateProperties and UpdateTextResizeVisuals run so the canvas extent and property panels match
' the new layout.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class CuttingStudioWindow
    Inherits Window

    ''' <summary>
    ''' Reflects the selection as one layout across a vertical axis at the midpoint of the combined
    ''' bounds. For example, bounds spanning X 100 to 300 give an axis at 200, so an item centered
    ''' at 150 ends centered at 250 and its own image is flipped.
    ''' </summary>
    Private Sub MirrorSelectedHorizontal(sender As Object, e As RoutedEventArgs)
        If selectedItems.Count = 0 Then
            ShowStatus("Select one or more objects, then press MIRROR")
            Return
        End If

        ' A fixed copy of the selection, so the undo and redo closures act on the same items even
        ' if the selection later changes.
        Dim mirrored = selectedItems.ToList()
        Dim oldPositions = New Dictionary(Of FrameworkElement, Rect)()
        For Each x In mirrored
            Dim oldBounds = GetItemBounds(x)
            ' Items with empty bounds take no part in the axis or the repositioning, but they are
            ' still included in the undo and redo snapshots.
            If Not oldBounds.IsEmpty Then oldPositions(x) = oldBounds
        Next
        ' If no item has measurable bounds, the method returns without a status message or a
        ' history entry.
        If oldPositions.Count = 0 Then Return

        Dim minOldX = oldPositions.Values.Min(Function(b) b.Left)
        Dim maxOldX = oldPositions.Values.Max(Function(b) b.Right)
        Dim axis = (minOldX + maxOldX) / 2.0
        ' Start position, flip and rotation are captured before any transform changes, so undo can
        ' restore the exact prior state.
        Dim startLayout = mirrored.ToDictionary(Function(x) x, Function(x) New Point(SafeCanvasLeft(x), SafeCanvasTop(x)))
        Dim startMirror = mirrored.ToDictionary(Function(x) x, Function(x) IsHorizontallyMirrored(x))
        Dim startRotation = mirrored.ToDictionary(Function(x) x, Function(x) GetCurrentRotation(x))

        For Each item In mirrored
            If oldPositions.ContainsKey(item) Then
                Dim oldBounds = oldPositions(item)
                Dim oldCenterX = oldBounds.Left + (oldBounds.Width / 2.0)
                Dim newCenterX = axis - (oldCenterX - axis)
                ' Flipping can move the rendered bounds, so layout is refreshed before measuring
                ' again; otherwise GetItemBounds would still report the pre-flip box.
                SetItemTransformState(item, GetCurrentRotation(item), Not IsHorizontallyMirrored(item))
                item.UpdateLayout()
                designCanvas.UpdateLayout()
                Dim newBounds = GetItemBounds(item)
                If Not newBounds.IsEmpty Then
                    Dim currentCenterX = newBounds.Left + (newBounds.Width / 2.0)
                    ' Shifts only Left by the gap between the measured center and the mirrored
                    ' target center; Top is left unchanged.
                    Canvas.SetLeft(item, SafeCanvasLeft(item) + (newCenterX - currentCenterX))
                End If
            End If
        Next

        EnsureCanvasContainsAllItems(MaxViewZoom)
        designCanvas.UpdateLayout()
        UpdateProperties()
        UpdateTextResizeVisuals()
        ' End snapshots are taken after EnsureCanvasContainsAllItems and the layout pass, so redo
        ' reproduces the final positions, including any adjustment made there.
        Dim endLayout = mirrored.ToDictionary(Function(x) x, Function(x) New Point(SafeCanvasLeft(x), SafeCanvasTop(x)))
        Dim endMirror = mirrored.ToDictionary(Function(x) x, Function(x) IsHorizontallyMirrored(x))
        Dim endRotation = mirrored.ToDictionary(Function(x) x, Function(x) GetCurrentRotation(x))
        ' The first closure restores the start snapshots and the second reapplies the end
        ' snapshots.
        PushDirectAction("Mirror",
                          Sub() mirrored.ForEach(Sub(x)
                                                      SetSafeCanvasLeftTop(x, startLayout(x).X, startLayout(x).Y)
                                                      SetItemTransformState(x, startRotation(x), startMirror(x))
                                                  End Sub),
                          Sub() mirrored.ForEach(Sub(x)
                                                      SetSafeCanvasLeftTop(x, endLayout(x).X, endLayout(x).Y)
                                                      SetItemTransformState(x, endRotation(x), endMirror(x))
                                                  End Sub))
        UpdatePrimarySelection()
        ShowStatus(If(mirrored.Count = 1,
            "Selected object mirrored horizontally | heat-transfer ready",
            String.Format("{0} selected objects mirrored as one layout | heat-transfer ready", mirrored.Count)))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Builds a new menu on each click, placed below the button that raised the event; any sender
    ''' that is not a Button is ignored.
    ''' </summary>
    Private Sub ShowAlignMenu(sender As Object, e As RoutedEventArgs)
        Dim button = TryCast(sender, Button)
        If button Is Nothing Then Return

        If selectedItems.Count < 2 Then
            ShowStatus("Select at least two objects, then choose ALIGN")
            Return
        End If

        Dim menu As New ContextMenu() With {
            .Background = New SolidColorBrush(Color.FromRgb(8, 29, 46)),
            .Foreground = Brushes.White,
            .BorderBrush = cyan,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(4)
        }
        Dim topItem As New MenuItem() With {
            .Header = "TOP",
            .Foreground = Brushes.White,
            .Background = Brushes.Transparent,
            .Padding = New Thickness(14, 8, 24, 8)
        }
        Dim centerItem As New MenuItem() With {
            .Header = "CENTER",
            .Foreground = Brushes.White,
            .Background = Brushes.Transparent,
            .Padding = New Thickness(14, 8, 24, 8)
        }
        Dim bottomItem As New MenuItem() With {
            .Header = "BOTTOM",
            .Foreground = Brushes.White,
            .Background = Brushes.Transparent,
            .Padding = New Thickness(14, 8, 24, 8)
        }
        ' Each entry passes a mode name, and AlignSelectedVertical compares it in lower case.
        AddHandler topItem.Click, Sub(s2, e2) AlignSelectedVertical("Top")
        AddHandler centerItem.Click, Sub(s2, e2) AlignSelectedVertical("Center")
        AddHandler bottomItem.Click, Sub(s2, e2) AlignSelectedVertical("Bottom")

        menu.Items.Add(topItem)
        menu.Items.Add(centerItem)
        menu.Items.Add(bottomItem)
        menu.PlacementTarget = button
        menu.Placement = Primitives.PlacementMode.Bottom
        menu.IsOpen = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moves items vertically only, relative to the combined bounds. Example: item A spans 10 to 40
    ''' and item B spans 50 to 90, so minY is 10, maxY is 90 and centerY is 50. Top moves B by -40.
    ''' Bottom moves A by +50. Center moves A (center 25) by +25 and B (center 70) by -20.
    ''' </summary>
    Private Sub AlignSelectedVertical(mode As String)
        If selectedItems.Count < 2 Then
            ShowStatus("Select at least two objects to align")
            Return
        End If

        Dim alignedItems = selectedItems.ToList()
        Dim bounds As New Dictionary(Of FrameworkElement, Rect)()
        For Each item In alignedItems
            Dim itemBounds = GetItemBounds(item)
            If Not itemBounds.IsEmpty Then bounds(item) = itemBounds
        Next

        ' With fewer than two measurable items, nothing moves and no history entry or status is
        ' produced.
        If bounds.Count < 2 Then Return

        Dim startLayout = alignedItems.ToDictionary(Function(x) x, Function(x) New Point(SafeCanvasLeft(x), SafeCanvasTop(x)))
        Dim minY = bounds.Values.Min(Function(x) x.Top)
        Dim maxY = bounds.Values.Max(Function(x) x.Bottom)
        Dim centerY = (minY + maxY) / 2.0

        For Each item In alignedItems
            If bounds.ContainsKey(item) Then
                Dim itemBounds = bounds(item)
                Dim delta = 0.0

                Select Case mode.ToLowerInvariant()
                    Case "top"
                        delta = minY - itemBounds.Top
                    Case "bottom"
                        delta = maxY - itemBounds.Bottom
                    ' Any mode other than top or bottom falls back to centering.
                    Case Else
                        delta = centerY - (itemBounds.Top + (itemBounds.Height / 2.0))
                End Select

                Canvas.SetTop(item, SafeCanvasTop(item) + delta)
            End If
        Next

        EnsureCanvasContainsAllItems(MaxViewZoom)
        designCanvas.UpdateLayout()
        UpdateProperties()
        UpdateTextResizeVisuals()
        Dim endLayout = alignedItems.ToDictionary(Function(x) x, Function(x) New Point(SafeCanvasLeft(x), SafeCanvasTop(x)))

        ' Undo and redo restore only Left and Top, because alignment never changes rotation or
        ' flip.
        PushDirectAction("Align " & mode,
                          Sub()
                              For Each x In alignedItems
                                  SetSafeCanvasLeftTop(x, startLayout(x).X, startLayout(x).Y)
                              Next
                          End Sub,
                          Sub()
                              For Each x In alignedItems
                                  SetSafeCanvasLeftTop(x, endLayout(x).X, endLayout(x).Y)
                              Next
                          End Sub)
        ShowStatus(String.Format("{0} object(s) aligned {1} | Ctrl+Z to undo", alignedItems.Count, mode.ToUpperInvariant()))
    End Sub

    ''' <summary>
    ''' Only acts while the Select tool is active, and handles the event so the canvas does not also
    ''' process the click.
    ''' </summary>
    Private Sub ItemMouseDown(sender As Object, e As MouseButtonEventArgs)
        If currentTool <> StudioTool.Select Then Return

        Dim element = TryCast(sender, FrameworkElement)
        If element Is Nothing Then Return

        ' Shift+click toggles the item's whole group. If every member is already selected the
        ' group is removed, otherwise it is added. No drag starts in this case.
        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
            If GetGroupMembers(element).All(Function(x) selectedItems.Contains(x)) Then
                RemoveSelectionUnit(element)
            Else
                AddSelectionUnit(element)
            End If
            UpdatePrimarySelection()
            e.Handled = True
            Return
        End If

        Dim members = GetGroupMembers(element)
        ' A plain click keeps the current selection only when it consists of exactly this item's
        ' group. Otherwise the selection is replaced by that group, so a click inside a larger
        ' selection narrows it.
        If Not members.All(Function(x) selectedItems.Contains(x)) OrElse selectedItems.Count <> members.Count Then
            ClearSelection()
            AddSelectionUnit(element)
        End If

        UpdatePrimarySelection()

        dragStart = e.GetPosition(designCanvas)
        ' A history state is captured before any movement, so the pre-drag layout can be recorded
        ' afterwards.
        pendingBeforeState = CaptureHistoryState()
        groupStartPositions.Clear()
        For Each item In selectedItems
            groupStartPositions(item) = New Point(SafeCanvasLeft(item), SafeCanvasTop(item))
        Next
        isDragging = True
        ' Capturing the mouse keeps move events coming to this element even when the pointer
        ' leaves it during the drag.
        element.CaptureMouse()
        e.Handled = True
    End Sub

    Private Sub ItemMouseMove(sender As Object, e As MouseEventArgs)
        ' Rotation takes precedence over dragging and requires the right button. It uses the group
        ' rotation center, the start mouse angle, and the start center and angle stored for each
        ' item.
        If isRotating AndAlso selectedItems.Count > 0 AndAlso e.RightButton = MouseButtonState.Pressed Then
            Dim currentMouse = e.GetPosition(designCanvas)
            Dim deltaAngle = AngleFromCenter(groupRotationCenter, currentMouse) - rotationStartMouseAngle
            Dim rad = deltaAngle * Math.PI / 180.0
            Dim cosVal = Math.Cos(rad)
            Dim sinVal = Math.Sin(rad)

            For Each item In selectedItems
                Dim startCenter As Point = Nothing
                If groupRotationStartCenters.TryGetValue(item, startCenter) Then
                    Dim startAngle = GetCurrentRotation(item)
                    ' If no start angle is stored for the item, it keeps the current rotation read
                    ' just above.
                    groupRotationStartAngles.TryGetValue(item, startAngle)
                    Dim relX = startCenter.X - groupRotationCenter.X
                    Dim relY = startCenter.Y - groupRotationCenter.Y
                    ' Rotates the item's start center about the group center. With a relative
                    ' offset of (10, 0) and a 90° delta, cos is 0 and sin is 1, giving a target of
                    ' center + (0, 10). Because canvas Y points down, a positive delta turns
                    ' clockwise on screen.
                    Dim targetCenter = New Point(groupRotationCenter.X + (relX * cosVal) - (relY * sinVal),
                                                 groupRotationCenter.Y + (relX * sinVal) + (relY * cosVal))

                    ' Each item also spins about itself by the same delta. It is then shifted so
                    ' its rendered bounds center lands on the target, keeping the group's relative
                    ' arrangement.
                    SetItemRotation(item, NormalizeAngle(startAngle + deltaAngle))
                    item.UpdateLayout()
                    Dim bounds = GetItemBounds(item)
                    If Not bounds.IsEmpty Then
                        Dim currentCenter = New Point(bounds.Left + (bounds.Width / 2.0),
                                                      bounds.Top + (bounds.Height / 2.0))
                        Canvas.SetLeft(item, SafeCanvasLeft(item) + (targetCenter.X - currentCenter.X))
                        Canvas.SetTop(item, SafeCanvasTop(item) + (targetCenter.Y - currentCenter.Y))
                    End If
                End If
            Next

            EnsureCanvasContainsAllItems(MaxViewZoom)
            UpdateProperties()
            UpdateTextResizeVisuals()
            e.Handled = True
            Return
        End If

        ' Offsets are measured from dragStart and applied to each item's recorded start position
        ' rather than added step by step, so error does not build up. Example: a dragStart of
        ' (100, 100) and a pointer at (130, 90) move every item +30 in X and -10 in Y. Items with
        ' no recorded start position stay where they are.
        If isDragging AndAlso selectedItems.Count > 0 AndAlso e.LeftButton = MouseButtonState.Pressed Then
            Dim current = e.GetPosition(designCanvas)
            Dim dx = current.X - dragStart.X
            Dim dy = current.Y - dragStart.Y

            For Each item In selectedItems
                Dim start As Point = Nothing
                If groupStartPositions.TryGetValue(item, start) Then
                    Canvas.SetLeft(item, start.X + dx)
                    Canvas.SetTop(item, start.Y + dy)
                End If
            Next

            EnsureCanvasContainsAllItems(MaxViewZoom)
            UpdateProperties()
            UpdateTextResizeVisuals()
            e.Handled = True
        End If
    End Sub

End Class
