' Lets the user resize the one selected text block, rectangle or ellipse with eight edge and
' corner thumbs, and also deletes, duplicates and clones canvas items, adds text and keeps the
' text property editor in step with the selection. A resize drag works in three steps. Drag start
' records the target's bounds, canvas position, and either its layout scale (text) or its
' Width/Height (shapes). Each delta rebuilds the size from the total mouse offset since that
' record, then shifts the element so the edge opposite the handle stays put. Drag completion
' compares the start and end state and pushes one undo/redo pair. Delete and duplicate also go
' through PushDirectAction, whose first delegate undoes and whose second redoes.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup

Partial Public Class CuttingStudioWindow
    Inherits Window

    ' Resize handles for text and basic shapes
    Private textResizeTarget As FrameworkElement
    ''' <summary>
    ''' Mouse position in designCanvas coordinates at drag start; every delta measures the total
    ''' offset from here rather than adding up increments.
    ''' </summary>
    Private textResizeStartMouse As Point
    ''' <summary>
    ''' Bounds from GetItemBounds at drag start; all edge arithmetic in TextResize_DragDelta begins
    ''' from this rectangle, and an empty one makes deltas do nothing.
    ''' </summary>
    Private textResizeStartBounds As Rect
    ''' <summary>
    ''' Canvas.Left before the drag; it becomes the undo position in TextResize_DragCompleted.
    ''' </summary>
    Private textResizeStartLeft As Double
    Private textResizeStartTop As Double

    ''' <summary>
    ''' The primary selected element; resizing, the text editor and the layer list all read it.
    ''' </summary>
    Private selectedItem As FrameworkElement
    ''' <summary>
    ''' These limits also clamp each text scale axis in SetTextScale, and MaxViewZoom is passed to
    ''' EnsureCanvasContainsAllItems during a resize.
    ''' </summary>
    Private Const MinViewZoom As Double = 0.05
    Private Const MaxViewZoom As Double = 50.0

    ''' <summary>
    ''' Shows the border and handles around the selected item, or hides them all; each resize delta
    ''' and the drag completion call it again so the handles follow the element.
    ''' </summary>
    Private Sub UpdateTextResizeVisuals()
        EnsureTextResizeVisuals()

        Dim resizeItem As FrameworkElement = selectedItem
        Dim supportedResizeItem = TypeOf resizeItem Is TextBlock OrElse TypeOf resizeItem Is Rectangle OrElse TypeOf resizeItem Is Ellipse
        ' Handles appear only when exactly one item is selected, it is a TextBlock, Rectangle or
        ' Ellipse, and it is still in items.
        If resizeItem Is Nothing OrElse Not supportedResizeItem OrElse selectedItems.Count <> 1 OrElse Not items.Contains(resizeItem) Then
            HideTextResizeVisuals()
            Return
        End If

        ' Forces measure and arrange so GetItemBounds sees the latest scale or size and not the
        ' values from before the last change.
        resizeItem.UpdateLayout()
        designCanvas.UpdateLayout()

        Dim bounds As Rect = GetItemBounds(resizeItem)
        ' A degenerate box under one unit on either axis hides the handles instead of stacking
        ' them on one point.
        If bounds.IsEmpty OrElse bounds.Width < 1 OrElse bounds.Height < 1 Then
            HideTextResizeVisuals()
            Return
        End If

        textResizeBorder.Visibility = Visibility.Visible
        Canvas.SetLeft(textResizeBorder, bounds.Left)
        Canvas.SetTop(textResizeBorder, bounds.Top)
        textResizeBorder.Width = bounds.Width
        textResizeBorder.Height = bounds.Height

        ' Each handle is placed by its top-left corner, so it is set 5.5 up and left of its anchor
        ' point. For example, with bounds Left 100, Top 50 and Width 40, the N handle goes at
        ' (114.5, 44.5).
        Dim hs As Double = 5.5
        Dim midX As Double = bounds.Left + bounds.Width / 2
        Dim midY As Double = bounds.Top + bounds.Height / 2
        Dim positions As New Dictionary(Of String, Point) From {
            {"NW", New Point(bounds.Left - hs, bounds.Top - hs)},
            {"N", New Point(midX - hs, bounds.Top - hs)},
            {"NE", New Point(bounds.Right - hs, bounds.Top - hs)},
            {"E", New Point(bounds.Right - hs, midY - hs)},
            {"SE", New Point(bounds.Right - hs, bounds.Bottom - hs)},
            {"S", New Point(midX - hs, bounds.Bottom - hs)},
            {"SW", New Point(bounds.Left - hs, bounds.Bottom - hs)},
            {"W", New Point(bounds.Left - hs, midY - hs)}
        }

        For Each handle In textResizeHandles
            ' Each handle's Tag must be one of the eight keys; any other value makes the
            ' dictionary lookup throw.
            Dim pos As Point = positions(CStr(handle.Tag))
            Canvas.SetLeft(handle, pos.X)
            Canvas.SetTop(handle, pos.Y)
            handle.Visibility = Visibility.Visible
        Next
    End Sub

    ''' <summary>
    ''' Returns the ScaleTransform already in LayoutTransform, or a new unattached identity scale; a
    ''' LayoutTransform of any other type reads as scale 1.
    ''' </summary>
    Private Shared Function GetTextScale(tb As TextBlock) As ScaleTransform
        Dim scale As ScaleTransform = TryCast(tb.LayoutTransform, ScaleTransform)
        If scale IsNot Nothing Then Return scale
        Return New ScaleTransform(1, 1)
    End Function

    ''' <summary>
    ''' Clamps each axis into 0.05..50 and replaces LayoutTransform with a fresh ScaleTransform, so
    ''' any other layout transform on the text is dropped. For example, sx 0.01 becomes 0.05.
    ''' </summary>
    Private Shared Sub SetTextScale(tb As TextBlock, sx As Double, sy As Double)
        sx = Math.Clamp(sx, MinViewZoom, MaxViewZoom)
        sy = Math.Clamp(sy, MinViewZoom, MaxViewZoom)
        tb.LayoutTransform = New ScaleTransform(sx, sy)
    End Sub

    Private Sub TextResize_DragStarted(sender As Object, e As DragStartedEventArgs)
        Dim handleThumb As Thumb = TryCast(sender, Thumb)
        Dim resizeItem As FrameworkElement = selectedItem
        Dim supportedResizeItem = TypeOf resizeItem Is TextBlock OrElse TypeOf resizeItem Is Rectangle OrElse TypeOf resizeItem Is Ellipse
        ' On an early return isTextResizing stays False, so the later delta and completion events
        ' for this drag do nothing.
        If handleThumb Is Nothing OrElse resizeItem Is Nothing OrElse Not supportedResizeItem Then Return

        textResizeTarget = resizeItem
        ' The Tag is a compass string such as "NW"; the delta handler tests it letter by letter.
        textResizeDirection = CStr(handleThumb.Tag)
        textResizeStartMouse = Mouse.GetPosition(designCanvas)
        textResizeStartBounds = GetItemBounds(resizeItem)
        textResizeStartLeft = SafeCanvasLeft(resizeItem)
        textResizeStartTop = SafeCanvasTop(resizeItem)
        Dim startTextBlock As TextBlock = TryCast(resizeItem, TextBlock)
        ' Text records its scale and zero sizes. Shapes record scale 1 and their explicit
        ' Width/Height, falling back to ActualWidth/ActualHeight (at least 1) when the explicit
        ' value is NaN or not positive.
        If startTextBlock IsNot Nothing Then
            Dim startScale As ScaleTransform = GetTextScale(startTextBlock)
            textResizeStartScaleX = startScale.ScaleX
            textResizeStartScaleY = startScale.ScaleY
            textResizeStartWidth = 0
            textResizeStartHeight = 0
        Else
            textResizeStartScaleX = 1
            textResizeStartScaleY = 1
            textResizeStartWidth = If(Double.IsNaN(resizeItem.Width) OrElse resizeItem.Width <= 0, Math.Max(1, resizeItem.ActualWidth), resizeItem.Width)
            textResizeStartHeight = If(Double.IsNaN(resizeItem.Height) OrElse resizeItem.Height <= 0, Math.Max(1, resizeItem.ActualHeight), resizeItem.Height)
        End If
        isTextResizing = True
        isDragging = False
        ShowStatus("Drag handle to resize object | sides = width/height | corners = both")
    End Sub

    Private Sub TextResize_DragDelta(sender As Object, e As DragDeltaEventArgs)
        ' Ignores deltas unless a drag start accepted a target.
        If Not isTextResizing OrElse textResizeTarget Is Nothing OrElse textResizeStartBounds.IsEmpty Then Return

        Dim mousePos As Point = Mouse.GetPosition(designCanvas)
        ' Total displacement since drag start, so a slow or fast drag ends at the same size for
        ' the same final mouse point.
        Dim dx As Double = mousePos.X - textResizeStartMouse.X
        Dim dy As Double = mousePos.Y - textResizeStartMouse.Y
        Dim left As Double = textResizeStartBounds.Left
        Dim top As Double = textResizeStartBounds.Top
        Dim right As Double = textResizeStartBounds.Right
        Dim bottom As Double = textResizeStartBounds.Bottom

        ' Each letter moves only its own edge, and the clamp keeps the opposite edges at least 8
        ' apart. For example, with an E handle, Left 100, Right 200 and dx -150, right becomes
        ' Max(108, 50) = 108.
        If textResizeDirection.Contains("W") Then left = Math.Min(right - 8, left + dx)
        If textResizeDirection.Contains("E") Then right = Math.Max(left + 8, right + dx)
        If textResizeDirection.Contains("N") Then top = Math.Min(bottom - 8, top + dy)
        If textResizeDirection.Contains("S") Then bottom = Math.Max(top + 8, bottom + dy)

        Dim newWidth As Double = Math.Max(8, right - left)
        Dim newHeight As Double = Math.Max(8, bottom - top)

        Dim resizeText As TextBlock = TryCast(textResizeTarget, TextBlock)
        ' Text is resized through its layout scale in proportion to the bounds ratio. For example,
        ' start ScaleX 1, bounds width 100 and newWidth 150 give sx 1.5. A corner changes both
        ' axes on their own, so the aspect ratio is not kept.
        If resizeText IsNot Nothing Then
            Dim sx As Double = textResizeStartScaleX
            Dim sy As Double = textResizeStartScaleY
            If textResizeDirection.Contains("W") OrElse textResizeDirection.Contains("E") Then
                sx = textResizeStartScaleX * newWidth / Math.Max(1, textResizeStartBounds.Width)
            End If
            If textResizeDirection.Contains("N") OrElse textResizeDirection.Contains("S") Then
                sy = textResizeStartScaleY * newHeight / Math.Max(1, textResizeStartBounds.Height)
            End If
            SetTextScale(resizeText, sx, sy)
        Else
            ' Shapes get an explicit Width/Height scaled by the same bounds ratio from the
            ' recorded start size. For example, start Width 80, bounds width 80 and newWidth 120
            ' give Width 120. Only the axes named in the direction change.
            If textResizeDirection.Contains("W") OrElse textResizeDirection.Contains("E") Then
                textResizeTarget.Width = Math.Max(1, textResizeStartWidth * newWidth / Math.Max(1, textResizeStartBounds.Width))
            End If
            If textResizeDirection.Contains("N") OrElse textResizeDirection.Contains("S") Then
                textResizeTarget.Height = Math.Max(1, textResizeStartHeight * newHeight / Math.Max(1, textResizeStartBounds.Height))
            End If
        End If

        ' Layout must be brought up to date before measuring, or newBounds would still show the
        ' size from before this delta.
        textResizeTarget.UpdateLayout()
        designCanvas.UpdateLayout()

        Dim newBounds As Rect = GetItemBounds(textResizeTarget)
        If Not newBounds.IsEmpty Then
            Dim moveX As Double = 0
            Dim moveY As Double = 0
            ' The element grows from its canvas position, so it is shifted to pin the edge
            ' opposite the handle. For example, with W, start 100..200 and dx -20, left is 80; if
            ' the bounds come out as 100..220, moveX is 200-220 = -20, which puts the element at
            ' 80..200.
            If textResizeDirection.Contains("W") Then
                moveX = right - newBounds.Right
            ElseIf textResizeDirection.Contains("E") Then
                moveX = left - newBounds.Left
            End If

            If textResizeDirection.Contains("N") Then
                moveY = bottom - newBounds.Bottom
            ElseIf textResizeDirection.Contains("S") Then
                moveY = top - newBounds.Top
            End If

            ' The shift is added to the current canvas position, not to the start position,
            ' because the earlier deltas have already moved it.
            Canvas.SetLeft(textResizeTarget, SafeCanvasLeft(textResizeTarget) + moveX)
            Canvas.SetTop(textResizeTarget, SafeCanvasTop(textResizeTarget) + moveY)
        End If

        EnsureCanvasContainsAllItems(MaxViewZoom)
        UpdateProperties()
        UpdateTextResizeVisuals()
        ' Marks the routed drag event as handled so it stops here.
        e.Handled = True
    End Sub

    Private Sub TextResize_DragCompleted(sender As Object, e As DragCompletedEventArgs)
        ' A drag that was refused at start leaves no state to commit.
        If Not isTextResizing OrElse textResizeTarget Is Nothing Then Return

        Dim target As FrameworkElement = textResizeTarget
        Dim beforeLeft As Double = textResizeStartLeft
        Dim beforeTop As Double = textResizeStartTop
        Dim beforeScaleX As Double = textResizeStartScaleX
        Dim beforeScaleY As Double = textResizeStartScaleY
        Dim beforeWidth As Double = textResizeStartWidth
        Dim beforeHeight As Double = textResizeStartHeight
        Dim afterLeft As Double = SafeCanvasLeft(target)
        Dim afterTop As Double = SafeCanvasTop(target)
        Dim afterScaleX As Double = 1
        Dim afterScaleY As Double = 1
        Dim afterWidth As Double = 0
        Dim afterHeight As Double = 0
        Dim targetTextBlock As TextBlock = TryCast(target, TextBlock)
        If targetTextBlock IsNot Nothing Then
            Dim afterScale As ScaleTransform = GetTextScale(targetTextBlock)
            afterScaleX = afterScale.ScaleX
            afterScaleY = afterScale.ScaleY
        Else
            ' Unlike the start value, this has no floor of 1; it uses ActualWidth only when Width
            ' is NaN.
            afterWidth = If(Double.IsNaN(target.Width), target.ActualWidth, target.Width)
            afterHeight = If(Double.IsNaN(target.Height), target.ActualHeight, target.Height)
        End If

        ' Resize state is cleared before the undo action is pushed, so any stray delta after this
        ' point is ignored.
        isTextResizing = False
        textResizeTarget = Nothing
        textResizeDirection = ""
        ' Despite its name, this flag also covers shape size; values within 0.0001 count as
        ' unchanged, so a click on a handle with no movement pushes no undo entry.
        Dim scaleChanged As Boolean = If(targetTextBlock IsNot Nothing,
                                         (Math.Abs(beforeLeft - afterLeft) > 0.0001 OrElse Math.Abs(beforeTop - afterTop) > 0.0001 OrElse Math.Abs(beforeScaleX - afterScaleX) > 0.0001 OrElse Math.Abs(beforeScaleY - afterScaleY) > 0.0001),
                                         (Math.Abs(beforeLeft - afterLeft) > 0.0001 OrElse Math.Abs(beforeTop - afterTop) > 0.0001 OrElse Math.Abs(beforeWidth - afterWidth) > 0.0001 OrElse Math.Abs(beforeHeight - afterHeight) > 0.0001))
        If scaleChanged Then
            If targetTextBlock IsNot Nothing Then
                ' The first delegate (undo) restores the start state and the second (redo)
                ' reapplies the end state. Each sets position and scale together.
                PushDirectAction("Resize Text",
                    Sub()
                        SetSafeCanvasLeftTop(target, beforeLeft, beforeTop)
                        SetTextScale(targetTextBlock, beforeScaleX, beforeScaleY)
                    End Sub,
                    Sub()
                        SetSafeCanvasLeftTop(target, afterLeft, afterTop)
                        SetTextScale(targetTextBlock, afterScaleX, afterScaleY)
                    End Sub)
            Else
                ' Undo writes the recorded start Width/Height back as explicit values, even when
                ' they were first read from ActualWidth.
                PushDirectAction("Resize Shape",
                    Sub()
                        SetSafeCanvasLeftTop(target, beforeLeft, beforeTop)
                        target.Width = beforeWidth
                        target.Height = beforeHeight
                    End Sub,
                    Sub()
                        SetSafeCanvasLeftTop(target, afterLeft, afterTop)
                        target.Width = afterWidth
                        target.Height = afterHeight
                    End Sub)
            End If
        End If

        UpdateProperties()
        UpdateTextResizeVisuals()
        ShowStatus("Object resized | Ctrl+Z to undo")
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Only Shape items get the orange 2.5 stroke and ZIndex 1000; text and other elements look the
    ''' same when selected.
    ''' </summary>
    Private Sub ApplySelectionVisual(item As FrameworkElement)
        Dim shapeItem As Shape = TryCast(item, Shape)
        If shapeItem IsNot Nothing Then
            shapeItem.Stroke = orange
            shapeItem.StrokeThickness = 2.5
            Canvas.SetZIndex(shapeItem, 1000)
        End If
    End Sub

    ''' <summary>
    ''' Sets a fixed black 0.7 stroke and ZIndex 0, whatever the shape had before it was selected;
    ''' this matches the stroke CloneElement gives shape clones.
    ''' </summary>
    Private Sub ClearSelectionVisual(item As FrameworkElement)
        Dim shapeItem As Shape = TryCast(item, Shape)
        If shapeItem IsNot Nothing Then
            shapeItem.Stroke = Brushes.Black
            shapeItem.StrokeThickness = 0.7
            Canvas.SetZIndex(shapeItem, 0)
        End If
    End Sub

    Private Sub LayerSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim index As Integer = layersList.SelectedIndex
        ' Layer rows map one-to-one onto items by index, so an out-of-range index (including -1
        ' when nothing is selected) is ignored.
        If index < 0 OrElse index >= items.Count Then Return
        ' When the row already matches selectedItem, a selection change raised while an item is
        ' being selected does not call SelectItem again.
        If Object.ReferenceEquals(selectedItem, items(index)) Then Return
        SelectItem(items(index))
    End Sub


    Private Sub DeleteSelected(sender As Object, e As RoutedEventArgs)
        If selectedItems.Count = 0 Then Return

        ' Copied because ClearSelection empties selectedItems before the removal loop runs.
        Dim deletedItems As List(Of FrameworkElement) = selectedItems.ToList()
        ' Indices are recorded before any removal so undo can put each item back at its old
        ' position.
        Dim deletedIndexMap As New Dictionary(Of FrameworkElement, Integer)
        For Each deletedItem In deletedItems
            deletedIndexMap(deletedItem) = items.IndexOf(deletedItem)
        Next

        ClearSelection()
        For Each deletedItem In deletedItems
            RemoveExistingItem(deletedItem)
        Next

        PushDirectAction("Delete",
            Sub()
                ' Undo re-adds the items in ascending original index, so each goes back to its
                ' place in items and the layer rows. They all come back selected.
                Dim restoreOrder = deletedItems.OrderBy(Function(item) If(deletedIndexMap.ContainsKey(item), deletedIndexMap(item), Integer.MaxValue)).ToList()
                ' Reinserting lower indices first keeps each later index valid. For example,
                ' deleting B(1) and D(3) from [A,B,C,D] leaves [A,C]; B back at 1 gives [A,B,C],
                ' then D at 3 gives [A,B,C,D].
                For Each restoredItem In restoreOrder
                    ReAddExistingItem(restoredItem, deletedIndexMap(restoredItem))
                Next
                ClearSelection()
                For Each restoredItem In restoreOrder
                    AddToSelection(restoredItem)
                Next
                UpdatePrimarySelection()
            End Sub,
            Sub()
                ' Redo removes the same instances again, so undo and redo can alternate without
                ' building new objects.
                For Each deletedItem In deletedItems
                    RemoveExistingItem(deletedItem)
                Next
                ClearSelection()
            End Sub)

        ShowStatus($"{deletedItems.Count} object(s) deleted | Ctrl+Z to restore")
    End Sub

    Private Sub DuplicateSelected(sender As Object, e As RoutedEventArgs)
        If selectedItems.Count = 0 Then
            ShowStatus("Select one or more objects first, then press Ctrl+D")
            Return
        End If

        Dim originals As List(Of FrameworkElement) = selectedItems.ToList()
        ' Items with empty bounds are left out of the span; if none have bounds, the method
        ' returns without a status message.
        Dim originalBounds = originals.Select(Function(item) GetItemBounds(item)).Where(Function(r) Not r.IsEmpty).ToList()
        If originalBounds.Count = 0 Then Return

        Dim minLeft As Double = originalBounds.Min(Function(r) r.Left)
        Dim maxRight As Double = originalBounds.Max(Function(r) r.Right)
        Dim selectionWidth As Double = Math.Max(1, maxRight - minLeft)
        ' Clones sit to the right of the whole selection with a gap of 10. For example, a
        ' selection spanning 50..250 gives offsetX 210.
        Dim offsetX As Double = selectionWidth + 10

        Dim createdItems As New List(Of FrameworkElement)()
        Dim clonedGroupIds As New Dictionary(Of Guid, Guid)()

        For Each sourceItem In originals
            Dim clone As FrameworkElement = CloneElement(sourceItem)
            If clone Is Nothing Then Continue For

            ' The source is selected and may carry the orange selection stroke, so shape clones
            ' are reset to the unselected look.
            Dim cloneShape As Shape = TryCast(clone, Shape)
            If cloneShape IsNot Nothing Then
                cloneShape.Stroke = Brushes.Black
                cloneShape.StrokeThickness = 0.7
                System.Windows.Controls.Panel.SetZIndex(cloneShape, 0)
            End If

            ' Each clone keeps its source's top and its relative spacing inside the group, shifted
            ' only horizontally.
            Canvas.SetLeft(clone, SafeCanvasLeft(sourceItem) + offsetX)
            Canvas.SetTop(clone, SafeCanvasTop(sourceItem))
            RegisterItem(clone, "Duplicate")

            Dim sourceGroupId As Guid
            ' Clones from the same source group share one new Guid, so the copy forms its own
            ' group, separate from the original.
            If itemGroupIds.TryGetValue(sourceItem, sourceGroupId) Then
                Dim cloneGroupId As Guid
                If Not clonedGroupIds.TryGetValue(sourceGroupId, cloneGroupId) Then
                    cloneGroupId = Guid.NewGuid()
                    clonedGroupIds(sourceGroupId) = cloneGroupId
                End If
                itemGroupIds(clone) = cloneGroupId
            End If

            createdItems.Add(clone)
        Next

        ' Reached when CloneElement returned Nothing for every item.
        If createdItems.Count = 0 Then
            ShowStatus("Duplicate could not be created")
            Return
        End If

        designCanvas.UpdateLayout()

        ' Grow the canvas so the duplicated content stays inside it.
        Dim cloneBounds = createdItems.Select(Function(item) GetItemBounds(item)).Where(Function(r) Not r.IsEmpty).ToList()
        If cloneBounds.Count > 0 Then
            ' Leaves a margin of 30 past the furthest clone edge; the canvas only ever grows here,
            ' never shrinks.
            Dim requiredWidth As Double = cloneBounds.Max(Function(r) r.Right) + 30
            Dim requiredHeight As Double = cloneBounds.Max(Function(r) r.Bottom) + 30
            If requiredWidth > designCanvas.Width Then designCanvas.Width = requiredWidth
            If requiredHeight > designCanvas.Height Then designCanvas.Height = requiredHeight
        End If

        ClearSelection()
        For Each cloneItem In createdItems
            AddToSelection(cloneItem)
        Next
        UpdatePrimarySelection()
        designCanvas.UpdateLayout()
        UpdateRulers()

        ' A separate list is captured by the undo and redo delegates; the first delegate removes
        ' the clones (undo) and the second restores them (redo).
        Dim clones As List(Of FrameworkElement) = createdItems.ToList()
        PushDirectAction("Duplicate",
            Sub()
                For Each cloneItem In clones
                    RemoveExistingItem(cloneItem)
                Next
                ClearSelection()
            End Sub,
            Sub()
                ' Undo removes the clones and clears the selection. Redo appends them again at the
                ' end of items, the layer rows and the canvas and reselects them.
                For Each cloneItem In clones
                    ReAddExistingItem(cloneItem)
                Next
                ClearSelection()
                For Each cloneItem In clones
                    AddToSelection(cloneItem)
                Next
                UpdatePrimarySelection()
            End Sub)

        ShowStatus($"{createdItems.Count} duplicate object(s) created directly beside original | Ctrl+Z to undo")
    End Sub


    ''' <summary>
    ''' Returns Nothing on any failure. Known shape types are rebuilt property by property; other
    ''' elements go through XamlWriter/XamlReader, which drops event handlers and bindings. Rotation
    ''' and mirror are copied in every branch, and the canvas position is left to the caller.
    ''' </summary>
    Private Function CloneElement(source As FrameworkElement) As FrameworkElement
        Try
            ' A Path with no Data skips this branch and, not being any of the other shape types,
            ' falls through to the XAML round trip.
            Dim sourcePath As Path = TryCast(source, Path)
            If sourcePath IsNot Nothing AndAlso sourcePath.Data IsNot Nothing Then
                ' CloneCurrentValue gives the clone its own Data and Fill, so later edits to one
                ' do not change the other; a null Fill becomes Transparent.
                Dim clone As New Path With {
                    .Data = sourcePath.Data.CloneCurrentValue(),
                    .Fill = If(sourcePath.Fill Is Nothing, Brushes.Transparent, sourcePath.Fill.CloneCurrentValue()),
                    .Stroke = Brushes.Black,
                    .StrokeThickness = 0.7,
                    .SnapsToDevicePixels = sourcePath.SnapsToDevicePixels,
                    .Cursor = Cursors.SizeAll
                }

                SetItemTransformState(clone, GetCurrentRotation(source), IsHorizontallyMirrored(source))
                Return clone
            End If

            If TypeOf source Is Rectangle Then
                Dim r As Rectangle = CType(source, Rectangle)
                ' Width and Height are copied as stored, so a NaN (auto) size stays auto on the
                ' clone.
                Dim clone As New Rectangle With {
                    .Width = r.Width,
                    .Height = r.Height,
                    .Fill = If(r.Fill Is Nothing, Brushes.Transparent, r.Fill.CloneCurrentValue()),
                    .Stroke = Brushes.Black,
                    .StrokeThickness = 0.7,
                    .Cursor = Cursors.SizeAll
                }
                SetItemTransformState(clone, GetCurrentRotation(source), IsHorizontallyMirrored(source))
                Return clone
            ElseIf TypeOf source Is Ellipse Then
                Dim ell As Ellipse = CType(source, Ellipse)
                Dim clone As New Ellipse With {
                    .Width = ell.Width,
                    .Height = ell.Height,
                    .Fill = If(ell.Fill Is Nothing, Brushes.Transparent, ell.Fill.CloneCurrentValue()),
                    .Stroke = Brushes.Black,
                    .StrokeThickness = 0.7,
                    .Cursor = Cursors.SizeAll
                }
                SetItemTransformState(clone, GetCurrentRotation(source), IsHorizontallyMirrored(source))
                Return clone
            ElseIf TypeOf source Is Line Then
                Dim ln As Line = CType(source, Line)
                ' Line and Polyline keep the source StrokeThickness, while Path, Rectangle and
                ' Ellipse always get 0.7.
                Dim clone As New Line With {
                    .X1 = ln.X1,
                    .Y1 = ln.Y1,
                    .X2 = ln.X2,
                    .Y2 = ln.Y2,
                    .Stroke = Brushes.Black,
                    .StrokeThickness = ln.StrokeThickness,
                    .Cursor = Cursors.SizeAll
                }
                SetItemTransformState(clone, GetCurrentRotation(source), IsHorizontallyMirrored(source))
                Return clone
            ElseIf TypeOf source Is Polyline Then
                Dim pl As Polyline = CType(source, Polyline)
                Dim clone As New Polyline With {
                    .Points = New PointCollection(pl.Points),
                    .Fill = If(pl.Fill Is Nothing, Brushes.Transparent, pl.Fill.CloneCurrentValue()),
                    .Stroke = Brushes.Black,
                    .StrokeThickness = pl.StrokeThickness,
                    .Cursor = Cursors.SizeAll
                }
                SetItemTransformState(clone, GetCurrentRotation(source), IsHorizontallyMirrored(source))
                Return clone
            Else
                ' TextBlocks and any other element types are copied by serializing to XAML and
                ' parsing it back.
                Dim xaml As String = XamlWriter.Save(source)
                Dim clone As FrameworkElement = TryCast(XamlReader.Parse(xaml), FrameworkElement)
                If clone IsNot Nothing Then
                    SetItemTransformState(clone, GetCurrentRotation(source), IsHorizontallyMirrored(source))
                End If
                Return clone
            End If
        Catch
            ' Any exception during cloning gives Nothing, and DuplicateSelected skips that item.
            Return Nothing
        End Try
    End Function


    Private Sub AddTextObject(Optional p As Point? = Nothing)
        ' With no point given, new text is placed at (230, 180) in canvas coordinates.
        Dim pos As Point = If(p.HasValue, p.Value, New Point(230, 180))
        Dim text As New TextBlock With {
            .Text = "DRAVIREL TEXT",
            .FontSize = 28,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = Brushes.Black,
            .Background = Brushes.Transparent,
            .Cursor = Cursors.Hand
        }
        Canvas.SetLeft(text, pos.X)
        Canvas.SetTop(text, pos.Y)
        RegisterItem(text, "Text")
        ' The item is registered before it is selected, since the selection logic and the layer
        ' list look it up in items.
        SelectItem(text)
        ShowStatus("Text added | edit text, font, size, style and color from OBJECT PROPERTIES")
    End Sub

    ''' <summary>
    ''' Fills the text editor from the selected TextBlock, or collapses the editor when the
    ''' selection is not text.
    ''' </summary>
    Private Sub UpdateTextEditorForSelection()
        Dim tb As TextBlock = TryCast(selectedItem, TextBlock)
        If tb Is Nothing Then
            textEditorPanel.Visibility = Visibility.Collapsed
            Return
        End If

        ' While this flag is set, the editor's change handlers return early, so filling the
        ' controls does not write back into the TextBlock.
        updatingTextEditor = True
        Try
            textEditorPanel.Visibility = Visibility.Visible
            textContentBox.Text = tb.Text
            textFontBox.SelectedItem = tb.FontFamily.Source
            ' A font missing from the list leaves SelectedIndex at -1, so the family name is shown
            ' as typed text instead.
            If textFontBox.SelectedIndex < 0 Then textFontBox.Text = tb.FontFamily.Source
            ' Invariant culture with "0.#" shows at most one decimal with a dot separator; for
            ' example 28 gives "28" and 10.5 gives "10.5".
            textSizeBox.Text = tb.FontSize.ToString("0.#", Globalization.CultureInfo.InvariantCulture)
            ' SemiBold counts as bold, so new text from AddTextObject shows the "Bold" style.
            Dim isBold As Boolean = tb.FontWeight = FontWeights.Bold OrElse tb.FontWeight = FontWeights.SemiBold
            Dim isItalic As Boolean = tb.FontStyle = FontStyles.Italic
            If isBold AndAlso isItalic Then
                textStyleBox.SelectedItem = "Bold Italic"
            ElseIf isBold Then
                textStyleBox.SelectedItem = "Bold"
            ElseIf isItalic Then
                textStyleBox.SelectedItem = "Italic"
            Else
                textStyleBox.SelectedItem = "Regular"
            End If
            textColorBox.SelectedItem = BrushName(tb.Foreground)
            ' Colors that BrushName does not map to a list entry show as "Black".
            If textColorBox.SelectedIndex < 0 Then textColorBox.SelectedItem = "Black"
        Finally
            updatingTextEditor = False
        End Try
    End Sub

    Private Sub TextEditorChanged(sender As Object, e As EventArgs)
        If updatingTextEditor Then Return
        ' Each editor change is applied to the selected item at once, unless the controls are
        ' being filled from the selection.
        ApplyTextEditorToSelected()
    End Sub

    Private Sub TextSizeLostFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        If updatingTextEditor Then Return
        ' Losing focus on the size box applies the edit, using the same guard as the other editor
        ' changes.
        ApplyTextEditorToSelected()
    End Sub

End Class
