' Handles selection and right-drag rotation of items on the design canvas. A right-button press in
' the Select tool selects the clicked item's whole group. It then snapshots each item's position
' and angle, computes one shared center from the union of item bounds, and sets isRotating. The
' matching right-button release clears that state and pushes an undoable "Rotate" action built
' from the before and after snapshots, and a left-button release does the same for a move drag
' with groupStartPositions. Selection helpers keep selectedItems, their visuals, the primary
' selectedItem, the layers list and the right panel in step. Transform helpers store mirror and
' rotation as a scale-then-rotate TransformGroup about the element center.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Public Class CuttingStudioWindow
    Inherits Window

#Region "Selection"

    ''' <summary>
    ''' Starts only in the Select tool and only for elements held in items. The center, per-item
    ''' start centers and angles, start mouse angle and undo snapshots set here are read again by
    ''' ItemMouseRightButtonUp.
    ''' </summary>
    Private Sub ItemMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        If currentTool <> StudioTool.Select Then Return
        Dim fe = TryCast(sender, FrameworkElement)
        If fe Is Nothing OrElse Not items.Contains(fe) Then Return

        ' ── Right-drag: Rotate instead of move ──
        ' Keyboard layering groups are one selection unit.  Right-dragging any
        ' member rotates the whole selected group about one shared center.
        Dim members As List(Of FrameworkElement) = GetGroupMembers(fe)
        ' If the clicked element's group is not exactly the current selection, the selection is
        ' replaced with that group. For example, a 3-member group with only 2 members selected, or
        ' with an extra unrelated item selected, is reselected so the whole unit rotates together.
        If Not members.All(Function(x) selectedItems.Contains(x)) OrElse selectedItems.Count <> members.Count Then
            ClearSelection()
            AddSelectionUnit(fe)
            UpdatePrimarySelection()
        End If

        ' Snapshot pre-right-rotate positions for undo
        rightRotateUndoPositions = selectedItems.ToDictionary(
            Function(x) x, Function(x) New Point(SafeCanvasLeft(x), SafeCanvasTop(x)))
        ' Snapshot pre-right-rotate angles for undo
        rightRotateUndoAngles = selectedItems.ToDictionary(
            Function(x) x, Function(x) GetCurrentRotation(x))

        ' Items with empty bounds are dropped and get no start center or angle. If none remain,
        ' the method returns after the undo snapshots are taken but before isRotating is set, and
        ' the event stays unhandled.
        Dim bounds = selectedItems.
            Select(Function(x) New With {.Item = x, .Bounds = GetItemBounds(x)}).
            Where(Function(x) Not x.Bounds.IsEmpty).
            ToList()
        If bounds.Count = 0 Then Return

        ' The shared center is the middle of the union of canvas-space bounds. For example, items
        ' spanning x 10..50 and x 100..140 give a center x of (10+140)/2 = 75.
        Dim selectedLeft = bounds.Min(Function(x) x.Bounds.Left)
        Dim selectedTop = bounds.Min(Function(x) x.Bounds.Top)
        Dim selectedRight = bounds.Max(Function(x) x.Bounds.Right)
        Dim selectedBottom = bounds.Max(Function(x) x.Bounds.Bottom)

        groupRotationCenter = New Point((selectedLeft + selectedRight) / 2.0, (selectedTop + selectedBottom) / 2.0)
        groupRotationStartCenters.Clear()
        groupRotationStartAngles.Clear()
        ' Each start center is the middle of the item's transformed bounding box, not its
        ' Canvas.Left/Top, because GetItemBounds already includes the current render transform.
        For Each itemInfo In bounds
            groupRotationStartCenters(itemInfo.Item) = New Point(
                itemInfo.Bounds.Left + itemInfo.Bounds.Width / 2.0,
                itemInfo.Bounds.Top + itemInfo.Bounds.Height / 2.0)
            groupRotationStartAngles(itemInfo.Item) = GetCurrentRotation(itemInfo.Item)
        Next

        ' Records the mouse's starting angle in degrees around the group center, measured in
        ' designCanvas coordinates.
        rotationStartMouseAngle = AngleFromCenter(groupRotationCenter, e.GetPosition(designCanvas))
        isRotating = True

        ' Capturing the mouse on the clicked element keeps its button-up event coming to it even
        ' if the pointer leaves the element during the drag.
        fe.CaptureMouse()
        ShowStatus(If(selectedItems.Count = 1,
            "Right-drag: rotate from object center",
            $"Right-drag: rotate {selectedItems.Count} objects around group center"))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Does nothing, and leaves the event unhandled, unless a rotation was started by the matching
    ''' press.
    ''' </summary>
    Private Sub ItemMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        If isRotating Then
            Dim fe = TryCast(sender, FrameworkElement)
            If fe IsNot Nothing AndAlso fe.IsMouseCaptured Then
                fe.ReleaseMouseCapture()
            End If

            isRotating = False

            ' Capture affected items for undo (position and angle restore)
            Dim affectedPos As Dictionary(Of FrameworkElement, Point) = rightRotateUndoPositions
            Dim affectedAngles As Dictionary(Of FrameworkElement, Double) = rightRotateUndoAngles

            ' Capture post-rotation positions for redo
            Dim redoPositions As Dictionary(Of FrameworkElement, Point) =
                selectedItems.ToDictionary(Function(x) x, Function(x) New Point(SafeCanvasLeft(x), SafeCanvasTop(x)))

            ' Capture post-rotation angles for redo
            Dim redoAngles As Dictionary(Of FrameworkElement, Double) =
                selectedItems.ToDictionary(Function(x) x, Function(x) GetCurrentRotation(x))

            groupRotationStartCenters.Clear()
            groupRotationStartAngles.Clear()
            rightRotateUndoPositions = Nothing
            rightRotateUndoAngles = Nothing

            ' Push undo
            If affectedPos IsNot Nothing AndAlso affectedAngles IsNot Nothing AndAlso
               affectedPos.Keys.Any(Function(item) item IsNot Nothing) Then
                PushDirectAction(
                    "Rotate",
                    Sub()
                        ' Undo restores Canvas position first and then the angle through
                        ' SetItemRotation, which keeps each item's current mirror state.
                        For Each kvp In affectedPos
                            If kvp.Key IsNot Nothing Then Canvas.SetLeft(kvp.Key, kvp.Value.X)
                            If kvp.Key IsNot Nothing Then Canvas.SetTop(kvp.Key, kvp.Value.Y)
                        Next
                        If affectedAngles IsNot Nothing Then
                            For Each kvp In affectedAngles
                                If kvp.Key IsNot Nothing Then SetItemRotation(kvp.Key, kvp.Value)
                            Next
                        End If
                    End Sub,
                    Sub()
                        If redoPositions IsNot Nothing Then
                            For Each kvp In redoPositions
                                If kvp.Key IsNot Nothing Then Canvas.SetLeft(kvp.Key, kvp.Value.X)
                                If kvp.Key IsNot Nothing Then Canvas.SetTop(kvp.Key, kvp.Value.Y)
                            Next
                        End If
                        If redoAngles IsNot Nothing Then
                            For Each kvp In redoAngles
                                If kvp.Key IsNot Nothing Then SetItemRotation(kvp.Key, kvp.Value)
                            Next
                        End If
                    End Sub)
            End If

            UpdatePrimarySelection()
            ShowStatus(If(selectedItems.Count = 1,
                "Object rotation set",
                $"{selectedItems.Count} objects rotation set"))
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Ends a left-button move drag. Capture is released and the event is marked handled whether or
    ''' not a drag was active.
    ''' </summary>
    Private Sub ItemMouseUp(sender As Object, e As MouseButtonEventArgs)
        Dim fe = TryCast(sender, FrameworkElement)
        If fe IsNot Nothing AndAlso fe.IsMouseCaptured Then fe.ReleaseMouseCapture()

        If isDragging Then
            isDragging = False

            ' Capture before-positions (recorded when the drag started)
            Dim beforePositions = groupStartPositions.ToDictionary(
                Function(kvp) kvp.Key, Function(kvp) kvp.Value)

            ' Capture after-positions (current positions now, drag already moved them)
            Dim afterPositions As New Dictionary(Of FrameworkElement, Point)
            ' After-positions are read only for items that have a start position, so undo and redo
            ' move exactly the same set of items.
            For Each fe2 In beforePositions.Keys
                afterPositions(fe2) = New Point(SafeCanvasLeft(fe2), SafeCanvasTop(fe2))
            Next

            groupStartPositions.Clear()
            ' pendingBeforeState is reset together with the start positions once the move is
            ' recorded as a direct action.
            pendingBeforeState = Nothing

            If beforePositions.Any(Function(kvp) kvp.Key IsNot Nothing) Then
                PushDirectAction(
                    "Move",
                    Sub()
                        For Each kvp In beforePositions
                            If kvp.Key IsNot Nothing Then Canvas.SetLeft(kvp.Key, kvp.Value.X)
                            If kvp.Key IsNot Nothing Then Canvas.SetTop(kvp.Key, kvp.Value.Y)
                        Next
                    End Sub,
                    Sub()
                        For Each kvp In afterPositions
                            If kvp.Key IsNot Nothing Then Canvas.SetLeft(kvp.Key, kvp.Value.X)
                            If kvp.Key IsNot Nothing Then Canvas.SetTop(kvp.Key, kvp.Value.Y)
                        Next
                    End Sub)
            End If
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Replaces the selection with the unit containing item, or with nothing, then refreshes the
    ''' primary item and panels.
    ''' </summary>
    Private Sub SelectItem(item As FrameworkElement)
        ClearSelection()
        If item IsNot Nothing Then AddSelectionUnit(item)
        UpdatePrimarySelection()
    End Sub

    ''' <summary>
    ''' Performs a full reset of the visuals, the selected list, the primary item, the layers
    ''' highlight, the properties, the text editor, the resize handles, the right panel and the
    ''' group button.
    ''' </summary>
    Private Sub ClearSelection()
        ClearSelectionVisualsOnly()
        selectedItems.Clear()
        selectedItem = Nothing
        layersList.SelectedIndex = -1
        ClearProperties()
        textEditorPanel.Visibility = Visibility.Collapsed
        HideTextResizeVisuals()
        UpdateRightPanelMode()
        UpdateGroupButtonState()
    End Sub

    ''' <summary>
    ''' Iterates over a copy of the list and clears it afterwards. Only the visuals are removed;
    ''' selectedItem and the panels are left untouched.
    ''' </summary>
    Private Sub ClearSelectionVisualsOnly()
        For Each item In selectedItems.ToList()
            ClearSelectionVisual(item)
        Next
        selectedItems.Clear()
    End Sub

    ''' <summary>
    ''' Nothing and duplicates are ignored, so the selection visual is applied once per item.
    ''' </summary>
    Private Sub AddToSelection(item As FrameworkElement)
        If item Is Nothing OrElse selectedItems.Contains(item) Then Return
        selectedItems.Add(item)
        ApplySelectionVisual(item)
    End Sub

    Private Sub RemoveFromSelection(item As FrameworkElement)
        ' Remove returns False for items not in the list, so visuals are cleared only for items
        ' that were actually selected.
        If item Is Nothing OrElse Not selectedItems.Remove(item) Then Return
        ClearSelectionVisual(item)
    End Sub

    ''' <summary>
    ''' The primary item is the first entry of selectedItems. With an empty selection this performs
    ''' the same panel reset as ClearSelection but leaves the item visuals alone.
    ''' </summary>
    Private Sub UpdatePrimarySelection()
        selectedItem = If(selectedItems.Count > 0, selectedItems(0), Nothing)

        If selectedItem Is Nothing Then
            layersList.SelectedIndex = -1
            ClearProperties()
            textEditorPanel.Visibility = Visibility.Collapsed
            HideTextResizeVisuals()
            UpdateRightPanelMode()
            UpdateGroupButtonState()
            Return
        End If

        Dim selectedIndex = items.IndexOf(selectedItem)
        ' The layers list index follows the order of items and is written only when it differs. If
        ' the item is not in items, the list keeps its current index.
        If selectedIndex >= 0 AndAlso layersList.SelectedIndex <> selectedIndex Then
            layersList.SelectedIndex = selectedIndex
        End If

        UpdateProperties()
        UpdateTextEditorForSelection()
        UpdateRightPanelMode()
        UpdateTextResizeVisuals()
        UpdateGroupButtonState()
        ShowStatus(If(TypeOf selectedItem Is TextBlock,
            "Text selected | edit Text Design options on the right",
            $"{selectedItems.Count} object(s) selected | drag any selected item to move all"))
    End Sub

    ''' <summary>
    ''' When text is selected, the layers card is hidden and its row shrinks to zero height.
    ''' Otherwise the row is 175 high and the text editor panel is collapsed. The panel and the row
    ''' are checked for Nothing before use.
    ''' </summary>
    Private Sub UpdateRightPanelMode()
        Dim textSelected As Boolean = TypeOf selectedItem Is TextBlock
        If layersCardPanel IsNot Nothing Then
            layersCardPanel.Visibility = If(textSelected, Visibility.Collapsed, Visibility.Visible)
        End If
        If rightLayersRow IsNot Nothing Then
            rightLayersRow.Height = If(textSelected, New GridLength(0), New GridLength(175))
        End If
        If Not textSelected Then
            textEditorPanel.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Returns bounds in canvas space that include render transforms. For example, a 100x20 item
    ''' rotated 90° about its center gives a box of about 20x100.
    ''' </summary>
    Private Function GetItemBounds(item As FrameworkElement) As Rect
        Try
            ' UpdateLayout forces measure and arrange so that newly added or changed items report
            ' real sizes.
            item.UpdateLayout()
            Dim localBounds = VisualTreeHelper.GetDescendantBounds(item)
            ' Elements with no drawn content fall back to their Width/Height, or to
            ' ActualWidth/ActualHeight of at least 1.
            If localBounds.IsEmpty OrElse localBounds.Width <= 0 OrElse localBounds.Height <= 0 Then
                Dim fallbackWidth As Double = If(Double.IsNaN(item.Width) OrElse item.Width <= 0, Math.Max(1, item.ActualWidth), item.Width)
                Dim fallbackHeight As Double = If(Double.IsNaN(item.Height) OrElse item.Height <= 0, Math.Max(1, item.ActualHeight), item.Height)
                localBounds = New Rect(0, 0, fallbackWidth, fallbackHeight)
            End If
            ' TransformToAncestor throws when the item is not a descendant of designCanvas. The
            ' catch then builds an untransformed box from Canvas.Left/Top.
            Return item.TransformToAncestor(designCanvas).TransformBounds(localBounds)
        Catch
            Dim visualLeft = SafeCanvasLeft(item)
            Dim visualTop = SafeCanvasTop(item)
            Dim width As Double = If(Double.IsNaN(item.Width) OrElse item.Width <= 0, Math.Max(1, item.ActualWidth), item.Width)
            Dim height As Double = If(Double.IsNaN(item.Height) OrElse item.Height <= 0, Math.Max(1, item.ActualHeight), item.Height)
            Return New Rect(visualLeft, visualTop, width, height)
        End Try
    End Function

    ''' <summary>
    ''' Atan2 converted to degrees in screen coordinates, where y grows downward. A point to the
    ''' right gives 0, directly below gives 90, and to the left gives 180.
    ''' </summary>
    Private Shared Function AngleFromCenter(center As Point, point As Point) As Double
        Return Math.Atan2(point.Y - center.Y, point.X - center.X) * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' VB's Mod keeps the sign of the dividend, so -30 stays -30 and then becomes 330, while 370
    ''' becomes 10.
    ''' </summary>
    Private Shared Function NormalizeAngle(angle As Double) As Double
        angle = angle Mod 360
        If angle < 0 Then angle += 360
        Return angle
    End Function

    ''' <summary>
    ''' Returns the angle of the first RotateTransform found, either as the whole RenderTransform or
    ''' inside a TransformGroup. Any other transform reads as 0.
    ''' </summary>
    Private Shared Function GetCurrentRotation(item As FrameworkElement) As Double
        Dim rotate = TryCast(item.RenderTransform, RotateTransform)
        If rotate IsNot Nothing Then Return rotate.Angle

        Dim group = TryCast(item.RenderTransform, TransformGroup)
        If group IsNot Nothing Then
            For Each tf In group.Children
                Dim rot = TryCast(tf, RotateTransform)
                If rot IsNot Nothing Then Return rot.Angle
            Next
        End If
        Return 0.0
    End Function

    ''' <summary>
    ''' Uses the same lookup for a ScaleTransform; a negative ScaleX counts as mirrored.
    ''' </summary>
    Private Shared Function IsHorizontallyMirrored(item As FrameworkElement) As Boolean
        Dim scale = TryCast(item.RenderTransform, ScaleTransform)
        If scale IsNot Nothing Then Return scale.ScaleX < 0

        Dim group = TryCast(item.RenderTransform, TransformGroup)
        If group IsNot Nothing Then
            For Each tf In group.Children
                Dim sc = TryCast(tf, ScaleTransform)
                If sc IsNot Nothing Then Return sc.ScaleX < 0
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Always replaces RenderTransform with a new group that mirrors first and then rotates about
    ''' the element center. Any other transforms the item had are discarded.
    ''' </summary>
    Private Shared Sub SetItemTransformState(item As FrameworkElement, angle As Double, mirrored As Boolean)
        item.RenderTransformOrigin = New Point(0.5, 0.5)
        Dim tg = New TransformGroup()
        tg.Children.Add(New ScaleTransform(If(mirrored, -1.0, 1.0), 1.0))
        tg.Children.Add(New RotateTransform(NormalizeAngle(angle)))
        item.RenderTransform = tg
    End Sub

    ''' <summary>
    ''' The current mirror state is read first, so changing the rotation does not undo a flip.
    ''' </summary>
    Private Shared Sub SetItemRotation(item As FrameworkElement, angle As Double)
        SetItemTransformState(item, angle, IsHorizontallyMirrored(item))
    End Sub

    ''' <summary>
    ''' The border and handles are created once. Later calls only re-add any of them missing from
    ''' the canvas children, with the handles' Z-index above the border's.
    ''' </summary>
    Private Sub EnsureTextResizeVisuals()
        If Not designCanvas.Children.Contains(textResizeBorder) Then
            designCanvas.Children.Add(textResizeBorder)
            Controls.Panel.SetZIndex(textResizeBorder, 7000)
        End If

        If textResizeHandles.Count > 0 Then
            For Each handle In textResizeHandles
                If Not designCanvas.Children.Contains(handle) Then designCanvas.Children.Add(handle)
            Next
            Return
        End If

        ' Creates eight handles, one per compass direction, each tagged with its direction for the
        ' drag handlers and created collapsed.
        For Each direction In {"NW", "N", "NE", "E", "SE", "S", "SW", "W"}
            Dim handle As New Thumb() With {
                .Width = 11,
                .Height = 11,
                .Tag = direction,
                .Cursor = TextResizeCursor(direction),
                .Background = New SolidColorBrush(Color.FromRgb(&H8, &H26, &H3C)),
                .BorderBrush = New SolidColorBrush(Color.FromRgb(&H0, &HBE, &HFF)),
                .BorderThickness = New Thickness(2),
                .Visibility = Visibility.Collapsed
            }
            AddHandler handle.DragStarted, AddressOf TextResize_DragStarted
            AddHandler handle.DragDelta, AddressOf TextResize_DragDelta
            AddHandler handle.DragCompleted, AddressOf TextResize_DragCompleted
            textResizeHandles.Add(handle)
            designCanvas.Children.Add(handle)
            Controls.Panel.SetZIndex(handle, 7100)
        Next
    End Sub

    ''' <summary>
    ''' Opposite sides and corners share a resize cursor; any other tag gets the arrow.
    ''' </summary>
    Private Shared Function TextResizeCursor(direction As String) As Cursor
        Select Case direction
            Case "N", "S" : Return Cursors.SizeNS
            Case "E", "W" : Return Cursors.SizeWE
            Case "NW", "SE" : Return Cursors.SizeNWSE
            Case "NE", "SW" : Return Cursors.SizeNESW
        End Select
        Return Cursors.Arrow
    End Function

    ''' <summary>
    ''' Walks up the visual tree from an event source, such as a part of a thumb's template, to the
    ''' owning resize handle, and returns Nothing if none is found.
    ''' </summary>
    Private Function FindTextResizeThumb(source As Object) As Thumb
        Dim dependency = TryCast(source, DependencyObject)
        While dependency IsNot Nothing
            Dim thumb = TryCast(dependency, Thumb)
            If thumb IsNot Nothing AndAlso textResizeHandles.Contains(thumb) Then Return thumb
            dependency = VisualTreeHelper.GetParent(dependency)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Only hides the border and handles; they stay on the canvas for reuse.
    ''' </summary>
    Private Sub HideTextResizeVisuals()
        textResizeBorder.Visibility = Visibility.Collapsed
        For Each handle In textResizeHandles
            handle.Visibility = Visibility.Collapsed
        Next
    End Sub

#End Region

End Class
