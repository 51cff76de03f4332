' Builds the entire Cutting Studio window layout in code and returns the root element. The layout
' has a header with file actions and machine choice, a drawing-tool toolbar, and a workspace
' holding the ruled design canvas with the properties and layers panels beside it and the cut
' settings below. The method sizes, fills and styles controls held in fields of the partial class,
' so other parts of the class read and change those same instances later. All interaction is
' routed by wiring events to handlers defined elsewhere in the class. Construction ends by
' selecting the Select tool and syncing the machine settings row, after every field control is in
' place.
Imports System.Globalization
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Partial Public Class CuttingStudioWindow
    Inherits Window

    ''' <summary>
    ''' Each field control gets its parent here, exactly once. A second call would try to add the
    ''' same instances to a new parent, which WPF rejects with an InvalidOperationException.
    ''' </summary>
    Private Function BuildUi() As UIElement
        ' Focusable lets the root grid itself take keyboard focus.
        Dim root As New Grid() With {
            .Margin = New Thickness(14),
            .Focusable = True
        }
        ' Passing True for handledEventsToo means CuttingStudio_PreviewKeyDown still runs when a
        ' child control has already marked the key event handled. As a tunnelling event attached
        ' at the root, it sees keys before the focused control does.
        root.AddHandler(Keyboard.PreviewKeyDownEvent, New KeyEventHandler(AddressOf CuttingStudio_PreviewKeyDown), True)

        ' There are four rows, but the workspace below is placed in row 2 with a row span of 2, so
        ' it also covers row 3. The bottom cards and status text actually live inside the
        ' workspace grid.
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})  ' header
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})  ' main toolbar
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)}) ' workspace
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto}) ' bottom controls

        ' Header
        Dim header As New Grid() With {.Margin = New Thickness(0, 0, 0, 10)}
        ' The title takes its natural width, the action buttons fill the remaining space, and the
        ' machine/material group sits at the right at its natural width.
        header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        Dim titleStack As New StackPanel() With {.Margin = New Thickness(4, 0, 24, 0)}
        titleStack.Children.Add(New TextBlock() With {
            .Text = "Cutting Studio",
            .Foreground = Brushes.White,
            .FontSize = 30,
            .FontWeight = FontWeights.Bold
        })
        titleStack.Children.Add(New TextBlock() With {
            .Text = "Create, edit and send vector artwork to your cutting machine",
            .Foreground = muted,
            .FontSize = 13
        })
        header.Children.Add(titleStack)

        Dim actions As New WrapPanel() With {
            .VerticalAlignment = VerticalAlignment.Center
        }

        Dim newButton = ToolbarButton("NEW", Color.FromRgb(15, 69, 108))
        AddHandler newButton.Click, AddressOf NewDesign
        actions.Children.Add(newButton)

        ' OPEN SVG shares the ImportSvg handler with the IMPORT SVG button in the bottom card, so
        ' both buttons take the same path.
        Dim openButton = ToolbarButton("OPEN SVG", Color.FromRgb(20, 82, 124))
        AddHandler openButton.Click, AddressOf ImportSvg
        actions.Children.Add(openButton)

        Grid.SetColumn(actions, 1)
        header.Children.Add(actions)

        ' Machine/material settings.
        Dim machineStack As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .VerticalAlignment = VerticalAlignment.Center
        }
        machineStack.Children.Add(LabelSmall("Machine"))
        ' Size and colours are assigned before StyleStudioComboBox runs, so anything that helper
        ' sets on the same properties replaces these values.
        machineBox.Width = 220
        machineBox.Height = 38
        machineBox.Margin = New Thickness(8, 0, 14, 0)
        machineBox.Background = New SolidColorBrush(Color.FromRgb(14, 44, 67))
        machineBox.Foreground = Brushes.White
        StyleStudioComboBox(machineBox)
        machineBox.Items.Add("Cameo 4")
        machineBox.Items.Add("Mimaki CG-60AR")
        machineBox.Items.Add("Graphtec CE6000-120")
        ' Both handlers are attached before SelectedIndex is set. Assigning index 0 below
        ' therefore already raises MachineSelectionChanged during construction, with "Cameo 4"
        ' selected. unitBox further down is done in the opposite order.
        AddHandler machineBox.SelectionChanged, AddressOf MachineSelectionChanged
        AddHandler machineBox.DropDownClosed, AddressOf MachineDropDownClosed
        machineBox.SelectedIndex = 0
        machineStack.Children.Add(machineBox)

        machineStack.Children.Add(LabelSmall("Material Width"))
        ' The width is plain text with no change handler here. The unit label beside it is a
        ' separate field TextBlock, set independently.
        materialWidthBox.Text = "600"
        materialWidthBox.Width = 66
        StyleEntry(materialWidthBox)
        materialWidthBox.Margin = New Thickness(8, 0, 5, 0)
        machineStack.Children.Add(materialWidthBox)

        materialUnitText.Text = "mm"
        materialUnitText.Foreground = muted
        materialUnitText.VerticalAlignment = VerticalAlignment.Center
        machineStack.Children.Add(materialUnitText)

        Grid.SetColumn(machineStack, 2)
        header.Children.Add(machineStack)

        root.Children.Add(header)

        ' Main toolbar.
        Dim toolbar As New Border() With {
            .Background = panel,
            .BorderBrush = borderBlue,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(9),
            .Padding = New Thickness(8),
            .Margin = New Thickness(0, 0, 0, 10)
        }

        Dim toolbarPanel As New WrapPanel()

        ' Tool buttons are built by AddToolButton from a StudioTool value plus a label and glyph.
        ' The command buttons that follow are SmallToolButton instances with their own click
        ' handlers.
        AddToolButton(toolbarPanel, StudioTool.Select, "SELECT", "↖")
        AddToolButton(toolbarPanel, StudioTool.Rectangle, "RECTANGLE", "□")
        AddToolButton(toolbarPanel, StudioTool.Circle, "CIRCLE", "○")
        AddToolButton(toolbarPanel, StudioTool.Line, "LINE", "╱")
        AddToolButton(toolbarPanel, StudioTool.Text, "TEXT", "T")

        toolbarPanel.Children.Add(SeparatorBlock())

        Dim undoButton = SmallToolButton("UNDO", "↶")
        AddHandler undoButton.Click, AddressOf UndoAction
        toolbarPanel.Children.Add(undoButton)

        Dim redoButton = SmallToolButton("REDO", "↷")
        AddHandler redoButton.Click, AddressOf RedoAction
        toolbarPanel.Children.Add(redoButton)

        Dim deleteButton = SmallToolButton("DELETE", "⌫")
        AddHandler deleteButton.Click, AddressOf DeleteSelected
        toolbarPanel.Children.Add(deleteButton)

        Dim duplicateButton = SmallToolButton("DUPLICATE", "▣")
        AddHandler duplicateButton.Click, AddressOf DuplicateSelected
        toolbarPanel.Children.Add(duplicateButton)

        toolbarPanel.Children.Add(SeparatorBlock())

        ' Unlike the other command buttons, groupButton is stored in a field, so it stays
        ' reachable after construction.
        groupButton = SmallToolButton("GROUP", "⊞")
        AddHandler groupButton.Click, AddressOf GroupUngroupSelected
        toolbarPanel.Children.Add(groupButton)

        Dim alignButton = SmallToolButton("ALIGN", "☰")
        AddHandler alignButton.Click, AddressOf ShowAlignMenu
        toolbarPanel.Children.Add(alignButton)

        Dim mirrorButton = SmallToolButton("MIRROR", "⇆")
        AddHandler mirrorButton.Click, AddressOf MirrorSelectedHorizontal
        toolbarPanel.Children.Add(mirrorButton)

        Dim fitButton = SmallToolButton("FIT", "⌗")
        AddHandler fitButton.Click, AddressOf FitCanvas
        toolbarPanel.Children.Add(fitButton)

        toolbarPanel.Children.Add(SeparatorBlock())

        Dim unitStack As New StackPanel() With {
            .Orientation = Orientation.Vertical,
            .Margin = New Thickness(8, 4, 4, 4),
            .VerticalAlignment = VerticalAlignment.Center
        }

        unitStack.Children.Add(New TextBlock() With {
            .Text = "UNITS",
            .Foreground = muted,
            .FontSize = 9.5,
            .HorizontalAlignment = HorizontalAlignment.Left,
            .Margin = New Thickness(2, 0, 0, 3)
        })

        unitBox.Width = 145
        unitBox.Height = 40
        StyleStudioComboBox(unitBox)
        unitBox.Items.Add("Millimeter")
        unitBox.Items.Add("Centimeter")
        unitBox.Items.Add("Inch")
        unitBox.Items.Add("Meter")
        ' SelectedIndex is set before the SelectionChanged handler is attached, so choosing
        ' Millimeter at startup does not run UnitSelectionChanged.
        unitBox.SelectedIndex = 0
        AddHandler unitBox.SelectionChanged, AddressOf UnitSelectionChanged
        unitStack.Children.Add(unitBox)

        toolbarPanel.Children.Add(unitStack)

        toolbar.Child = toolbarPanel
        Grid.SetRow(toolbar, 1)
        root.Children.Add(toolbar)

        ' Workspace: canvas + editor panel.
        Dim workspace As New Grid()
        ' The editor column is fixed at 282 pixels and the canvas column takes what remains. The
        ' star row holds the canvas and the auto row holds the bottom cards.
        workspace.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        workspace.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(282)})
        workspace.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        workspace.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        ' Canvas area.
        Dim canvasFrame As New Border() With {
            .Background = panel,
            .BorderBrush = borderBlue,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(9),
            .Padding = New Thickness(8),
            .Margin = New Thickness(0, 0, 10, 0)
        }

        ' Canvas + physical rulers.
        Dim canvasWithRulers As New Grid()
        ' The 44-pixel column and 30-pixel row match the left ruler's Width and the top ruler's
        ' Height set below, leaving the top-left cell for the ruler corner.
        canvasWithRulers.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(44)})
        canvasWithRulers.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        canvasWithRulers.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(30)})
        canvasWithRulers.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim rulerCornerBg As New SolidColorBrush(Color.FromRgb(236, 241, 246))

        rulerCorner.Background = rulerCornerBg
        rulerCorner.BorderBrush = New SolidColorBrush(Color.FromRgb(205, 216, 226))
        rulerCorner.BorderThickness = New Thickness(0, 0, 1, 1)
        Grid.SetRow(rulerCorner, 0)
        Grid.SetColumn(rulerCorner, 0)
        canvasWithRulers.Children.Add(rulerCorner)

        topRulerCanvas.Height = 30
        topRulerCanvas.Background = rulerCornerBg
        topRulerCanvas.ClipToBounds = True
        Grid.SetRow(topRulerCanvas, 0)
        Grid.SetColumn(topRulerCanvas, 1)
        canvasWithRulers.Children.Add(topRulerCanvas)

        leftRulerCanvas.Width = 44
        leftRulerCanvas.Background = rulerCornerBg
        leftRulerCanvas.ClipToBounds = True
        Grid.SetRow(leftRulerCanvas, 1)
        Grid.SetColumn(leftRulerCanvas, 0)
        canvasWithRulers.Children.Add(leftRulerCanvas)

        ' The design surface has a fixed 1200 by 760 size. canvasZoomTransform is applied as a
        ' LayoutTransform, so the scroll viewer measures the zoomed size and its scroll bars
        ' follow the zoom. ClipToBounds False keeps content drawn past the edges visible.
        designCanvas.Width = 1200
        designCanvas.Height = 760
        designCanvas.Background = MakeGridBrush()
        designCanvas.ClipToBounds = False
        designCanvas.Cursor = Cursors.Cross
        designCanvas.LayoutTransform = canvasZoomTransform
        ' Only the left button is handled for press and release, while MouseMove fires whatever
        ' the button state, leaving CanvasMouseMove to decide what applies.
        AddHandler designCanvas.MouseLeftButtonDown, AddressOf CanvasMouseDown
        AddHandler designCanvas.MouseMove, AddressOf CanvasMouseMove
        AddHandler designCanvas.MouseLeftButtonUp, AddressOf CanvasMouseUp
        ' Every change in the canvas size calls RefreshCutAreaBoundaryIfActive.
        AddHandler designCanvas.SizeChanged, Sub(sender, e) RefreshCutAreaBoundaryIfActive()

        ' selectionRect is added as the first child, and without the ZIndex of 5000 later shapes
        ' would paint over it. Children keep the default ZIndex of 0 unless set otherwise.
        designCanvas.Children.Add(selectionRect)
        EnsureCutAreaBoundaryVisual()
        System.Windows.Controls.Panel.SetZIndex(selectionRect, 5000)

        EnsureTextResizeVisuals()

        canvasScroll.Background = Brushes.White
        canvasScroll.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        canvasScroll.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        canvasScroll.PanningMode = PanningMode.Both
        ' PreviewMouseWheel tunnels, so CanvasScroll_MouseWheel sees wheel input before the
        ' ScrollViewer scrolls with it. ScrollChanged and SizeChanged both give the rulers a
        ' chance to follow the visible region.
        AddHandler canvasScroll.PreviewMouseWheel, AddressOf CanvasScroll_MouseWheel
        AddHandler canvasScroll.ScrollChanged, AddressOf CanvasScroll_ScrollChanged
        AddHandler canvasScroll.SizeChanged, Sub(sender, e) UpdateRulers()

        ' The nesting is canvasScroll, then cutAreaBorder, then designCanvas, so the border wraps
        ' the canvas and scrolls and zooms with it.
        cutAreaBorder.Child = designCanvas

        canvasScroll.Content = cutAreaBorder

        ' Showing the machine's cut-area boundary waits for the window's Loaded event, when layout
        ' has run. The null check covers a list with no selection, although index 0 was already
        ' selected above.
        AddHandler Loaded, Sub(sender, e)
                               If machineBox.SelectedItem IsNot Nothing Then
                                   ShowMachineCutAreaBoundary()
                               End If
                           End Sub

        Grid.SetRow(canvasScroll, 1)
        Grid.SetColumn(canvasScroll, 1)
        canvasWithRulers.Children.Add(canvasScroll)

        ' Keep rulers aligned to the same scroll/zoom transform as the canvas.
        AddHandler topRulerCanvas.SizeChanged, Sub(sender, e) UpdateRulers()
        AddHandler leftRulerCanvas.SizeChanged, Sub(sender, e) UpdateRulers()

        canvasFrame.Child = canvasWithRulers

        ' Loaded gives UpdateRulers a run once the ruler grid is part of the loaded tree, in
        ' addition to the SizeChanged triggers.
        AddHandler canvasWithRulers.Loaded, Sub(sender, e) UpdateRulers()

        workspace.Children.Add(canvasFrame)

        ' Side panels.
        Dim rightStack As New Grid()
        rightStack.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        ' The layers row starts fixed at 175 pixels while the properties card takes the star row.
        ' The row object is kept in a field, so its Height remains adjustable after construction.
        rightLayersRow = New RowDefinition() With {.Height = New GridLength(175)}
        rightStack.RowDefinitions.Add(rightLayersRow)

        Dim propertiesCard = SideCard("OBJECT PROPERTIES")
        ' SideCard must return a card whose Child is a StackPanel. CType throws an
        ' InvalidCastException otherwise, and the same holds for BottomCard below.
        Dim propertiesPanel = CType(propertiesCard.Child, StackPanel)

        ' Each row pairs a label, a field TextBox and a unit suffix. The suffixes are the fixed
        ' strings given here, matching the Millimeter default of the unit box.
        AddPropertyRow(propertiesPanel, "X", xBox, "mm")
        AddPropertyRow(propertiesPanel, "Y", yBox, "mm")
        AddPropertyRow(propertiesPanel, "Width", widthBox, "mm")
        AddPropertyRow(propertiesPanel, "Height", heightBox, "mm")
        AddPropertyRow(propertiesPanel, "Rotation", rotationBox, "°")

        Dim applyPropsButton = ToolbarButton("APPLY SIZE / POSITION", Color.FromRgb(18, 98, 160))
        applyPropsButton.Margin = New Thickness(0, 10, 0, 0)
        applyPropsButton.HorizontalAlignment = HorizontalAlignment.Stretch

        ' Size and position edits take effect only through this button's handler, because the
        ' property boxes get no change handlers here.
        AddHandler applyPropsButton.Click, AddressOf ApplyProperties
        propertiesPanel.Children.Add(applyPropsButton)

        ' The text editor section starts collapsed, taking no layout space in the properties card
        ' until something makes it visible.
        textEditorPanel.Visibility = Visibility.Collapsed
        textEditorPanel.Margin = New Thickness(0, 12, 0, 0)
        textEditorPanel.Children.Add(New Border() With {
            .Height = 1,
            .Background = New SolidColorBrush(Color.FromRgb(31, 77, 107)),
            .Margin = New Thickness(0, 0, 0, 10)
        })

        textEditorPanel.Children.Add(New TextBlock() With {
            .Text = "TEXT DESIGN",
            .Foreground = Brushes.White,
            .FontSize = 13,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(0, 0, 0, 8)
        })

        textEditorPanel.Children.Add(New TextBlock() With {
            .Text = "Text",
            .Foreground = muted,
            .Margin = New Thickness(0, 0, 0, 4)
        })
        StyleEntry(textContentBox)
        textContentBox.MinHeight = 36
        ' StyleEntry runs first, and Height NaN then switches to automatic height. The box grows
        ' with wrapped lines and returns from 36 up to 82 pixels.
        textContentBox.Height = Double.NaN
        textContentBox.TextWrapping = TextWrapping.Wrap
        textContentBox.AcceptsReturn = True
        textContentBox.MaxHeight = 82
        AddHandler textContentBox.TextChanged, AddressOf TextEditorChanged
        textEditorPanel.Children.Add(textContentBox)

        Dim fontGrid As New Grid() With {.Margin = New Thickness(0, 8, 0, 0)}
        fontGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        fontGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(92)})

        Dim fontStack As New StackPanel() With {.Margin = New Thickness(0, 0, 7, 0)}
        fontStack.Children.Add(New TextBlock() With {.Text = "Font", .Foreground = muted, .Margin = New Thickness(0, 0, 0, 4)})
        StyleStudioComboBox(textFontBox)
        textFontBox.Height = 40
        For Each fontName In {"Segoe UI", "Arial", "Calibri", "Bahnschrift", "Verdana", "Tahoma", "Georgia", "Times New Roman", "Impact", "Comic Sans MS"}
            textFontBox.Items.Add(fontName)
        Next
        ' The text box and all four text combo boxes share TextEditorChanged, so every text edit
        ' goes through one handler. None of these combo boxes gets a SelectedIndex here, so each
        ' starts with no selection.
        AddHandler textFontBox.SelectionChanged, AddressOf TextEditorChanged
        fontStack.Children.Add(textFontBox)
        fontGrid.Children.Add(fontStack)

        Dim sizeStack As New StackPanel()
        sizeStack.Children.Add(New TextBlock() With {.Text = "Size", .Foreground = muted, .Margin = New Thickness(0, 0, 0, 4)})
        StyleStudioComboBox(textSizeBox)
        textSizeBox.Height = 40
        textSizeBox.IsEditable = False
        ' Sizes are stored as invariant-culture strings such as "12", so the items read the same
        ' under any locale.
        For Each sizeValue In {8, 10, 12, 14, 16, 18, 20, 24, 28, 32, 36, 42, 48, 60, 72, 96, 120}
            textSizeBox.Items.Add(sizeValue.ToString(CultureInfo.InvariantCulture))
        Next
        AddHandler textSizeBox.SelectionChanged, AddressOf TextEditorChanged
        ' Although the box is not editable, TextSizeLostFocus also runs whenever it loses keyboard
        ' focus.
        AddHandler textSizeBox.LostKeyboardFocus, AddressOf TextSizeLostFocus
        Grid.SetColumn(sizeStack, 1)
        sizeStack.Children.Add(textSizeBox)
        fontGrid.Children.Add(sizeStack)
        textEditorPanel.Children.Add(fontGrid)

        Dim styleColorGrid As New Grid() With {.Margin = New Thickness(0, 8, 0, 0)}
        styleColorGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        styleColorGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim styleStack As New StackPanel() With {.Margin = New Thickness(0, 0, 7, 0)}
        styleStack.Children.Add(New TextBlock() With {.Text = "Style", .Foreground = muted, .Margin = New Thickness(0, 0, 0, 4)})
        StyleStudioComboBox(textStyleBox)
        textStyleBox.Height = 40
        For Each styleValue In {"Regular", "Bold", "Italic", "Bold Italic"}
            textStyleBox.Items.Add(styleValue)
        Next
        AddHandler textStyleBox.SelectionChanged, AddressOf TextEditorChanged
        styleStack.Children.Add(textStyleBox)
        styleColorGrid.Children.Add(styleStack)

        Dim colorStack As New StackPanel()
        colorStack.Children.Add(New TextBlock() With {.Text = "Color", .Foreground = muted, .Margin = New Thickness(0, 0, 0, 4)})
        StyleStudioComboBox(textColorBox)
        textColorBox.Height = 40
        For Each colorValue In {"Black", "White", "Red", "Blue", "Orange", "Green", "Gray"}
            textColorBox.Items.Add(colorValue)
        Next
        AddHandler textColorBox.SelectionChanged, AddressOf TextEditorChanged
        Grid.SetColumn(colorStack, 1)
        colorStack.Children.Add(textColorBox)
        styleColorGrid.Children.Add(colorStack)
        textEditorPanel.Children.Add(styleColorGrid)

        propertiesPanel.Children.Add(textEditorPanel)
        propertiesCard.Child = propertiesPanel
        propertiesCard.VerticalAlignment = VerticalAlignment.Stretch
        rightStack.Children.Add(propertiesCard)

        Dim layersCard As New Border() With {
            .Background = panel,
            .BorderBrush = borderBlue,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(9),
            .Padding = New Thickness(13),
            .Margin = New Thickness(0, 10, 0, 0)
        }
        layersCardPanel = layersCard

        Dim layersGrid As New Grid()
        layersGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layersGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim layersTitle As New TextBlock() With {
            .Text = "LAYERS / OBJECTS",
            .Foreground = Brushes.White,
            .FontSize = 14,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(0, 0, 0, 10)
        }
        layersGrid.Children.Add(layersTitle)

        layersList.Background = New SolidColorBrush(Color.FromRgb(6, 24, 40))
        layersList.Foreground = Brushes.White
        layersList.BorderBrush = New SolidColorBrush(Color.FromRgb(25, 78, 112))
        layersList.BorderThickness = New Thickness(1)
        layersList.Padding = New Thickness(4)
        layersList.MinHeight = 80
        layersList.HorizontalContentAlignment = HorizontalAlignment.Stretch
        ' These attached properties configure the list's built-in scroll viewer. The vertical bar
        ' appears on demand, and the horizontal bar is disabled so items stretch to the list
        ' width. CanContentScroll False gives pixel scrolling instead of jumping a whole item at a
        ' time.
        ScrollViewer.SetVerticalScrollBarVisibility(layersList, ScrollBarVisibility.Auto)
        ScrollViewer.SetHorizontalScrollBarVisibility(layersList, ScrollBarVisibility.Disabled)
        ScrollViewer.SetCanContentScroll(layersList, False)

        ' Styles stored in the list's Resources under their type act as implicit styles, so they
        ' reach only the ScrollBar and Thumb inside this list. WidthProperty and
        ' BackgroundProperty resolve through the window's own inheritance to the shared
        ' FrameworkElement and Control properties.
        Dim scrollBarStyle As New Style(GetType(Primitives.ScrollBar))
        scrollBarStyle.Setters.Add(New Setter(WidthProperty, 13.0))
        scrollBarStyle.Setters.Add(New Setter(BackgroundProperty, New SolidColorBrush(Color.FromRgb(8, 29, 46))))
        layersList.Resources(GetType(Primitives.ScrollBar)) = scrollBarStyle

        Dim scrollThumbStyle As New Style(GetType(Primitives.Thumb))
        scrollThumbStyle.Setters.Add(New Setter(BackgroundProperty, New SolidColorBrush(Color.FromRgb(35, 119, 171))))
        scrollThumbStyle.Setters.Add(New Setter(BorderBrushProperty, New SolidColorBrush(Color.FromRgb(61, 190, 255))))
        scrollThumbStyle.Setters.Add(New Setter(BorderThicknessProperty, New Thickness(1)))
        layersList.Resources(GetType(Primitives.Thumb)) = scrollThumbStyle

        AddHandler layersList.SelectionChanged, AddressOf LayerSelectionChanged
        Grid.SetRow(layersList, 1)
        layersGrid.Children.Add(layersList)

        layersCard.Child = layersGrid
        Grid.SetRow(layersCard, 1)
        rightStack.Children.Add(layersCard)

        Grid.SetColumn(rightStack, 1)
        Grid.SetRow(rightStack, 0)
        ' Spanning both workspace rows lets the side panels run the full height beside both the
        ' canvas and the bottom cards.
        Grid.SetRowSpan(rightStack, 2)
        workspace.Children.Add(rightStack)

        ' A row span of 2 places the workspace over root rows 2 and 3.
        Grid.SetRow(workspace, 2)
        Grid.SetRowSpan(workspace, 2)
        root.Children.Add(workspace)

        ' Bottom cards.
        Dim bottom As New Grid() With {.Margin = New Thickness(0, 10, 0, 0)}
        bottom.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        ' With star weights 1 and 1.35, the import card gets 1/2.35 of the width, about 43%, and
        ' the machine card about 57%.
        bottom.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.35, GridUnitType.Star)})

        Dim importCard = BottomCard("IMPORT / ADD")
        Dim importPanel = CType(importCard.Child, StackPanel)

        Dim importButtons As New StackPanel() With {.Orientation = Orientation.Horizontal}

        Dim importSvgButton = ToolbarButton("IMPORT SVG", Color.FromRgb(18, 132, 244))
        AddHandler importSvgButton.Click, AddressOf ImportSvg
        importButtons.Children.Add(importSvgButton)

        Dim addSvgButton = ToolbarButton("ADD OTHER SVG", Color.FromRgb(20, 96, 150))
        AddHandler addSvgButton.Click, AddressOf AddOtherSvg
        importButtons.Children.Add(addSvgButton)

        Dim addTextButton = ToolbarButton("ADD TEXT", Color.FromRgb(26, 75, 110))
        ' A lambda is needed because AddTextObject takes an argument, and the click passes Nothing
        ' rather than the sender.
        AddHandler addTextButton.Click, Sub(s, e) AddTextObject(Nothing)
        importButtons.Children.Add(addTextButton)

        importPanel.Children.Add(importButtons)

        bottom.Children.Add(importCard)

        Dim machineCard = BottomCard("MACHINE & CUT SETTINGS")
        machineCard.Margin = New Thickness(10, 0, 0, 0)

        Dim machinePanel = CType(machineCard.Child, StackPanel)
        ' machineSettingsRow is created fresh and kept in a field. As a WrapPanel, it moves the
        ' inputs and the CUT button onto further lines when the card is narrow.
        machineSettingsRow = New WrapPanel()

        machineSettingsRow.Children.Add(LabelSmall("Speed"))
        ' Speed, force, depth and passes start as the plain text "7", "21", "0" and "1".
        ' UpdateMachineSettingsUi at the end runs after these defaults exist and after machineBox
        ' has a selection.
        speedBox.Text = "7"
        speedBox.Width = 54
        StyleEntry(speedBox)
        speedBox.Margin = New Thickness(7, 0, 5, 0)
        machineSettingsRow.Children.Add(speedBox)

        machineSettingsRow.Children.Add(LabelSmall("Force"))
        forceBox.Text = "21"
        forceBox.Width = 54
        StyleEntry(forceBox)
        forceBox.Margin = New Thickness(7, 0, 5, 0)
        machineSettingsRow.Children.Add(forceBox)

        machineSettingsRow.Children.Add(LabelSmall("Depth"))
        depthBox.Text = "0"
        depthBox.Width = 48
        StyleEntry(depthBox)
        depthBox.Margin = New Thickness(7, 0, 5, 0)
        machineSettingsRow.Children.Add(depthBox)

        machineSettingsRow.Children.Add(LabelSmall("Passes"))
        passesBox.Text = "1"
        passesBox.Width = 48
        StyleEntry(passesBox)
        passesBox.Margin = New Thickness(7, 0, 9, 0)
        machineSettingsRow.Children.Add(passesBox)

        ' The CUT button is kept in a field and given a minimum width of 100 so its label has
        ' room.
        machineCutButton = ToolbarButton("CUT", Color.FromRgb(255, 103, 0))
        machineCutButton.MinWidth = 100
        AddHandler machineCutButton.Click, AddressOf MachineCutButton_Click
        machineSettingsRow.Children.Add(machineCutButton)

        machinePanel.Children.Add(machineSettingsRow)

        Grid.SetColumn(machineCard, 1)
        bottom.Children.Add(machineCard)

        statusText.Text = "Ready - import SVG or choose a drawing tool"
        statusText.Foreground = cyan
        statusText.FontSize = 12
        statusText.Margin = New Thickness(5, 8, 0, 0)

        Dim bottomStack As New StackPanel()
        bottomStack.Children.Add(bottom)
        bottomStack.Children.Add(statusText)

        ' The bottom cards and status text share one StackPanel placed in the workspace's auto row
        ' under the canvas, in column 0. They are therefore only as wide as the canvas column, not
        ' the whole window.
        Grid.SetRow(bottomStack, 1)
        Grid.SetColumn(bottomStack, 0)
        workspace.Children.Add(bottomStack)

        ' These calls come last, after every field control has its parent, styling and handlers.
        SetActiveTool(StudioTool.Select)
        UpdateMachineSettingsUi()

        Return root
    End Function
End Class
