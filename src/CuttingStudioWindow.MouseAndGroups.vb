' Handles mouse input on the design canvas and manages object groups. A left press starts one of
' three gestures: a marquee selection in Select mode, placing text in Text mode, or a temporary
' shape for the drawing tools. Mouse moves update the active gesture, and mouse up finishes it,
' registers any new shape, and records a pair of remove/restore delegates through
' PushDirectAction. The gestures share state through isMarqueeSelecting, isDrawing, tempShape,
' dragStart and pencilPoints, and the canvas holds mouse capture from press to release. Grouping
' maps elements to a shared Guid in itemGroupIds, so selecting any member selects the whole group.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class CuttingStudioWindow
    Inherits Window

#Region "Mouse Interaction"

    ''' <summary>
    ''' Ignores any button other than the left one. The shape branch leaves tempShape, isDrawing and
    ''' mouse capture set, so CanvasMouseMove and CanvasMouseUp can finish the shape.
    ''' </summary>
    Private Sub CanvasMouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton <> MouseButton.Left Then Return
        ' A press on a text resize thumb is consumed here, so no marquee or shape starts
        ' underneath it.
        If FindTextResizeThumb(e.OriginalSource) IsNot Nothing Then
            e.Handled = True
            Return
        End If

        Dim pos = e.GetPosition(designCanvas)
        ' dragStart is the anchor that CanvasMouseMove uses both to size rectangles and ellipses
        ' and to compute drag offsets.
        dragStart = pos

        If currentTool = StudioTool.Select Then
            ' Starts a zero-size marquee at the press point. Capturing the mouse keeps move and up
            ' events arriving even if the pointer leaves the canvas.
            ClearSelection()
            isMarqueeSelecting = True
            marqueeStart = pos
            Canvas.SetLeft(selectionRect, pos.X)
            Canvas.SetTop(selectionRect, pos.Y)
            selectionRect.Width = 0
            selectionRect.Height = 0
            selectionRect.Visibility = Visibility.Visible
            designCanvas.CaptureMouse()
            e.Handled = True
            Return
        End If

        If currentTool = StudioTool.Text Then
            AddTextObject(pos)
            ' AddTextObject is expected to leave the new text selected. The reference is captured
            ' so the delegates act on this exact element later.
            Dim created = selectedItem
            If created IsNot Nothing Then
                ' The first delegate takes the text off the canvas and drops its group entry. The
                ' second puts it back and reselects it.
                PushDirectAction("Text",
                    Sub()
                        RemoveExistingItem(created)
                        itemGroupIds.Remove(created)
                        ClearSelection()
                    End Sub,
                    Sub()
                        ReAddExistingItem(created)
                        SelectItem(created)
                    End Sub)
            End If
            SetActiveTool(StudioTool.Select)
            Return
        End If

        ' Each drawing tool gets a black outline 1.2 thick. Any other tool leaves tempShape as
        ' Nothing, and the press ends at the check below.
        If currentTool = StudioTool.Rectangle Then
            tempShape = New Rectangle() With {.Stroke = Brushes.Black, .StrokeThickness = 1.2, .Fill = Brushes.Transparent}
        ElseIf currentTool = StudioTool.Circle Then
            tempShape = New Ellipse() With {.Stroke = Brushes.Black, .StrokeThickness = 1.2, .Fill = Brushes.Transparent}
        ElseIf currentTool = StudioTool.Line Then
            tempShape = New Line() With {.Stroke = Brushes.Black, .StrokeThickness = 1.2, .X1 = pos.X, .Y1 = pos.Y, .X2 = pos.X, .Y2 = pos.Y}
        ElseIf currentTool = StudioTool.Pencil Then
            ' The Polyline renders this same PointCollection, so points added during moves extend
            ' the visible stroke.
            pencilPoints = New PointCollection() From {pos}
            tempShape = New Polyline() With {.Stroke = Brushes.Black, .StrokeThickness = 1.2, .Fill = Brushes.Transparent, .Points = pencilPoints}
        End If

        If tempShape Is Nothing Then Return

        pendingBeforeState = CaptureHistoryState()
        ' Rectangles and ellipses are placed by Canvas.Left/Top and start at 1×1. Lines and
        ' polylines instead carry absolute coordinates in their own points.
        If Not TypeOf tempShape Is Line AndAlso Not TypeOf tempShape Is Polyline Then
            Canvas.SetLeft(tempShape, pos.X)
            Canvas.SetTop(tempShape, pos.Y)
            tempShape.Width = 1
            tempShape.Height = 1
        End If
        designCanvas.Children.Add(tempShape)
        isDrawing = True
        designCanvas.CaptureMouse()
    End Sub

    ''' <summary>
    ''' The modes are tested in order (marquee, then drawing, then item dragging), and the first one
    ''' that applies returns.
    ''' </summary>
    Private Sub CanvasMouseMove(sender As Object, e As MouseEventArgs)
        If isMarqueeSelecting AndAlso e.LeftButton = MouseButtonState.Pressed Then
            Dim pos = e.GetPosition(designCanvas)
            ' Normalizes the marquee so dragging left or up still gives a positive rectangle. For
            ' example, a start of (100,50) and a pointer at (40,80) give x=40, y=50, width 60,
            ' height 30.
            Dim x = Math.Min(marqueeStart.X, pos.X)
            Dim y = Math.Min(marqueeStart.Y, pos.Y)
            Dim rectWidth = Math.Abs(pos.X - marqueeStart.X)
            Dim rectHeight = Math.Abs(pos.Y - marqueeStart.Y)
            Canvas.SetLeft(selectionRect, x)
            Canvas.SetTop(selectionRect, y)
            selectionRect.Width = rectWidth
            selectionRect.Height = rectHeight
            Dim selectRect As New Rect(x, y, rectWidth, rectHeight)
            ' The selection is rebuilt on every move, so items drop out when the marquee shrinks
            ' away from them. Any overlap with an item's non-empty bounds counts; full containment
            ' is not required.
            ClearSelectionVisualsOnly()
            For Each element In items
                Dim bounds = GetItemBounds(element)
                If Not bounds.IsEmpty AndAlso selectRect.IntersectsWith(bounds) Then
                    AddToSelection(element)
                End If
            Next
            UpdatePrimarySelection()
            Return
        End If

        If isDrawing AndAlso tempShape IsNot Nothing Then
            Dim pos = e.GetPosition(designCanvas)
            If TypeOf tempShape Is Line Then
                Dim ln = CType(tempShape, Line)
                ln.X2 = pos.X
                ln.Y2 = pos.Y
                Return
            End If

            If TypeOf tempShape Is Polyline Then
                If pencilPoints IsNot Nothing Then pencilPoints.Add(pos)
                Return
            End If

            ' Uses the same normalization as the marquee, but clamps width and height to at least
            ' 1 so a zero-length drag still leaves a shape.
            Dim x = Math.Min(dragStart.X, pos.X)
            Dim y = Math.Min(dragStart.Y, pos.Y)
            tempShape.Width = Math.Max(1, Math.Abs(pos.X - dragStart.X))
            tempShape.Height = Math.Max(1, Math.Abs(pos.Y - dragStart.Y))
            Canvas.SetLeft(tempShape, x)
            Canvas.SetTop(tempShape, y)
            Return
        End If

        ' Each selected item is placed at its recorded start in groupStartPositions plus the
        ' pointer's offset from dragStart. Positions are therefore absolute rather than added step
        ' by step. A selected item with no recorded start is not moved.
        If isDragging AndAlso selectedItems.Count > 0 AndAlso e.LeftButton = MouseButtonState.Pressed Then
            Dim current = e.GetPosition(designCanvas)
            Dim deltaX = current.X - dragStart.X
            Dim deltaY = current.Y - dragStart.Y
            For Each element In selectedItems
                Dim start As Point = Nothing
                If groupStartPositions.TryGetValue(element, start) Then
                    Canvas.SetLeft(element, start.X + deltaX)
                    Canvas.SetTop(element, start.Y + deltaY)
                End If
            Next
            UpdateProperties()
        End If
    End Sub

    ''' <summary>
    ''' Only marquees and drawings are finished here; isDragging is not reset by this handler.
    ''' </summary>
    Private Sub CanvasMouseUp(sender As Object, e As MouseButtonEventArgs)
        If isMarqueeSelecting Then
            isMarqueeSelecting = False
            selectionRect.Visibility = Visibility.Collapsed
            If designCanvas.IsMouseCaptured Then designCanvas.ReleaseMouseCapture()
            UpdatePrimarySelection()
            ShowStatus($"{selectedItems.Count} object(s) selected")
            e.Handled = True
            Return
        End If

        If isDrawing AndAlso tempShape IsNot Nothing Then
            designCanvas.ReleaseMouseCapture()
            ' The shape is detached from the temporary fields before it is registered. Its label
            ' comes from the tool name, for example "Rectangle 3".
            Dim created = tempShape
            tempShape = Nothing
            isDrawing = False
            pencilPoints = Nothing
            RegisterExistingCanvasItem(created, currentTool.ToString())
            SelectItem(created)
            pendingBeforeState = Nothing
            ' Grows the canvas when the new shape reaches past its edge, using MaxViewZoom as the
            ' margin.
            EnsureCanvasContainsAllItems(MaxViewZoom)
            ' The first delegate removes the shape from the canvas, items, layer list and
            ' grouping; the layer entry is matched by its Tag text. The second restores everything
            ' except any group entry and reselects the shape.
            PushDirectAction("Draw",
                Sub()
                    designCanvas.Children.Remove(created)
                    items.Remove(created)
                    layersList.Items.Remove(created.Tag)
                    itemGroupIds.Remove(created)
                    ClearSelection()
                End Sub,
                Sub()
                    designCanvas.Children.Add(created)
                    items.Add(created)
                    layersList.Items.Add(CStr(created.Tag))
                    SelectItem(created)
                End Sub)
            SetActiveTool(StudioTool.Select)
        End If
    End Sub

    ''' <summary>
    ''' Only ever grows the canvas. If the rightmost edge is 950 with margin 40, a width of 990 is
    ''' needed: an 800-wide canvas becomes 990, while a 1200-wide canvas is left alone. UpdateLayout
    ''' runs first so the bounds reflect pending sizes.
    ''' </summary>
    Private Sub EnsureCanvasContainsAllItems(Optional extraMargin As Double = 40.0)
        If Me.items.Count = 0 Then Return
        designCanvas.UpdateLayout()
        Dim bounds = Me.items.Select(Function(fe) GetItemBounds(fe)).Where(Function(r) Not r.IsEmpty).ToList()
        If bounds.Count = 0 Then Return
        Dim requiredWidth = bounds.Max(Function(r) r.Right) + extraMargin
        Dim requiredHeight = bounds.Max(Function(r) r.Bottom) + extraMargin
        If requiredWidth > designCanvas.Width Then designCanvas.Width = requiredWidth
        If requiredHeight > designCanvas.Height Then designCanvas.Height = requiredHeight
        canvasScroll.UpdateLayout()
        UpdateRulers()
    End Sub

    ''' <summary>
    ''' For elements not yet on the canvas; RegisterExistingCanvasItem alone serves elements already
    ''' added, such as tempShape.
    ''' </summary>
    Private Sub RegisterItem(item As FrameworkElement, label As String)
        designCanvas.Children.Add(item)
        RegisterExistingCanvasItem(item, label)
    End Sub

    Private Sub RegisterExistingCanvasItem(item As FrameworkElement, label As String)
        ' The counter rises on every registration and is not reset here, so labels such as "Circle
        ' 7" do not repeat. The Tag doubles as the layer list entry.
        itemCounter += 1
        item.Tag = label & " " & itemCounter.ToString(CultureInfo.InvariantCulture)
        items.Add(item)
        layersList.Items.Add(CStr(item.Tag))
        ' Wires the per-item handlers that run selection and dragging on the item itself.
        AddHandler item.MouseLeftButtonDown, AddressOf ItemMouseDown
        AddHandler item.MouseRightButtonDown, AddressOf ItemMouseRightButtonDown
        AddHandler item.MouseMove, AddressOf ItemMouseMove
        AddHandler item.MouseLeftButtonUp, AddressOf ItemMouseUp
        AddHandler item.MouseRightButtonUp, AddressOf ItemMouseRightButtonUp
    End Sub

    ''' <summary>
    ''' Nothing yields an empty list, and an ungrouped item counts as a group of one. A grouped item
    ''' returns every item sharing its Guid, in the order of items.
    ''' </summary>
    Private Function GetGroupMembers(item As FrameworkElement) As List(Of FrameworkElement)
        If item Is Nothing Then Return New List(Of FrameworkElement)
        Dim gid As Guid
        If Not itemGroupIds.TryGetValue(item, gid) Then
            Return New List(Of FrameworkElement) From {item}
        End If
        Return items.Where(Function(fe) itemGroupIds.ContainsKey(fe) AndAlso itemGroupIds(fe) = gid).ToList()
    End Function

    Private Sub AddSelectionUnit(item As FrameworkElement)
        For Each member In GetGroupMembers(item)
            AddToSelection(member)
        Next
    End Sub

    ''' <summary>
    ''' Removes every member of the item's group, so part of a group is never left selected through
    ''' this path.
    ''' </summary>
    Private Sub RemoveSelectionUnit(item As FrameworkElement)
        For Each member In GetGroupMembers(item).ToList()
            RemoveFromSelection(member)
        Next
    End Sub

    ''' <summary>
    ''' True only when the selection is exactly one whole group. A group plus an extra loose item,
    ''' or only part of a group, returns False.
    ''' </summary>
    Private Function SelectionIsSingleGroup() As Boolean
        If selectedItems.Count = 0 Then Return False
        Dim gid As Guid
        If Not itemGroupIds.TryGetValue(selectedItems(0), gid) Then Return False
        Dim groupMembers = items.Where(Function(fe) itemGroupIds.ContainsKey(fe) AndAlso itemGroupIds(fe) = gid).ToList()
        Return groupMembers.Count > 0 AndAlso groupMembers.Count = selectedItems.Count AndAlso
               groupMembers.All(Function(x) selectedItems.Contains(x))
    End Function

    ''' <summary>
    ''' The label is expected to be the second child of a StackPanel inside the button; any other
    ''' layout leaves the button unchanged.
    ''' </summary>
    Private Sub SetGroupButtonLabel(text As String)
        If groupButton Is Nothing Then Return
        Dim stack = TryCast(groupButton.Content, StackPanel)
        If stack Is Nothing OrElse stack.Children.Count < 2 Then Return
        Dim labelBlock = TryCast(stack.Children(1), TextBlock)
        If labelBlock IsNot Nothing Then labelBlock.Text = text
    End Sub

    Private Sub UpdateGroupButtonState()
        If SelectionIsSingleGroup() Then
            SetGroupButtonLabel("UNGROUP")
        Else
            SetGroupButtonLabel("GROUP")
        End If
    End Sub

    ''' <summary>
    ''' Toggles grouping. A selection that is exactly one group is ungrouped; otherwise two or more
    ''' items form a new group, pulling members out of any groups they were in.
    ''' </summary>
    Private Sub GroupUngroupSelected(sender As Object, e As RoutedEventArgs)
        If selectedItems.Count = 0 Then
            ShowStatus("Select two or more objects to group")
            Return
        End If
        If SelectionIsSingleGroup() Then
            ' Snapshots the members and their Guid so the first delegate can restore the same
            ' group id.
            Dim selectedGroup = selectedItems.ToList()
            Dim oldGid = itemGroupIds(selectedGroup(0))
            For Each member In selectedGroup
                itemGroupIds.Remove(member)
            Next
            PushDirectAction("Ungroup",
                Sub()
                    For Each member In selectedGroup
                        itemGroupIds(member) = oldGid
                    Next
                    ClearSelection()
                    For Each member In selectedGroup
                        AddSelectionUnit(member)
                    Next
                    UpdateGroupButtonState()
                End Sub,
                Sub()
                    For Each member In selectedGroup
                        itemGroupIds.Remove(member)
                    Next
                    ClearSelection()
                    SelectItem(selectedGroup(0))
                    UpdateGroupButtonState()
                End Sub)
            UpdateGroupButtonState()
            ShowStatus($"{selectedGroup.Count} object(s) ungrouped | Ctrl+Z to restore group")
        Else
            If selectedItems.Count < 2 Then
                ShowStatus("Select at least two objects to group")
                Return
            End If
            Dim selectedGroup = selectedItems.ToList()
            ' Records each member's prior group, with Nothing meaning ungrouped, so the first
            ' delegate restores a mixed earlier state exactly. Other members of those earlier
            ' groups keep their old Guid throughout.
            Dim previousGroups As New Dictionary(Of FrameworkElement, Guid?)
            For Each member In selectedGroup
                Dim g As Guid
                If itemGroupIds.TryGetValue(member, g) Then
                    previousGroups(member) = g
                Else
                    previousGroups(member) = Nothing
                End If
            Next
            ' A fresh Guid keeps the new group distinct from every existing one.
            Dim newGid = Guid.NewGuid()
            For Each member In selectedGroup
                itemGroupIds(member) = newGid
            Next
            PushDirectAction("Group",
                Sub()
                    For Each member In selectedGroup
                        If previousGroups(member) Is Nothing Then
                            itemGroupIds.Remove(member)
                        Else
                            itemGroupIds(member) = previousGroups(member).Value
                        End If
                    Next
                    ClearSelection()
                    For Each member In selectedGroup
                        AddSelectionUnit(member)
                    Next
                    UpdateGroupButtonState()
                End Sub,
                Sub()
                    For Each member In selectedGroup
                        itemGroupIds(member) = newGid
                    Next
                    ClearSelection()
                    For Each member In selectedGroup
                        AddSelectionUnit(member)
                    Next
                    UpdateGroupButtonState()
                End Sub)
            UpdateGroupButtonState()
            ShowStatus($"{selectedGroup.Count} object(s) grouped | click any group part to select all")
        End If
    End Sub

#End Region

End Class
