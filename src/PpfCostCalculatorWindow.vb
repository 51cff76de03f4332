' Builds, entirely in code, a window that estimates material cost from a cut area in millimetres
' and a roll in metres, priced either per running meter or as a share of the roll price. The
' cut-area size is typed into the boxes or, after an SVG import, taken from the on-screen bounds
' of the imported parts, which the user can drag, auto-pack or delete. Each such change writes new
' millimetre sizes into the boxes under suppressDimensionEvents and then calls Recalculate.
' Recalculate reads every box through ParseNumber, fills the result rows and cost, and can redraw
' the boundary rectangle. Preview shapes share one canvas and are told apart by string tags, with
' z-indexes 100 for resting parts, 500 for the selected part and 1000 for the boundary.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Window with no XAML file: every control is created in code, and only the controls read or
''' restyled later are kept in fields.
''' </summary>
Public Class PpfCostCalculatorWindow
    Inherits Window

    ''' <summary>
    ''' Palette used by the builder methods; the brushes are created once per window and only read
    ''' after that.
    ''' </summary>
    Private ReadOnly bg As New SolidColorBrush(Color.FromRgb(4, 24, 39))
    Private ReadOnly panelBrush As New SolidColorBrush(Color.FromRgb(6, 36, 56))
    Private ReadOnly panelAlt As New SolidColorBrush(Color.FromRgb(8, 45, 68))
    Private ReadOnly borderBlue As New SolidColorBrush(Color.FromRgb(16, 117, 171))
    Private ReadOnly cyan As New SolidColorBrush(Color.FromRgb(35, 196, 255))
    Private ReadOnly white As Brush = Brushes.White
    Private ReadOnly muted As New SolidColorBrush(Color.FromRgb(176, 198, 214))
    Private ReadOnly orange As New SolidColorBrush(Color.FromRgb(255, 103, 0))

    ''' <summary>
    ''' True prices the cut by running meter and False by a share of the roll. The two mode borders
    ''' set it, Recalculate branches on it and ResetValues sets it back to True.
    ''' </summary>
    Private meterMode As Boolean = True
    Private txtMaterialWidth As TextBox
    Private txtMaterialLength As TextBox
    Private txtRollLength As TextBox
    Private txtRollWidth As TextBox
    Private txtMeterRate As TextBox
    Private txtRollPrice As TextBox

    Private txtUsedArea As TextBlock
    Private txtWasteArea As TextBlock
    Private txtEfficiency As TextBlock
    Private txtCost As TextBlock
    Private txtCostNote As TextBlock
    Private txtSvgInfo As TextBlock
    Private previewCanvas As Canvas
    ''' <summary>
    ''' Set only by a successful import and cleared by a failed import or by ResetValues. While it
    ''' is set and tagged parts remain on the canvas, the boundary follows the parts instead of the
    ''' typed dimensions.
    ''' </summary>
    Private loadedSvg As SvgDocumentData = Nothing
    Private meterButton As Border
    Private rollButton As Border
    Private currencyCombo As ComboBox
    Private meterRateUnit As TextBlock
    Private rollPriceUnit As TextBlock
    ''' <summary>
    ''' Suffix shown on the cost, the note and both price fields. CurrencyChanged keeps it equal to
    ''' the combo selection, and its starting value matches the combo's initial item.
    ''' </summary>
    Private currencyCode As String = "QAR"

    ''' <summary>
    ''' Preview pixels per millimetre of layout, fixed when DrawLoadedSvgPreview fits the parts into
    ''' the canvas. Dragging and compacting move parts in pixels, and
    ''' UpdateLayoutDimensionsFromPreview divides by this value to get millimetres back.
    ''' </summary>
    Private previewScalePxPerMm As Double = 1.0
    ''' <summary>
    ''' A part counts as dragging only between its mouse-down and mouse-up. Selection lasts until
    ''' another part is pressed, the part is deleted, the parts are redrawn or the form is reset.
    ''' </summary>
    Private draggingPreviewPart As Path = Nothing
    Private selectedPreviewPart As Path = Nothing
    ''' <summary>
    ''' Canvas position of the mouse and the part's Left/Top at mouse-down. Each move offsets from
    ''' these values rather than from the previous move, so rounding does not accumulate over a
    ''' drag.
    ''' </summary>
    Private dragStartMouse As Point
    Private dragStartLeft As Double
    Private dragStartTop As Double
    ''' <summary>
    ''' Raised around code that writes the dimension boxes itself, so their TextChanged handlers
    ''' skip Recalculate. The writer then calls Recalculate once on its own and keeps control of the
    ''' boundary.
    ''' </summary>
    Private suppressDimensionEvents As Boolean = False

    ''' <summary>
    ''' BuildUi must run first, because UpdateModeVisuals and Recalculate both read the controls it
    ''' stores in fields. The first Recalculate fills the result rows from the default field values.
    ''' </summary>
    Public Sub New()
        Title = "PPF Cost Calculator"
        Width = 1420
        Height = 860
        MinWidth = 1100
        MinHeight = 700
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Background = bg
        Foreground = white
        Content = BuildUi()
        UpdateModeVisuals()
        Recalculate()
    End Sub

    ''' <summary>
    ''' Handlers are attached only after the initial values are set, so building the form raises no
    ''' Recalculate from TextChanged or CurrencyChanged.
    ''' </summary>
    Private Function BuildUi() As UIElement
        Dim root As New Grid With {.Margin = New Thickness(20)}
        ' The main window hosts only this view, never the window, so the Delete key is handled
        ' here. PreviewKeyDown sees Delete before focused children can consume it, and
        ' handledEventsToo keeps it running when a child has already marked the key as handled.
        root.AddHandler(Keyboard.PreviewKeyDownEvent, New KeyEventHandler(AddressOf PpfCostCalculatorWindow_PreviewKeyDown), True)
        ' Three rows: the header, the stretching main area, and the footer holding the note and
        ' the buttons.
        root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        Dim header As New StackPanel With {.Margin = New Thickness(0, 0, 0, 14)}
        header.Children.Add(New TextBlock With {.Text = "PPF Cost Calculator", .Foreground = white, .FontSize = 32, .FontWeight = FontWeights.Bold})
        header.Children.Add(New TextBlock With {.Text = "Estimate material cost from imported SVG size or your selected cut-area dimensions.", .Foreground = muted, .FontSize = 14, .Margin = New Thickness(0, 4, 0, 0)})
        root.Children.Add(header)

        Dim main As New Grid()
        ' The preview column takes 1.7 shares of the width and the settings column 1, separated by
        ' a fixed 12-pixel gap.
        main.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1.7, GridUnitType.Star)})
        main.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(12)})
        main.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Grid.SetRow(main, 1)
        root.Children.Add(main)

        Dim leftCard As Border = MakeCard()
        Dim leftGrid As New Grid()
        leftGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        leftGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        leftGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        leftCard.Child = leftGrid
        Grid.SetColumn(leftCard, 0)
        main.Children.Add(leftCard)

        Dim previewLabel As New TextBlock With {.Text = "CUT AREA / SVG PREVIEW", .Foreground = white, .FontSize = 18, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 10)}
        leftGrid.Children.Add(previewLabel)
        Dim previewBorder As New Border With {.Background = Brushes.White, .BorderBrush = New SolidColorBrush(Color.FromRgb(125, 137, 147)), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(3), .Margin = New Thickness(0, 0, 0, 10)}
        Grid.SetRow(previewBorder, 1)
        leftGrid.Children.Add(previewBorder)
        ' ClipToBounds keeps dragged parts and the padded boundary from drawing outside the white
        ' frame.
        previewCanvas = New Canvas() With {.Background = New SolidColorBrush(Color.FromRgb(248, 250, 252)), .ClipToBounds = True}
        previewBorder.Child = previewCanvas
        ' The canvas has no size yet, so this call only arranges for the grid and the first frame
        ' to be drawn when the canvas loads.
        DrawPreviewGrid()
        Dim previewButtons As New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim importSvgButton As Button = MakeActionButton("IMPORT SVG", New SolidColorBrush(Color.FromRgb(30, 144, 255)), 120)
        AddHandler importSvgButton.Click, AddressOf ImportSvg
        previewButtons.Children.Add(importSvgButton)
        Dim compactSvgButton As Button = MakeActionButton("AUTO COMPACT", New SolidColorBrush(Color.FromRgb(18, 92, 132)), 135)
        compactSvgButton.Margin = New Thickness(8, 0, 0, 0)
        AddHandler compactSvgButton.Click, AddressOf AutoCompactPreviewParts
        previewButtons.Children.Add(compactSvgButton)

        Dim deleteSvgButton As Button = MakeActionButton("DELETE SELECTED", New SolidColorBrush(Color.FromRgb(150, 46, 46)), 145)
        deleteSvgButton.Margin = New Thickness(8, 0, 0, 0)
        AddHandler deleteSvgButton.Click, AddressOf DeleteSelectedPreviewPart
        previewButtons.Children.Add(deleteSvgButton)

        ' Import, auto compact and reset each rewrite this text.
        txtSvgInfo = New TextBlock With {.Text = "No SVG loaded. Enter cut-area dimensions on the right.", .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(14, 0, 0, 0)}
        previewButtons.Children.Add(txtSvgInfo)
        Grid.SetRow(previewButtons, 2)
        leftGrid.Children.Add(previewButtons)

        Dim rightCard As Border = MakeCard()
        Grid.SetColumn(rightCard, 2)
        main.Children.Add(rightCard)
        Dim rightPanel As New StackPanel()
        rightCard.Child = rightPanel

        rightPanel.Children.Add(New TextBlock With {.Text = "CALCULATION SETTINGS", .Foreground = white, .FontSize = 18, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)})

        Dim currencyPanel As New Grid() With {.Margin = New Thickness(4, 0, 4, 12)}
        currencyPanel.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        currencyPanel.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(150)})
        currencyPanel.Children.Add(New TextBlock With {.Text = "Currency", .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .FontSize = 14})
        ' Items are plain strings, so CurrencyChanged can turn SelectedItem straight into
        ' currencyCode with CStr.
        currencyCombo = CreateStyledComboBox()
        currencyCombo.Items.Add("QAR")
        currencyCombo.Items.Add("USD")
        ' The item is selected before the handler is attached, so CurrencyChanged cannot run
        ' before the price fields and result rows exist.
        currencyCombo.SelectedItem = "QAR"
        AddHandler currencyCombo.SelectionChanged, AddressOf CurrencyChanged
        Grid.SetColumn(currencyCombo, 1)
        currencyPanel.Children.Add(currencyCombo)
        rightPanel.Children.Add(currencyPanel)

        Dim modePanel As New Grid() With {.Margin = New Thickness(0, 0, 0, 14)}
        modePanel.ColumnDefinitions.Add(New ColumnDefinition())
        modePanel.ColumnDefinitions.Add(New ColumnDefinition())
        ' The mode buttons are Borders, not Buttons, so they react to MouseLeftButtonUp. Each one
        ' sets the mode, restyles both borders and recalculates.
        meterButton = MakeModeButton("Meter Rate", "Use price per running meter")
        rollButton = MakeModeButton("Roll Price", "Use total roll price")
        AddHandler meterButton.MouseLeftButtonUp, Sub(sender, e)
                                                       meterMode = True
                                                       UpdateModeVisuals()
                                                       Recalculate()
                                                   End Sub
        AddHandler rollButton.MouseLeftButtonUp, Sub(sender, e)
                                                     meterMode = False
                                                     UpdateModeVisuals()
                                                     Recalculate()
                                                 End Sub
        Grid.SetColumn(meterButton, 0)
        Grid.SetColumn(rollButton, 1)
        modePanel.Children.Add(meterButton)
        modePanel.Children.Add(rollButton)
        rightPanel.Children.Add(modePanel)

        Dim fieldsGrid As New Grid()
        fieldsGrid.ColumnDefinitions.Add(New ColumnDefinition())
        fieldsGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(12)})
        fieldsGrid.ColumnDefinitions.Add(New ColumnDefinition())
        rightPanel.Children.Add(fieldsGrid)

        Dim leftFields As New StackPanel()
        Dim rightFields As New StackPanel()
        Grid.SetColumn(leftFields, 0)
        Grid.SetColumn(rightFields, 2)
        fieldsGrid.Children.Add(leftFields)
        fieldsGrid.Children.Add(rightFields)

        ' Cut-area sizes are in millimetres and roll sizes in metres, and Recalculate divides only
        ' the cut area by 1000.
        txtMaterialWidth = AddField(leftFields, "Cut Area Width", "600", "mm")
        txtMaterialLength = AddField(leftFields, "Cut Area Length", "300", "mm")
        txtRollWidth = AddField(leftFields, "Roll Width", "1.5", "m")
        txtRollLength = AddField(rightFields, "Roll Length", "15", "m")
        ' The unit TextBlock comes back through the ByRef argument into meterRateUnit and
        ' rollPriceUnit, which CurrencyChanged later retitles.
        txtMeterRate = AddCurrencyField(rightFields, "Price per Meter", "25", meterRateUnit)
        txtRollPrice = AddCurrencyField(rightFields, "Roll Price", "320", rollPriceUnit)
        ' An edit to any of the six boxes recalculates and redraws the boundary, except while code
        ' writes the dimensions under suppressDimensionEvents.
        For Each txt As TextBox In {txtMaterialWidth, txtMaterialLength, txtRollWidth, txtRollLength, txtMeterRate, txtRollPrice}
            AddHandler txt.TextChanged, Sub(sender, e)
                                            If Not suppressDimensionEvents Then
                                                Recalculate()
                                            End If
                                        End Sub
        Next

        rightPanel.Children.Add(New Border With {.Height = 1, .Background = New SolidColorBrush(Color.FromRgb(31, 83, 112)), .Margin = New Thickness(0, 14, 0, 14)})
        rightPanel.Children.Add(New TextBlock With {.Text = "CALCULATION RESULTS", .Foreground = white, .FontSize = 18, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 10)})

        txtUsedArea = AddResultRow(rightPanel, "Used Area")
        txtWasteArea = AddResultRow(rightPanel, "Unused Roll Area")
        txtEfficiency = AddResultRow(rightPanel, "Roll Efficiency")

        Dim costBox As New Border With {.Background = panelAlt, .BorderBrush = cyan, .BorderThickness = New Thickness(1.5), .CornerRadius = New CornerRadius(10), .Padding = New Thickness(16), .Margin = New Thickness(0, 14, 0, 0)}
        Dim costStack As New StackPanel()
        costBox.Child = costStack
        costStack.Children.Add(New TextBlock With {.Text = "Estimated Cost", .Foreground = white, .FontWeight = FontWeights.Bold, .FontSize = 18})
        ' Starts with the default currency text; Recalculate replaces it with the cost or with a
        ' width warning.
        txtCost = New TextBlock With {.Text = "0.00 " & currencyCode, .Foreground = cyan, .FontWeight = FontWeights.Bold, .FontSize = 34, .Margin = New Thickness(0, 4, 0, 0)}
        costStack.Children.Add(txtCost)
        txtCostNote = New TextBlock With {.Text = "", .Foreground = muted, .FontSize = 12, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 0)}
        costStack.Children.Add(txtCostNote)
        rightPanel.Children.Add(costBox)

        Dim footer As New Grid With {.Margin = New Thickness(0, 14, 0, 0)}
        footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        Grid.SetRow(footer, 2)
        root.Children.Add(footer)

        Dim note As New TextBlock With {.Text = "Meter Rate = cut length × meter rate. Roll Price = proportional cost of the roll length used. Width must fit inside the roll width.", .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(4, 0, 18, 0)}
        footer.Children.Add(note)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal}
        Dim calcButton As Button = MakeActionButton("CALCULATE", orange, 130)
        ' Recalculate already runs on every edit, so this button only forces a refresh, including
        ' the boundary redraw.
        AddHandler calcButton.Click, Sub(sender, e) Recalculate()
        Dim resetButton As Button = MakeActionButton("RESET", New SolidColorBrush(Color.FromRgb(18, 74, 108)), 100)
        resetButton.Margin = New Thickness(10, 0, 0, 0)
        AddHandler resetButton.Click, AddressOf ResetValues
        buttons.Children.Add(calcButton)
        buttons.Children.Add(resetButton)
        Grid.SetColumn(buttons, 1)
        footer.Children.Add(buttons)

        Return root
    End Function

    Private Function MakeCard() As Border
        Return New Border With {.Background = panelBrush, .BorderBrush = borderBlue, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(10), .Padding = New Thickness(14)}
    End Function

    Private Function MakeModeButton(titleText As String, subText As String) As Border
        Dim b As New Border With {.Background = panelAlt, .BorderBrush = borderBlue, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(8), .Padding = New Thickness(12), .Margin = New Thickness(4), .Cursor = Cursors.Hand}
        Dim s As New StackPanel()
        s.Children.Add(New TextBlock With {.Text = titleText, .Foreground = white, .FontSize = 16, .FontWeight = FontWeights.Bold})
        s.Children.Add(New TextBlock With {.Text = subText, .Foreground = muted, .FontSize = 11, .Margin = New Thickness(0, 3, 0, 0)})
        b.Child = s
        Return b
    End Function

    ''' <summary>
    ''' Highlights the active mode with a thicker cyan border and disables the price box that mode
    ''' ignores. Recalculate still parses the disabled value but leaves it out of the cost. Returns
    ''' at once if called before BuildUi has created the buttons.
    ''' </summary>
    Private Sub UpdateModeVisuals()
        If meterButton Is Nothing Then Return
        meterButton.BorderBrush = If(meterMode, cyan, borderBlue)
        meterButton.BorderThickness = New Thickness(If(meterMode, 2, 1))
        rollButton.BorderBrush = If(Not meterMode, cyan, borderBlue)
        rollButton.BorderThickness = New Thickness(If(Not meterMode, 2, 1))
        If txtMeterRate IsNot Nothing Then txtMeterRate.IsEnabled = meterMode
        If txtRollPrice IsNot Nothing Then txtRollPrice.IsEnabled = Not meterMode
    End Sub

    ''' <summary>
    ''' Adds a label, then a text box with a fixed 46-pixel unit column, and returns the box. Unlike
    ''' AddCurrencyField, its unit text never changes afterwards.
    ''' </summary>
    Private Function AddField(parent As StackPanel, label As String, initial As String, unit As String) As TextBox
        parent.Children.Add(New TextBlock With {.Text = label, .Foreground = muted, .Margin = New Thickness(0, 7, 0, 4)})
        Dim g As New Grid()
        g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(46)})
        Dim box As New TextBox With {.Text = initial, .Height = 36, .Background = New SolidColorBrush(Color.FromRgb(4, 31, 49)), .Foreground = white, .BorderBrush = borderBlue, .BorderThickness = New Thickness(1), .Padding = New Thickness(9, 5, 9, 5), .FontSize = 14, .VerticalContentAlignment = VerticalAlignment.Center}
        g.Children.Add(box)
        Dim u As New TextBlock With {.Text = unit, .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center}
        Grid.SetColumn(u, 1)
        g.Children.Add(u)
        parent.Children.Add(g)
        Return box
    End Function

    ''' <summary>
    ''' Replaces the combo's whole template with one that XamlReader parses at runtime. The popup is
    ''' named PART_Popup, the name ComboBox looks up for its drop-down, and a StackPanel marked
    ''' IsItemsHost receives the items. The toggle is bound two-way to IsDropDownOpen, so pressing
    ''' it opens and closes the list.
    ''' </summary>
    Private Function CreateStyledComboBox() As ComboBox
        Dim combo As New ComboBox()
        combo.Background = New SolidColorBrush(Color.FromRgb(8, 35, 55))
        combo.Foreground = Brushes.White
        combo.BorderBrush = New SolidColorBrush(Color.FromRgb(49, 190, 255))
        combo.BorderThickness = New Thickness(2)
        ' The right padding of 38 leaves room for the arrow the template draws at the right edge.
        combo.Padding = New Thickness(12, 0, 38, 0)
        combo.FontSize = 13
        combo.FontWeight = FontWeights.SemiBold
        combo.Cursor = Cursors.Hand
        combo.VerticalContentAlignment = VerticalAlignment.Center
        combo.MaxDropDownHeight = 230

        Dim comboTemplateXaml As String =
            "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' TargetType='{x:Type ComboBox}'>" &
            "<Grid SnapsToDevicePixels='True'>" &
            "<Border x:Name='Outer' Background='{TemplateBinding Background}' BorderBrush='{TemplateBinding BorderBrush}' BorderThickness='{TemplateBinding BorderThickness}' CornerRadius='10'/>" &
            "<ToggleButton x:Name='DropDownToggle' Focusable='False' ClickMode='Press' Background='Transparent' BorderThickness='0' IsChecked='{Binding IsDropDownOpen, Mode=TwoWay, RelativeSource={RelativeSource TemplatedParent}}'/>" &
            "<ContentPresenter Margin='12,0,38,0' VerticalAlignment='Center' HorizontalAlignment='Left' IsHitTestVisible='False' Content='{TemplateBinding SelectionBoxItem}' ContentTemplate='{TemplateBinding SelectionBoxItemTemplate}' ContentTemplateSelector='{TemplateBinding ItemTemplateSelector}'/>" &
            "<Path x:Name='Arrow' Width='11' Height='7' Margin='0,0,13,0' HorizontalAlignment='Right' VerticalAlignment='Center' Stroke='#48C7FF' StrokeThickness='2.2' StrokeStartLineCap='Round' StrokeEndLineCap='Round' Data='M 0 0 L 5.5 5.5 L 11 0' IsHitTestVisible='False'/>" &
            "<Popup x:Name='PART_Popup' Placement='Bottom' IsOpen='{TemplateBinding IsDropDownOpen}' AllowsTransparency='True' PopupAnimation='Slide' Focusable='False'>" &
            "<Border Margin='0,5,0,0' Padding='4' Background='#081D2E' BorderBrush='#31BEFF' BorderThickness='1.5' CornerRadius='10' MinWidth='{Binding ActualWidth, RelativeSource={RelativeSource TemplatedParent}}'>" &
            "<ScrollViewer MaxHeight='230' VerticalScrollBarVisibility='Auto' CanContentScroll='True'><StackPanel IsItemsHost='True'/></ScrollViewer>" &
            "</Border></Popup>" &
            "</Grid>" &
            "<ControlTemplate.Triggers>" &
            "<Trigger Property='IsMouseOver' Value='True'><Setter TargetName='Outer' Property='BorderBrush' Value='#58D2FF'/><Setter TargetName='Outer' Property='Background' Value='#0B2A42'/></Trigger>" &
            "<Trigger Property='IsKeyboardFocusWithin' Value='True'><Setter TargetName='Outer' Property='BorderBrush' Value='#18A9F7'/></Trigger>" &
            "<Trigger Property='IsEnabled' Value='False'><Setter TargetName='Outer' Property='Opacity' Value='0.55'/></Trigger>" &
            "</ControlTemplate.Triggers></ControlTemplate>"
        ' Parse throws on malformed markup, and because this runs inside BuildUi the window would
        ' then fail to construct.
        combo.Template = CType(System.Windows.Markup.XamlReader.Parse(comboTemplateXaml), ControlTemplate)

        ' When an item is selected it gets a tick and a brighter background, and while highlighted
        ' it gets a darker one. The IsSelected trigger comes last, so it wins when both apply.
        Dim itemStyleXaml As String =
            "<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' TargetType='{x:Type ComboBoxItem}'>" &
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
            "<Grid><ContentPresenter VerticalAlignment='Center'/><TextBlock x:Name='Tick' Text='✓' Foreground='White' FontWeight='Bold' HorizontalAlignment='Right' VerticalAlignment='Center' Visibility='Collapsed'/></Grid>" &
            "</Border>" &
            "<ControlTemplate.Triggers>" &
            "<Trigger Property='IsHighlighted' Value='True'><Setter TargetName='ItemBorder' Property='Background' Value='#123E5B'/></Trigger>" &
            "<Trigger Property='IsSelected' Value='True'><Setter TargetName='ItemBorder' Property='Background' Value='#138FF5'/><Setter TargetName='Tick' Property='Visibility' Value='Visible'/></Trigger>" &
            "</ControlTemplate.Triggers>" &
            "</ControlTemplate></Setter.Value></Setter>" &
            "</Style>"
        combo.ItemContainerStyle = CType(System.Windows.Markup.XamlReader.Parse(itemStyleXaml), Style)

        Return combo
    End Function
    ''' <summary>
    ''' Same layout as AddField, except the unit label shows currencyCode and is handed back to the
    ''' caller so it can be retitled later.
    ''' </summary>
    Private Function AddCurrencyField(parent As StackPanel, label As String, initial As String, ByRef unitLabel As TextBlock) As TextBox
        parent.Children.Add(New TextBlock With {.Text = label, .Foreground = muted, .Margin = New Thickness(0, 7, 0, 4)})
        Dim g As New Grid()
        g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(46)})
        Dim box As New TextBox With {.Text = initial, .Height = 36, .Background = New SolidColorBrush(Color.FromRgb(4, 31, 49)), .Foreground = white, .BorderBrush = borderBlue, .BorderThickness = New Thickness(1), .Padding = New Thickness(9, 5, 9, 5), .FontSize = 14, .VerticalContentAlignment = VerticalAlignment.Center}
        g.Children.Add(box)
        unitLabel = New TextBlock With {.Text = currencyCode, .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center}
        Grid.SetColumn(unitLabel, 1)
        g.Children.Add(unitLabel)
        parent.Children.Add(g)
        Return box
    End Function

    ''' <summary>
    ''' Updates the code and both unit labels, then recalculates with redrawBoundary False, because
    ''' only the text of the cost and the note changes. A null selection returns early and keeps the
    ''' previous code.
    ''' </summary>
    Private Sub CurrencyChanged(sender As Object, e As SelectionChangedEventArgs)
        If currencyCombo Is Nothing OrElse currencyCombo.SelectedItem Is Nothing Then Return
        currencyCode = CStr(currencyCombo.SelectedItem)

        If meterRateUnit IsNot Nothing Then meterRateUnit.Text = currencyCode
        If rollPriceUnit IsNot Nothing Then rollPriceUnit.Text = currencyCode

        Recalculate(False)
    End Sub

    ''' <summary>
    ''' Adds a label with a right-aligned value box and returns the value box, which Recalculate
    ''' overwrites.
    ''' </summary>
    Private Function AddResultRow(parent As StackPanel, label As String) As TextBlock
        Dim g As New Grid With {.Margin = New Thickness(0, 4, 0, 4)}
        g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        g.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(150)})
        g.Children.Add(New TextBlock With {.Text = label, .Foreground = muted, .VerticalAlignment = VerticalAlignment.Center})
        Dim value As New TextBlock With {.Text = "0", .Foreground = white, .Background = New SolidColorBrush(Color.FromRgb(4, 31, 49)), .Padding = New Thickness(8, 6, 8, 6), .TextAlignment = TextAlignment.Right}
        Grid.SetColumn(value, 1)
        g.Children.Add(value)
        parent.Children.Add(g)
        Return value
    End Function

    Private Function MakeActionButton(text As String, brush As Brush, buttonWidth As Double) As Button
        Return New Button With {.Content = text, .Width = buttonWidth, .Height = 42, .Background = brush, .Foreground = white, .BorderBrush = cyan, .BorderThickness = New Thickness(1), .FontWeight = FontWeights.Bold, .Cursor = Cursors.Hand}
    End Function

    ''' <summary>
    ''' Clears the canvas and registers a Loaded handler that draws light grid lines every 40 pixels
    ''' once the canvas has a size, followed by the first cut-area frame. If Loaded fires again, the
    ''' handler finds children already present and does nothing, so grid lines are never duplicated.
    ''' The grid is sized at load and is not redrawn on resize.
    ''' </summary>
    Private Sub DrawPreviewGrid()
        If previewCanvas Is Nothing Then Return
        previewCanvas.Children.Clear()

        AddHandler previewCanvas.Loaded, Sub(sender, e)
                                             If previewCanvas.Children.Count > 0 Then
                                                 Return
                                             End If

                                             ' At least 100 pixels each way, in case the canvas
                                             ' loads before it has been measured.
                                             Dim gridWidth As Double = Math.Max(100, previewCanvas.ActualWidth)
                                             Dim gridHeight As Double = Math.Max(100, previewCanvas.ActualHeight)

                                             ' With a width of 820, x takes 0, 40, … 800, which
                                             ' gives 21 vertical lines.
                                             For x As Double = 0 To gridWidth Step 40
                                                 previewCanvas.Children.Add(New System.Windows.Shapes.Line With {
                                                     .X1 = x, .Y1 = 0, .X2 = x, .Y2 = gridHeight, .Stroke = New SolidColorBrush(Color.FromRgb(230, 236, 241)), .StrokeThickness = 1})
                                             Next

                                             For y As Double = 0 To gridHeight Step 40
                                                 previewCanvas.Children.Add(New System.Windows.Shapes.Line With {
                                                     .X1 = 0, .Y1 = y, .X2 = gridWidth, .Y2 = y, .Stroke = New SolidColorBrush(Color.FromRgb(230, 236, 241)), .StrokeThickness = 1})
                                             Next

                                             DrawCutAreaPreview()
                                         End Sub
    End Sub

    ''' <summary>
    ''' Replaces the tagged part paths with new ones built from loadedSvg, all scaled together so
    ''' the whole layout fits the canvas with 60 pixels spare on each side and is centred. Each part
    ''' keeps its own geometry transform, is then scaled from SVG units to pixels and shifted. Its
    ''' Canvas Left/Top start at 0 and afterwards hold only the drag offset. It draws nothing when
    ''' no SVG is loaded, the canvas is unmeasured or the scale is not a positive finite number.
    ''' </summary>
    Private Sub DrawLoadedSvgPreview()
        If previewCanvas Is Nothing Then Return

        ' ToList takes a snapshot, because removing from Children while enumerating the lazy query
        ' would fail.
        For Each pathElement As Path In GetPreviewSvgPaths().ToList()
            previewCanvas.Children.Remove(pathElement)
        Next

        If loadedSvg Is Nothing OrElse loadedSvg.Parts Is Nothing OrElse loadedSvg.Parts.Count = 0 Then Return
        If previewCanvas.ActualWidth <= 1 OrElse previewCanvas.ActualHeight <= 1 Then Return

        ' UnitScaleMm converts SVG units to millimetres, and the floor keeps the factor positive.
        Dim unitScale As Double = Math.Max(0.0000001, loadedSvg.UnitScaleMm)

        ' Only non-null parts with non-empty geometry bounds set the layout extent; the drawing
        ' loop below skips the same null parts.
        Dim validBounds = loadedSvg.Parts _
            .Where(Function(part) part IsNot Nothing AndAlso part.Geometry IsNot Nothing) _
            .Select(Function(part) part.Geometry.Bounds) _
            .Where(Function(b) Not b.IsEmpty) _
            .ToList()
        If validBounds.Count = 0 Then Return

        ' Layout extent in millimetres: the SVG-unit bounds multiplied by unitScale.
        Dim minXMm As Double = validBounds.Min(Function(b) b.Left) * unitScale
        Dim minYMm As Double = validBounds.Min(Function(b) b.Top) * unitScale
        Dim maxXMm As Double = validBounds.Max(Function(b) b.Right) * unitScale
        Dim maxYMm As Double = validBounds.Max(Function(b) b.Bottom) * unitScale

        ' A floor of 0.001 mm keeps a layout that is flat in one direction from dividing by zero.
        Dim layoutWidthMm As Double = Math.Max(0.001, maxXMm - minXMm)
        Dim layoutHeightMm As Double = Math.Max(0.001, maxYMm - minYMm)

        ' Example: a canvas of 800 × 600 and a layout of 400 × 200 mm leave room of 680 × 480. The
        ' scale is min(1.7, 2.4) = 1.7 px/mm, so the drawing is 680 × 340 and lands at offset 60,
        ' 130.
        Dim maxDrawWidth As Double = Math.Max(50, previewCanvas.ActualWidth - 120)
        Dim maxDrawHeight As Double = Math.Max(50, previewCanvas.ActualHeight - 120)
        Dim scale As Double = Math.Min(maxDrawWidth / layoutWidthMm, maxDrawHeight / layoutHeightMm)
        If Double.IsNaN(scale) OrElse Double.IsInfinity(scale) OrElse scale <= 0 Then Return

        previewScalePxPerMm = scale
        Dim drawWidth As Double = layoutWidthMm * scale
        Dim drawHeight As Double = layoutHeightMm * scale
        Dim offsetX As Double = (previewCanvas.ActualWidth - drawWidth) / 2.0
        Dim offsetY As Double = (previewCanvas.ActualHeight - drawHeight) / 2.0

        ' Pixels per SVG unit: millimetres per unit times pixels per millimetre.
        Dim mmToPreviewPx As Double = unitScale * scale
        selectedPreviewPart = Nothing
        draggingPreviewPart = Nothing

        For Each part In loadedSvg.Parts
            If part Is Nothing OrElse part.Geometry Is Nothing Then
                Continue For
            End If

            ' A modifiable copy is used, so setting its Transform leaves the document's geometry
            ' untouched for later redraws.
            Dim partGeometry As Geometry = part.Geometry.CloneCurrentValue()
            Dim group As New TransformGroup()

            If partGeometry.Transform IsNot Nothing AndAlso partGeometry.Transform IsNot Transform.Identity Then
                group.Children.Add(partGeometry.Transform.CloneCurrentValue())
            End If

            ' The order matters: first the part's own transform, then the unit-to-pixel scale,
            ' then the shift that places the layout's top-left at the centred offset.
            group.Children.Add(New ScaleTransform(mmToPreviewPx, mmToPreviewPx))
            ' minXMm × scale is the layout's left edge in pixels after scaling, so subtracting it
            ' and adding offsetX moves that edge to offsetX, and likewise for the top.
            group.Children.Add(New TranslateTransform(offsetX - minXMm * scale, offsetY - minYMm * scale))
            partGeometry.Transform = group

            Dim previewPath As New Path() With {.Data = partGeometry}
            previewPath.Stroke = New SolidColorBrush(Color.FromRgb(55, 66, 76))
            previewPath.StrokeThickness = 1.15
            previewPath.Fill = New SolidColorBrush(Color.FromArgb(22, 60, 72, 82))
            previewPath.SnapsToDevicePixels = True
            previewPath.IsHitTestVisible = True
            previewPath.Cursor = Cursors.SizeAll
            ' GetPreviewSvgPaths uses this tag to tell parts from grid lines and boundaries, so
            ' the two strings must match.
            previewPath.Tag = "PPF_COST_SVG_PREVIEW"

            Canvas.SetLeft(previewPath, 0)
            Canvas.SetTop(previewPath, 0)
            AddHandler previewPath.MouseLeftButtonDown, AddressOf PreviewPart_MouseLeftButtonDown
            AddHandler previewPath.MouseMove, AddressOf PreviewPart_MouseMove
            AddHandler previewPath.MouseLeftButtonUp, AddressOf PreviewPart_MouseLeftButtonUp
            previewCanvas.Children.Add(previewPath)
            ' Z-index 100 is the resting level; selection raises a part to 500, and the boundary
            ' sits above everything at 1000.
            Panel.SetZIndex(previewPath, 100)
        Next

        ' Keep the project dimensions synchronized from the actual path geometry.
        UpdateLayoutDimensionsFromPreview()
    End Sub
    ''' <summary>
    ''' Lazy query over the canvas children that is re-evaluated on every enumeration, so callers
    ''' that remove paths take a ToList snapshot first. It yields nothing when the canvas does not
    ''' exist yet.
    ''' </summary>
    Private Function GetPreviewSvgPaths() As IEnumerable(Of Path)
        If previewCanvas Is Nothing Then Return Enumerable.Empty(Of Path)()
        Return previewCanvas.Children.OfType(Of Path)().Where(Function(x) TypeOf x.Tag Is String AndAlso DirectCast(x.Tag, String) = "PPF_COST_SVG_PREVIEW")
    End Function

    ''' <summary>
    ''' Selects the part, records where the drag starts and captures the mouse, so move and up
    ''' events keep reaching this path even when a fast drag leaves it. Marking the event handled
    ''' stops it from bubbling to the canvas.
    ''' </summary>
    Private Sub PreviewPart_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim item As Path = TryCast(sender, Path)
        If item Is Nothing OrElse previewCanvas Is Nothing Then Return

        SelectPreviewPart(item)
        draggingPreviewPart = item
        dragStartMouse = e.GetPosition(previewCanvas)
        ' Canvas.GetLeft returns NaN when Left was never set, and that is read here as 0.
        dragStartLeft = If(Double.IsNaN(Canvas.GetLeft(item)), 0, Canvas.GetLeft(item))
        dragStartTop = If(Double.IsNaN(Canvas.GetTop(item)), 0, Canvas.GetTop(item))
        item.Stroke = cyan
        item.StrokeThickness = 1.8
        Panel.SetZIndex(item, 500)
        item.CaptureMouse()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moves without a pressed left button are ignored, so stale drag state cannot move the part.
    ''' During the drag only the boundary follows; the dimension boxes and the cost update once, on
    ''' release.
    ''' </summary>
    Private Sub PreviewPart_MouseMove(sender As Object, e As MouseEventArgs)
        If draggingPreviewPart Is Nothing OrElse previewCanvas Is Nothing OrElse e.LeftButton <> MouseButtonState.Pressed Then Return

        Dim posInPreview As Point = e.GetPosition(previewCanvas)
        ' Example: press at (100, 50) with Left 0 and Top 0, then move to (130, 45); Left becomes
        ' 30 and Top becomes −5.
        Canvas.SetLeft(draggingPreviewPart, dragStartLeft + (posInPreview.X - dragStartMouse.X))
        Canvas.SetTop(draggingPreviewPart, dragStartTop + (posInPreview.Y - dragStartMouse.Y))
        UpdateCutAreaBoundaryFromPreviewOnly()
    End Sub

    ''' <summary>
    ''' An up event on a path other than the pressed one is ignored. After capture is released the
    ''' part returns to the selected or resting style, and the new layout bounds are written into
    ''' the dimension boxes and priced.
    ''' </summary>
    Private Sub PreviewPart_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim item As Path = TryCast(sender, Path)
        If item Is Nothing OrElse draggingPreviewPart IsNot item Then Return

        item.ReleaseMouseCapture()
        If item Is selectedPreviewPart Then
            item.Stroke = cyan
            item.StrokeThickness = 2.0
            Panel.SetZIndex(item, 500)
        Else
            item.Stroke = New SolidColorBrush(Color.FromRgb(55, 66, 76))
            item.StrokeThickness = 1.15
            Panel.SetZIndex(item, 100)
        End If
        draggingPreviewPart = Nothing
        UpdateLayoutDimensionsFromPreview()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' If a different part was selected before, it gets its resting style back; then the new part
    ''' is styled. Passing Nothing only clears the highlight.
    ''' </summary>
    Private Sub SelectPreviewPart(p As Path)
        If selectedPreviewPart IsNot Nothing AndAlso selectedPreviewPart IsNot p Then
            selectedPreviewPart.Stroke = New SolidColorBrush(Color.FromRgb(55, 66, 76))
            selectedPreviewPart.StrokeThickness = 1.15
            Panel.SetZIndex(selectedPreviewPart, 100)
        End If

        selectedPreviewPart = p
        If selectedPreviewPart IsNot Nothing Then
            selectedPreviewPart.Stroke = cyan
            selectedPreviewPart.StrokeThickness = 2.0
            Panel.SetZIndex(selectedPreviewPart, 500)
        End If
    End Sub

    Private Sub DeleteSelectedPreviewPart(sender As Object, e As RoutedEventArgs)
        DeleteSelectedPreviewPartCore()
    End Sub

    ''' <summary>
    ''' The button and the Delete key share this method. With nothing selected it only shows a
    ''' message.
    ''' </summary>
    Private Sub DeleteSelectedPreviewPartCore()
        If selectedPreviewPart Is Nothing OrElse previewCanvas Is Nothing Then
            MessageBox.Show("Select an SVG part first.", "PPF Cost Calculator", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' Capture is released first so the removed path cannot keep the mouse, and any error from
        ' the release is ignored because the path is removed next.
        If draggingPreviewPart Is selectedPreviewPart Then
            Try
                draggingPreviewPart.ReleaseMouseCapture()
            Catch
            End Try
            draggingPreviewPart = Nothing
        End If

        previewCanvas.Children.Remove(selectedPreviewPart)
        selectedPreviewPart = Nothing

        ' If parts remain, their bounds give the new dimensions and the new boundary.
        If GetPreviewSvgPaths().Any() Then
            UpdateLayoutDimensionsFromPreview()
            Return
        End If

        ' When the last SVG part is removed, return to manual mode and remove the old boundary.
        For Each r As Rectangle In previewCanvas.Children.OfType(Of Rectangle)().Where(Function(x) TypeOf x.Tag Is String AndAlso DirectCast(x.Tag, String) = "PPF_COST_CUT_AREA").ToList()
            previewCanvas.Children.Remove(r)
        Next
        ' Zero dimensions price as 0.00. The suppression keeps each box write from recalculating,
        ' and Recalculate(False) skips DrawCutAreaPreview, which would return on a zero size
        ' anyway.
        suppressDimensionEvents = True
        Try
            txtMaterialWidth.Text = "0"
            txtMaterialLength.Text = "0"
        Finally
            suppressDimensionEvents = False
        End Try
        Recalculate(False)
    End Sub

    ''' <summary>
    ''' A Delete pressed inside a text box edits the text instead of deleting the selected part;
    ''' other keys pass through untouched.
    ''' </summary>
    Private Sub PpfCostCalculatorWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If TypeOf e.OriginalSource Is TextBox Then Return
        If e.Key = Key.Delete Then
            DeleteSelectedPreviewPartCore()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Union, in canvas pixels, of each part's geometry bounds shifted by its Canvas Left/Top.
    ''' Data.Bounds already includes the scale and shift set in DrawLoadedSvgPreview, but not the
    ''' stroke width. Returns Rect.Empty when no part has bounds.
    ''' </summary>
    Private Function GetPreviewLayoutBounds() As Rect
        Dim b As Rect = Rect.Empty
        For Each item In GetPreviewSvgPaths()
            If item.Data Is Nothing Then Continue For
            Dim r As Rect = item.Data.Bounds
            If r.IsEmpty Then Continue For
            Dim partLeft As Double = If(Double.IsNaN(Canvas.GetLeft(item)), 0, Canvas.GetLeft(item))
            Dim partTop As Double = If(Double.IsNaN(Canvas.GetTop(item)), 0, Canvas.GetTop(item))
            Dim moved As New Rect(r.X + partLeft, r.Y + partTop, r.Width, r.Height)
            ' The first rectangle seeds the union, and because Rect is a structure, Union changes
            ' b in place.
            If b.IsEmpty Then
                b = moved
            Else
                b.Union(moved)
            End If
        Next
        Return b
    End Function

    ''' <summary>
    ''' Converts the pixel bounds to millimetres with previewScalePxPerMm, writes them into the
    ''' boxes, prices them and redraws the boundary. Example: bounds of 680 × 340 px at 1.7 px/mm
    ''' give 400 and 200 mm. Nothing happens without an import or when no parts are on the canvas.
    ''' </summary>
    Private Sub UpdateLayoutDimensionsFromPreview()
        If loadedSvg Is Nothing OrElse previewScalePxPerMm <= 0 Then Return
        Dim b As Rect = GetPreviewLayoutBounds()
        If b.IsEmpty Then Return

        ' A floor of 0.1 mm, and at most two decimals in invariant format, so ParseNumber reads
        ' the value back on its first try.
        Dim w As Double = Math.Max(0.1, b.Width / previewScalePxPerMm)
        Dim h As Double = Math.Max(0.1, b.Height / previewScalePxPerMm)
        suppressDimensionEvents = True
        Try
            txtMaterialWidth.Text = w.ToString("0.##", CultureInfo.InvariantCulture)
            txtMaterialLength.Text = h.ToString("0.##", CultureInfo.InvariantCulture)
        Finally
            suppressDimensionEvents = False
        End Try
        ' False, because the boundary drawn next follows the parts rather than the typed size.
        Recalculate(False)
        UpdateCutAreaBoundaryFromPreviewOnly()
    End Sub

    ''' <summary>
    ''' Replaces any tagged boundary with one drawn 3 pixels outside the parts' current bounds. It
    ''' touches neither the boxes nor the cost, which is why it can run on every drag move.
    ''' IsHitTestVisible False stops this top-most rectangle from catching clicks meant for the
    ''' parts beneath it.
    ''' </summary>
    Private Sub UpdateCutAreaBoundaryFromPreviewOnly()
        If previewCanvas Is Nothing Then Return

        For Each old In previewCanvas.Children.OfType(Of Rectangle)().Where(Function(x) TypeOf x.Tag Is String AndAlso DirectCast(x.Tag, String) = "PPF_COST_CUT_AREA").ToList()
            previewCanvas.Children.Remove(old)
        Next

        Dim b As Rect = GetPreviewLayoutBounds()
        If b.IsEmpty Then Return

        ' Example: bounds of 680 × 340 at (60, 130) give a 686 × 346 rectangle at (57, 127).
        Dim pad As Double = 3.0
        Dim boundary As New Rectangle() With {
            .Width = Math.Max(1, b.Width + pad * 2),
            .Height = Math.Max(1, b.Height + pad * 2),
            .Stroke = New SolidColorBrush(Color.FromRgb(60, 72, 82)),
            .StrokeThickness = 2,
            .Fill = Brushes.Transparent,
            .IsHitTestVisible = False,
            .Tag = "PPF_COST_CUT_AREA"
        }
        Canvas.SetLeft(boundary, b.Left - pad)
        Canvas.SetTop(boundary, b.Top - pad)
        previewCanvas.Children.Add(boundary)
        Panel.SetZIndex(boundary, 1000)
    End Sub

    ''' <summary>
    ''' Repacks the parts in shelves: tallest first, left to right from (40, 40) with 8-pixel gaps,
    ''' starting a new row when a part would pass maxWidth. The first part of a row is placed even
    ''' when it is wider than the row, because wrapping needs x &gt; 40. Parts move only through
    ''' Canvas Left/Top, and rows keep stacking downward with no height limit.
    ''' </summary>
    Private Sub AutoCompactPreviewParts(sender As Object, e As RoutedEventArgs)
        Dim paths = GetPreviewSvgPaths().ToList()
        If paths.Count = 0 Then
            MessageBox.Show("Import an SVG first.", "PPF Cost Calculator", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim gap As Double = 8.0
        ' The row limit leaves 80 pixels of the canvas width unused, with at least 240 pixels for
        ' a row.
        Dim maxWidth As Double = Math.Max(240, previewCanvas.ActualWidth - 80)
        Dim ordered = paths.OrderByDescending(Function(p) p.Data.Bounds.Height).ToList()
        Dim x As Double = 40
        Dim y As Double = 40
        Dim rowHeight As Double = 0

        For Each p As Path In ordered
            Dim b As Rect = p.Data.Bounds
            ' Example: with maxWidth 500 and widths 300, 150 and 120, x goes 40 → 348 → 506. The
            ' third part would end at 626, so it wraps to x 40 and y 40 + tallest + 8.
            If x > 40 AndAlso x + b.Width > maxWidth Then
                x = 40
                y += rowHeight + gap
                rowHeight = 0
            End If
            ' The bounds already include the part's draw transform, so subtracting b.Left puts its
            ' left edge exactly at x, whatever offset it had before.
            Canvas.SetLeft(p, x - b.Left)
            Canvas.SetTop(p, y - b.Top)
            x += b.Width + gap
            rowHeight = Math.Max(rowHeight, b.Height)
        Next
        UpdateLayoutDimensionsFromPreview()
        ' The count is the number of imported parts, read from loadedSvg rather than from the
        ' canvas.
        txtSvgInfo.Text = If(loadedSvg Is Nothing, "Layout compacted.", $"{loadedSvg.Parts.Count} vector part(s) • compacted layout • drag any part to fine-tune")
    End Sub

    ''' <summary>
    ''' With parts on the canvas, the boundary follows them. Otherwise a frame for the typed size is
    ''' scaled to fit the canvas with 50 pixels spare on each side and centred. Returns early while
    ''' the canvas is still unmeasured.
    ''' </summary>
    Private Sub DrawCutAreaPreview()
        If previewCanvas Is Nothing OrElse previewCanvas.ActualWidth <= 1 OrElse previewCanvas.ActualHeight <= 1 Then Return

        If loadedSvg IsNot Nothing AndAlso GetPreviewSvgPaths().Any() Then
            UpdateCutAreaBoundaryFromPreviewOnly()
            Return
        End If

        ' Null-conditional reads allow calls before the boxes exist; 600 × 300 is used then, and
        ' for unparsable text.
        Dim w As Double = ParseNumber(txtMaterialWidth?.Text, 600)
        Dim h As Double = ParseNumber(txtMaterialLength?.Text, 300)
        If w <= 0 OrElse h <= 0 Then Return

        For Each old In previewCanvas.Children.OfType(Of Rectangle)().Where(Function(x) TypeOf x.Tag Is String AndAlso DirectCast(x.Tag, String) = "PPF_COST_CUT_AREA").ToList()
            previewCanvas.Children.Remove(old)
        Next

        Dim maxW As Double = previewCanvas.ActualWidth - 100
        Dim maxH As Double = previewCanvas.ActualHeight - 100
        ' Example: a canvas of 800 × 600 and a size of 600 × 300 mm leave room of 700 × 500. The
        ' scale is min(1.167, 1.667) ≈ 1.167, so the frame is 700 × 350 at (50, 125). Math.Max(…,
        ' 1) caps the scale for sizes under 1 mm.
        Dim scale As Double = Math.Min(maxW / Math.Max(w, 1), maxH / Math.Max(h, 1))
        Dim dw As Double = w * scale
        Dim dh As Double = h * scale
        Dim frame As New Rectangle() With {
            .Width = dw,
            .Height = dh,
            .Stroke = New SolidColorBrush(Color.FromRgb(60, 72, 82)),
            .StrokeThickness = 2,
            .Fill = Brushes.Transparent,
            .IsHitTestVisible = False,
            .Tag = "PPF_COST_CUT_AREA"
        }
        Canvas.SetLeft(frame, (previewCanvas.ActualWidth - dw) / 2)
        Canvas.SetTop(frame, (previewCanvas.ActualHeight - dh) / 2)
        previewCanvas.Children.Add(frame)
        Panel.SetZIndex(frame, 1000)
    End Sub

    ''' <summary>
    ''' Reads all six boxes, counting unreadable or negative input as 0, and fills the area rows and
    ''' the cost. With the defaults, 600 × 300 mm on a 1.5 × 15 m roll gives 0.18 m² used, 22.32 m²
    ''' unused and 0.8 % efficiency. Meter mode then costs 0.3 × 25 = 7.50, and roll mode 320 × 0.3
    ''' / 15 = 6.40.
    ''' </summary>
    Private Sub Recalculate(Optional redrawBoundary As Boolean = True)
        ' Guards against calls made before BuildUi has created the boxes.
        If txtMaterialWidth Is Nothing Then Return

        Dim matW As Double = ParseNumber(txtMaterialWidth.Text, 0)
        Dim matH As Double = ParseNumber(txtMaterialLength.Text, 0)
        Dim rollW As Double = ParseNumber(txtRollWidth.Text, 0)
        Dim rollH As Double = ParseNumber(txtRollLength.Text, 0)
        Dim meterRate As Double = ParseNumber(txtMeterRate.Text, 0)
        Dim rollPrice As Double = ParseNumber(txtRollPrice.Text, 0)

        Dim matWM As Double = matW / 1000.0
        Dim matHM As Double = matH / 1000.0
        Dim usedArea As Double = Math.Max(0, matWM * matHM)
        Dim rollArea As Double = Math.Max(0, rollW * rollH)
        Dim wasteArea As Double = Math.Max(0, rollArea - usedArea)
        ' Capped at 100 % when the cut is larger than the roll area, and 0 when the roll area is
        ' 0.
        Dim efficiency As Double = If(rollArea > 0, Math.Min(100, usedArea / rollArea * 100), 0)

        txtUsedArea.Text = usedArea.ToString("0.###", CultureInfo.InvariantCulture) & " m²"
        txtWasteArea.Text = wasteArea.ToString("0.###", CultureInfo.InvariantCulture) & " m²"
        txtEfficiency.Text = efficiency.ToString("0.0", CultureInfo.InvariantCulture) & " %"

        ' A roll width of 0 counts as fitting. The 0.00001 m slack (0.01 mm) lets a cut equal to
        ' the roll width pass despite rounding. Only the width is checked; the cut's length
        ' becomes running meters whatever the roll length.
        Dim widthFits As Boolean = (rollW <= 0 OrElse matWM <= rollW + 0.00001)
        Dim runningMeters As Double = matHM
        Dim cost As Double
        If meterMode Then
            cost = runningMeters * meterRate
            txtCostNote.Text = $"{runningMeters:0.###} running m × {meterRate:0.##} {currencyCode}/m"
        Else
            ' Roll mode charges the used share of the roll length, and a roll length of 0 gives a
            ' cost of 0 instead of a division by zero.
            cost = If(rollH > 0, rollPrice * (runningMeters / rollH), 0)
            txtCostNote.Text = $"{runningMeters:0.###} m of a {rollH:0.###} m roll @ {rollPrice:0.##} {currencyCode}"
        End If

        ' An over-wide cut replaces both the cost and its note with a warning, in either mode.
        If Not widthFits Then
            txtCost.Text = "WIDTH TOO LARGE"
            txtCost.Foreground = orange
            txtCostNote.Text = $"Cut area width {matWM:0.###} m is wider than roll width {rollW:0.###} m."
        Else
            txtCost.Text = cost.ToString("0.00", CultureInfo.InvariantCulture) & " " & currencyCode
            txtCost.Foreground = cyan
        End If

        ' Callers that draw the boundary themselves pass False.
        If redrawBoundary Then DrawCutAreaPreview()
    End Sub

    ''' <summary>
    ''' Restores the default values and removes the imported parts. Each text assignment fires
    ''' TextChanged and runs its own Recalculate. The final Recalculate draws the manual frame,
    ''' because loadedSvg is cleared by then. The currency selection is left unchanged.
    ''' </summary>
    Private Sub ResetValues(sender As Object, e As RoutedEventArgs)
        meterMode = True
        txtMaterialWidth.Text = "600"
        txtMaterialLength.Text = "300"
        txtRollWidth.Text = "1.5"
        txtRollLength.Text = "15"
        txtMeterRate.Text = "25"
        txtRollPrice.Text = "320"
        loadedSvg = Nothing
        For Each pathElement In GetPreviewSvgPaths().ToList()
            previewCanvas.Children.Remove(pathElement)
        Next
        ' The removed parts can no longer be selected or dragged.
        selectedPreviewPart = Nothing
        draggingPreviewPart = Nothing
        txtSvgInfo.Text = "No SVG loaded. Enter cut-area dimensions on the right."
        UpdateModeVisuals()
        Recalculate()
    End Sub

    ''' <summary>
    ''' Loads the chosen file and rejects it unless it reports a positive size in millimetres. That
    ''' size goes into the boxes until DrawLoadedSvgPreview replaces it with the drawn parts'
    ''' bounds. Any exception from loading or drawing ends in a warning, clears loadedSvg and
    ''' redraws the frame from the current boxes.
    ''' </summary>
    Private Sub ImportSvg(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {.Title = "Import SVG for PPF Cost Calculator", .Filter = "SVG files (*.svg)|*.svg", .Multiselect = False}
        ' ShowDialog returns a nullable Boolean, so anything but True, including Nothing, counts
        ' as cancelled.
        If dialog.ShowDialog() <> True Then Return

        Try
            Dim svg = SvgDocumentData.Load(dialog.FileName)
            If svg Is Nothing OrElse svg.WidthMm <= 0 OrElse svg.HeightMm <= 0 Then
                Throw New IO.InvalidDataException("SVG physical width/height could not be detected. Enter cut-area dimensions manually.")
            End If

            loadedSvg = svg
            ' Suppressed so the two writes do not each draw a manual frame for the document size.
            suppressDimensionEvents = True
            Try
                txtMaterialWidth.Text = svg.WidthMm.ToString("0.##", CultureInfo.InvariantCulture)
                txtMaterialLength.Text = svg.HeightMm.ToString("0.##", CultureInfo.InvariantCulture)
            Finally
                suppressDimensionEvents = False
            End Try
            txtSvgInfo.Text = $"{IO.Path.GetFileName(dialog.FileName)} • {svg.WidthMm:0.##} × {svg.HeightMm:0.##} mm • {svg.Parts.Count} vector part(s) • drag parts to reduce cost"
            DrawLoadedSvgPreview()
            ' This repeats the update DrawLoadedSvgPreview already ends with; if no parts were
            ' drawn, it returns at once.
            UpdateLayoutDimensionsFromPreview()
        Catch ex As Exception
            loadedSvg = Nothing
            MessageBox.Show(ex.Message, "PPF Cost Calculator - SVG Import", MessageBoxButton.OK, MessageBoxImage.Warning)
            DrawCutAreaPreview()
        End Try
    End Sub

    ''' <summary>
    ''' The invariant format is tried first, then the user's culture, so "1.5" always reads as 1.5
    ''' and "1,5" also works where a comma is the decimal separator. Negative results become 0, and
    ''' null, empty or unreadable text gives the fallback.
    ''' </summary>
    Private Shared Function ParseNumber(text As String, fallback As Double) As Double
        Dim value As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return Math.Max(0, value)
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value) Then Return Math.Max(0, value)
        Return fallback
    End Function

    ''' <summary>
    ''' Converts an SVG length such as "2in" or "10 cm" to millimetres, taking a bare number as
    ''' millimetres. Unknown units and unparsable numbers give 0. The pattern admits loose strings
    ''' such as "1-2", which TryParse then rejects.
    ''' </summary>
    Private Shared Function ParseSvgLengthMm(value As String) As Double
        If String.IsNullOrWhiteSpace(value) Then Return 0

        Dim m As Match = Regex.Match(value.Trim(), "^([0-9.+\-eE]+)\s*(mm|cm|in|px|pt)?$", RegexOptions.IgnoreCase)
        If Not m.Success Then Return 0

        Dim n As Double
        If Not Double.TryParse(m.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return 0

        ' Conversions use 25.4 mm per inch, with 72 pt and 96 px to the inch, so 10cm is 100, 36pt
        ' is 12.7 and 48px is 12.7.
        Select Case m.Groups(2).Value.ToLowerInvariant()
            Case "mm", "" : Return n
            Case "cm" : Return n * 10.0
            Case "in" : Return n * 25.4
            Case "pt" : Return n * 25.4 / 72.0
            Case "px" : Return n * 25.4 / 96.0
            Case Else : Return 0
        End Select
    End Function

End Class
