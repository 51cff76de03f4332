' Builds the studio window's styled controls and handles starting a blank design or replacing it
' with an imported SVG. AddToolButton records each tool button in toolButtons, and ToolClicked
' reads the tool back from a button's Tag and passes it to SetActiveTool, which restyles every
' recorded button and sets the canvas cursor. NewDesign and ImportSvg reset the canvas the same
' way: they clear its children, add back the selection rectangle and the boundary and resize
' visuals, empty the items, group ids, layers and properties, and reset history. ImportSvg then
' turns each SVG part into a stroked Path on the canvas and registers it as an item.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup
Imports Microsoft.Win32

Partial Public Class CuttingStudioWindow
    Inherits Window

#Region "UI Helpers"
    ''' <summary>
    ''' The tool is stored in the button's Tag for ToolClicked to read back. Assigning through the
    ''' indexer means a second button for the same tool replaces the first in toolButtons, so only
    ''' the latest one is restyled by SetActiveTool.
    ''' </summary>
    Private Sub AddToolButton(parent As Panel, tool As StudioTool, title As String, icon As String)
        Dim button As Button = SmallToolButton(title, icon)
        button.Tag = tool
        AddHandler button.Click, AddressOf ToolClicked
        toolButtons(tool) = button
        parent.Children.Add(button)
    End Sub

    ''' <summary>
    ''' Clicks from anything that is not a Button, or from a button without a Tag, are ignored. The
    ''' cast to StudioTool relies on the Tag set in AddToolButton.
    ''' </summary>
    Private Sub ToolClicked(sender As Object, e As RoutedEventArgs)
        Dim b = TryCast(sender, Button)
        If b Is Nothing OrElse b.Tag Is Nothing Then Return
        SetActiveTool(CType(b.Tag, StudioTool))
    End Sub

    ''' <summary>
    ''' Every recorded button is restyled on each call, so the previously active button loses its
    ''' highlight without being tracked separately. The active one gets a bright fill, a cyan 2-unit
    ''' border, and the others a dark fill with a 1-unit border.
    ''' </summary>
    Private Sub SetActiveTool(tool As StudioTool)
        currentTool = tool
        For Each kvp In toolButtons
            kvp.Value.Background = New SolidColorBrush(If(kvp.Key = tool, Color.FromRgb(18, 132, 244), Color.FromRgb(14, 43, 65)))
            kvp.Value.BorderBrush = If(kvp.Key = tool, cyan, borderBlue)
            kvp.Value.BorderThickness = New Thickness(If(kvp.Key = tool, 2, 1))
        Next
        ' Only the Select tool keeps the arrow cursor; every drawing tool shows a cross over the
        ' canvas.
        designCanvas.Cursor = If(tool = StudioTool.Select, Cursors.Arrow, Cursors.Cross)
        ShowStatus("Tool: " & tool.ToString())
    End Sub

    Private Function ToolbarButton(text As String, color As Color) As Button
        Return New Button() With {
            .Content = text,
            .Height = 38,
            .MinWidth = 86,
            .Padding = New Thickness(13, 0, 13, 0),
            .Margin = New Thickness(0, 0, 7, 0),
            .Background = New SolidColorBrush(color),
            .Foreground = Brushes.White,
            .BorderBrush = New SolidColorBrush(Color.FromRgb(45, 110, 150)),
            .BorderThickness = New Thickness(1),
            .FontWeight = FontWeights.SemiBold,
            .Cursor = Cursors.Hand
        }
    End Function

    ''' <summary>
    ''' Shows the icon text above a smaller title, both centred, inside a fixed 62-unit-high button.
    ''' </summary>
    Private Function SmallToolButton(title As String, icon As String) As Button
        Dim content = New StackPanel() With {.Margin = New Thickness(6, 3, 6, 3)}
        content.Children.Add(New TextBlock() With {.Text = icon, .FontSize = 20, .Foreground = Brushes.White, .HorizontalAlignment = HorizontalAlignment.Center})
        content.Children.Add(New TextBlock() With {.Text = title, .FontSize = 9.5, .Foreground = Brushes.White, .HorizontalAlignment = HorizontalAlignment.Center})
        Return New Button() With {
            .Content = content,
            .Height = 62,
            .MinWidth = 66,
            .Margin = New Thickness(2),
            .Background = New SolidColorBrush(Color.FromRgb(14, 43, 65)),
            .BorderBrush = borderBlue,
            .BorderThickness = New Thickness(1),
            .Foreground = Brushes.White,
            .Cursor = Cursors.Hand
        }
    End Function

    ''' <summary>
    ''' A 1-unit-wide vertical bar used to divide groups of toolbar buttons.
    ''' </summary>
    Private Function SeparatorBlock() As Border
        Return New Border() With {.Width = 1, .Height = 48, .Background = New SolidColorBrush(Color.FromRgb(38, 77, 105)), .Margin = New Thickness(7, 7, 7, 7)}
    End Function

    ''' <summary>
    ''' Returns the Border itself, whose Child is a StackPanel headed by the title, so callers add
    ''' their content to that StackPanel through b.Child.
    ''' </summary>
    Private Function SideCard(title As String) As Border
        Dim b = New Border() With {
            .Background = panel,
            .BorderBrush = borderBlue,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(9),
            .Padding = New Thickness(13)
        }
        Dim sp = New StackPanel()
        sp.Children.Add(New TextBlock() With {
            .Text = title,
            .Foreground = Brushes.White,
            .FontSize = 14,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(0, 0, 0, 10)
        })
        b.Child = sp
        Return b
    End Function

    ''' <summary>
    ''' Same card as SideCard, but with 12 units of padding instead of 13.
    ''' </summary>
    Private Function BottomCard(title As String) As Border
        Dim card = SideCard(title)
        card.Padding = New Thickness(12)
        Return card
    End Function

    ''' <summary>
    ''' Lays out one row in three columns: a 70-unit label, the stretching text box, and a 28-unit
    ''' unit label.
    ''' </summary>
    Private Sub AddPropertyRow(parent As StackPanel, label As String, box As TextBox, unit As String)
        Dim row = New Grid() With {.Margin = New Thickness(0, 3, 0, 3)}
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(70)})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(28)})
        row.Children.Add(New TextBlock() With {.Text = label, .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center})
        StyleEntry(box)
        Grid.SetColumn(box, 1)
        row.Children.Add(box)
        Dim unitText = New TextBlock() With {.Text = unit, .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(6, 0, 0, 0)}
        Grid.SetColumn(unitText, 2)
        row.Children.Add(unitText)
        ' Every box except rotationBox has its unit label recorded in propertyUnitLabels, keyed by
        ' the box, so the label can be looked up from the box later.
        If Not ReferenceEquals(box, rotationBox) Then
            propertyUnitLabels(box) = unitText
        End If
        parent.Children.Add(row)
    End Sub

    Private Sub StyleEntry(box As TextBox)
        box.Height = 32
        box.Background = New SolidColorBrush(Color.FromRgb(8, 29, 46))
        box.Foreground = Brushes.White
        box.BorderBrush = New SolidColorBrush(Color.FromRgb(38, 87, 120))
        box.BorderThickness = New Thickness(1)
        box.Padding = New Thickness(8, 3, 8, 3)
        box.VerticalContentAlignment = VerticalAlignment.Center
    End Sub

    Private Sub StyleTextCombo(box As ComboBox)
        box.Height = 34
        box.Background = New SolidColorBrush(Color.FromRgb(8, 29, 46))
        box.Foreground = Brushes.White
        box.BorderBrush = New SolidColorBrush(Color.FromRgb(38, 125, 170))
        box.BorderThickness = New Thickness(1)
        box.Padding = New Thickness(7, 2, 7, 2)
        box.VerticalContentAlignment = VerticalAlignment.Center
    End Sub

    Private Function LabelSmall(text As String) As TextBlock
        Return New TextBlock() With {.Text = text, .Foreground = muted, .FontSize = 12, .VerticalAlignment = VerticalAlignment.Center}
    End Function

    ''' <summary>
    ''' Replaces the combo box's whole look by parsing a control template and an item style from
    ''' XAML text at run time, so each call parses fresh copies for that combo.
    ''' </summary>
    Private Sub StyleStudioComboBox(combo As ComboBox)
        combo.Background = New SolidColorBrush(Color.FromRgb(8, 35, 55))
        combo.Foreground = Brushes.White
        combo.BorderBrush = New SolidColorBrush(Color.FromRgb(49, 190, 255))
        combo.BorderThickness = New Thickness(2)
        combo.Padding = New Thickness(12, 0, 38, 0)
        combo.FontSize = 13
        combo.FontWeight = FontWeights.SemiBold
        combo.Cursor = Cursors.Hand
        combo.VerticalContentAlignment = VerticalAlignment.Center
        combo.MaxDropDownHeight = 230

        ' The transparent ToggleButton fills the control and is bound two-way to IsDropDownOpen,
        ' so a press opens or closes the list; the content and arrow ignore hit testing so clicks
        ' reach it. The popup is named PART_Popup and its StackPanel has IsItemsHost set so the
        ' ComboBox can host its items there.
        Dim tpl = "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' " &
            "xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' TargetType='{x:Type ComboBox}'>" &
            "<Grid SnapsToDevicePixels='True'>" &
            "<Border x:Name='Outer' Background='{TemplateBinding Background}' BorderBrush='{TemplateBinding BorderBrush}' BorderThickness='{TemplateBinding BorderThickness}' CornerRadius='10'/>" &
            "<ToggleButton x:Name='DropDownToggle' Focusable='False' ClickMode='Press' Background='Transparent' BorderThickness='0' " &
            "IsChecked='{Binding IsDropDownOpen, Mode=TwoWay, RelativeSource={RelativeSource TemplatedParent}}'/>" &
            "<ContentPresenter Margin='12,0,38,0' VerticalAlignment='Center' HorizontalAlignment='Left' IsHitTestVisible='False' " &
            "Content='{TemplateBinding SelectionBoxItem}' ContentTemplate='{TemplateBinding SelectionBoxItemTemplate}' " &
            "ContentTemplateSelector='{TemplateBinding ItemTemplateSelector}'/>" &
            "<Path x:Name='Arrow' Width='11' Height='7' Margin='0,0,13,0' HorizontalAlignment='Right' VerticalAlignment='Center' " &
            "Stroke='#48C7FF' StrokeThickness='2.2' StrokeStartLineCap='Round' StrokeEndLineCap='Round' Data='M 0 0 L 5.5 5.5 L 11 0' IsHitTestVisible='False'/>" &
            "<Popup x:Name='PART_Popup' Placement='Bottom' IsOpen='{TemplateBinding IsDropDownOpen}' AllowsTransparency='True' PopupAnimation='Slide' Focusable='False'>" &
            "<Border Margin='0,5,0,0' Padding='4' Background='#081D2E' BorderBrush='#31BEFF' BorderThickness='1.5' CornerRadius='10' MinWidth='{Binding ActualWidth, RelativeSource={RelativeSource TemplatedParent}}'>" &
            "<ScrollViewer MaxHeight='230' VerticalScrollBarVisibility='Auto' CanContentScroll='True'>" &
            "<StackPanel IsItemsHost='True'/>" &
            "</ScrollViewer>" &
            "</Border>" &
            "</Popup>" &
            "</Grid>" &
            "<ControlTemplate.Triggers>" &
            "<Trigger Property='IsMouseOver' Value='True'>" &
            "<Setter TargetName='Outer' Property='BorderBrush' Value='#58D2FF'/>" &
            "<Setter TargetName='Outer' Property='Background' Value='#0B2A42'/>" &
            "</Trigger>" &
            "<Trigger Property='IsKeyboardFocusWithin' Value='True'>" &
            "<Setter TargetName='Outer' Property='BorderBrush' Value='#18A9F7'/>" &
            "</Trigger>" &
            "<Trigger Property='IsEnabled' Value='False'>" &
            "<Setter TargetName='Outer' Property='Opacity' Value='0.55'/>" &
            "</Trigger>" &
            "</ControlTemplate.Triggers>" &
        "</ControlTemplate>"
        ' XamlReader.Parse throws if the text is not valid XAML, so a change to the template
        ' string fails when this method runs.
        combo.Template = CType(XamlReader.Parse(tpl), ControlTemplate)

        ' Each item gets rounded corners, a darker fill while highlighted, and a blue fill with a
        ' visible tick while selected.
        Dim itemStyle = "<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' " &
            "xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' TargetType='{x:Type ComboBoxItem}'>" &
            "<Setter Property='Foreground' Value='White'/>" &
            "<Setter Property='Background' Value='Transparent'/>" &
            "<Setter Property='Padding' Value='11,8'/>" &
            "<Setter Property='Margin' Value='1'/>" &
            "<Setter Property='HorizontalContentAlignment' Value='Stretch'/>" &
            "<Setter Property='FontSize' Value='13'/>" &
            "<Setter Property='Template'>" &
            "<Setter.Value>" &
            "<ControlTemplate TargetType='{x:Type ComboBoxItem}'>" &
            "<Border x:Name='ItemBorder' Background='{TemplateBinding Background}' CornerRadius='7' Padding='{TemplateBinding Padding}'>" &
            "<Grid>" &
            "<ContentPresenter VerticalAlignment='Center'/>" &
            "<TextBlock x:Name='Tick' Text='✓' Foreground='White' FontWeight='Bold' HorizontalAlignment='Right' VerticalAlignment='Center' Visibility='Collapsed'/>" &
            "</Grid>" &
            "</Border>" &
            "<ControlTemplate.Triggers>" &
            "<Trigger Property='IsHighlighted' Value='True'>" &
            "<Setter TargetName='ItemBorder' Property='Background' Value='#123E5B'/>" &
            "</Trigger>" &
            "<Trigger Property='IsSelected' Value='True'>" &
            "<Setter TargetName='ItemBorder' Property='Background' Value='#138FF5'/>" &
            "<Setter TargetName='Tick' Property='Visibility' Value='Visible'/>" &
            "</Trigger>" &
            "</ControlTemplate.Triggers>" &
            "</ControlTemplate>" &
            "</Setter.Value>" &
            "</Setter>" &
        "</Style>"
        combo.ItemContainerStyle = CType(XamlReader.Parse(itemStyle), Style)
    End Sub

    ''' <summary>
    ''' Draws a single tile, a white square with lines only on its right and bottom edges, and tiles
    ''' it, so neighbouring tiles together form a full grid without doubled lines.
    ''' </summary>
    Private Function MakeGridBrush() As Brush
        ' A grid cell covers 50 mm, which at 0.5 canvas units per millimetre is 25 canvas units.
        Dim gridStep = 50.0 * PixelsPerMm
        Dim drawingGroup = New DrawingGroup()
        drawingGroup.Children.Add(New GeometryDrawing(Brushes.White, Nothing, New RectangleGeometry(New Rect(0, 0, gridStep, gridStep))))

        Dim gridPen = New Pen(New SolidColorBrush(Color.FromRgb(224, 232, 239)), 0.7)
        Dim gridGeometry = New GeometryGroup()
        gridGeometry.Children.Add(New LineGeometry(New Point(gridStep, 0), New Point(gridStep, gridStep)))
        gridGeometry.Children.Add(New LineGeometry(New Point(0, gridStep), New Point(gridStep, gridStep)))
        drawingGroup.Children.Add(New GeometryDrawing(Nothing, gridPen, gridGeometry))

        ' The viewport and viewbox are both the tile size in absolute units with Stretch.None, so
        ' the tile repeats every gridStep canvas units whatever the size of the element it paints.
        Dim gridBrush = New DrawingBrush(drawingGroup)
        gridBrush.TileMode = TileMode.Tile
        gridBrush.Viewport = New Rect(0, 0, gridStep, gridStep)
        gridBrush.ViewportUnits = BrushMappingMode.Absolute
        gridBrush.Viewbox = New Rect(0, 0, gridStep, gridStep)
        gridBrush.ViewboxUnits = BrushMappingMode.Absolute
        gridBrush.Stretch = Stretch.None
        ' Freezing makes the brush unmodifiable, so the same instance can be shared and reused.
        gridBrush.Freeze()
        Return gridBrush
    End Function
#End Region

#Region "Import"
    ''' <summary>
    ''' The default button is No, so pressing Enter on the prompt keeps the current canvas.
    ''' </summary>
    Private Sub NewDesign(sender As Object, e As RoutedEventArgs)
        ' New Design always asks for confirmation, even if the canvas is already blank.
        Dim result = MessageBox.Show(
            "Start a new design?" & Environment.NewLine & Environment.NewLine & "All objects on the current canvas will be cleared.",
            "Contoso Cutting Studio - New Design",
            MessageBoxButton.YesNo,
            MessageBoxImage.Warning,
            MessageBoxResult.No)

        If result <> MessageBoxResult.Yes Then
            ShowStatus("New design cancelled - current canvas kept")
            Return
        End If

        ' The old selection is dropped while its objects are still on the canvas.
        ClearSelection()
        ' Clearing the children also removes the selection rectangle, so it is added back and
        ' raised to z-index 5000 to stay above every part.
        designCanvas.Children.Clear()
        designCanvas.Children.Add(selectionRect)
        EnsureCutAreaBoundaryVisual()
        Controls.Panel.SetZIndex(selectionRect, 5000)
        EnsureTextResizeVisuals()

        ' The data behind the canvas is emptied to match it: items, group ids, the layers list,
        ' the selection and the property fields. itemCounter restarts at 0, and the imported page
        ' size goes back to 0.
        items.Clear()
        itemGroupIds.Clear()
        layersList.Items.Clear()
        selectedItem = Nothing
        itemCounter = 0
        ClearProperties()
        importedDocumentWidthMm = 0
        importedDocumentHeightMm = 0
        ' History is reset last, so undo cannot bring back the cleared design.
        ResetHistory()
        ShowStatus("New blank cutting design")
    End Sub

    Private Sub ImportSvg(sender As Object, e As RoutedEventArgs)
        ' If the dialog is cancelled, nothing changes.
        Dim dialog As New OpenFileDialog() With {.Title = "Open SVG for Cutting Studio", .Filter = "SVG files (*.svg)|*.svg", .Multiselect = False}
        If dialog.ShowDialog() <> True Then Return

        Try
            Dim doc = SvgDocumentData.Load(dialog.FileName)
            ' This check runs before anything is cleared, so an SVG with no parts leaves the
            ' current design intact and only shows the error in the message box below.
            If doc.Parts.Count = 0 Then Throw New InvalidDataException("No vector parts found.")

            ' Clearing the children also removes the selection rectangle, the cut-area boundary
            ' and the text resize visuals, so all are added back, as in NewDesign, and the
            ' rectangle is lifted above every part.
            ClearSelection()
            designCanvas.Children.Clear()
            designCanvas.Children.Add(selectionRect)
            EnsureCutAreaBoundaryVisual()
            Controls.Panel.SetZIndex(selectionRect, 5000)
            EnsureTextResizeVisuals()
            items.Clear()
            itemGroupIds.Clear()
            layersList.Items.Clear()
            selectedItem = Nothing
            itemCounter = 0
            ClearProperties()

            ' Keep the actual SVG page size.
            importedDocumentWidthMm = Math.Max(1.0, doc.WidthMm)
            importedDocumentHeightMm = Math.Max(1.0, doc.HeightMm)
            Const marginMm As Double = 20.0
            ' The canvas grows to fit the page plus a margin on each side but never shrinks below
            ' 500 by 350. For a page whose scaled width is 300 canvas units, the width is Max(500,
            ' 300 + 40) = 500.
            designCanvas.Width = Math.Max(500.0, (importedDocumentWidthMm * PixelsPerMm) + (marginMm * 2.0))
            designCanvas.Height = Math.Max(350.0, (importedDocumentHeightMm * PixelsPerMm) + (marginMm * 2.0))

            For Each part In doc.Parts
                ' The part's geometry is cloned, so setting a transform here does not change the
                ' geometry held by the loaded document.
                Dim g = part.Geometry.CloneCurrentValue()
                ' The first scale converts the part's own units to millimetres and the second
                ' converts millimetres to canvas units.
                Dim t As New TransformGroup()
                t.Children.Add(New ScaleTransform(part.UnitScaleMm, part.UnitScaleMm))
                t.Children.Add(New ScaleTransform(PixelsPerMm, PixelsPerMm))
                g.Transform = t
                ' The bounds are measured with the same 0.7 pen used for the stroke, falling back
                ' to the plain geometry bounds. A part whose bounds are still empty is skipped and
                ' never registered.
                Dim rb = g.GetRenderBounds(New Pen(Brushes.Black, 0.7))
                If rb.IsEmpty Then rb = g.Bounds
                If Not rb.IsEmpty Then
                    Dim m = If(g.Transform Is Nothing, Matrix.Identity, g.Transform.Value)
                    ' The offset moves the geometry so its bounds start at the path's origin, and
                    ' the path is then placed back at its page position plus the margin. For
                    ' bounds starting at (40, 10), the matrix offsets shift by -40 and -10 and the
                    ' path sits at (60, 30).
                    m.OffsetX -= rb.X
                    m.OffsetY -= rb.Y
                    g.Transform = New MatrixTransform(m)
                    Dim pp = New Shapes.Path() With {.Data = g}
                    pp.Fill = Brushes.Transparent
                    pp.Stroke = Brushes.Black
                    pp.StrokeThickness = 0.7
                    pp.SnapsToDevicePixels = True
                    pp.Cursor = Cursors.SizeAll
                    Canvas.SetLeft(pp, marginMm + rb.X)
                    Canvas.SetTop(pp, marginMm + rb.Y)
                    RegisterItem(pp, "SVG Part")
                End If
            Next

            ' After import, the Select tool is active and the view is fitted to the artwork.
            ' History is then reset, so the import itself cannot be undone.
            SetActiveTool(StudioTool.Select)
            FitImportedArtworkToView()
            ResetHistory()
            ' The status reports the part count from the document, which can include parts skipped
            ' above for empty bounds. The page size shown is the unclamped document size.
            ShowStatus($"SVG imported: {doc.Parts.Count} part(s) | {doc.WidthMm:0.0} x {doc.HeightMm:0.0} mm | {IO.Path.GetFileName(dialog.FileName)}")
        Catch ex As Exception
            ' Any failure during load or conversion is shown as its message instead of being
            ' raised.
            MessageBox.Show(ex.Message, "Cutting Studio - SVG Import", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

End Class
