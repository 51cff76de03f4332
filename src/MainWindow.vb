' Builds the main window's whole visual tree in code and returns it. The root is a two-column
' grid: a fixed-width sidebar on the left, and the nesting tool's content on the right. The
' sidebar holds a logo or title, the tool navigation, an advertisement card and a website button.
' The content area stacks a header with status and a progress card, a toolbar of inputs and
' actions, side-by-side source and nesting canvases with zoom bars, and a parts list. Controls
' kept in class fields are configured, placed and given event handlers here. The finished content
' is moved into moduleHost and also kept in nestingView.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Holds the nesting tool's content grid after BuildUi builds it, so the element stays
    ''' referenced by the window whatever moduleHost later displays.
    ''' </summary>
    Private nestingView As UIElement

    ''' <summary>
    ''' Meant to run once: the field controls it places would already have a parent on a second
    ''' call, and WPF throws when an element with a parent is added to another panel; AddHandler
    ''' would also attach duplicate handlers.
    ''' </summary>
    Private Function BuildUi() As UIElement
        Dim root As New Grid()
        ' The sidebar column is fixed at 245 and the star column takes the rest, so a window 1245
        ' wide leaves 1000 for content.
        root.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(245)})
        root.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim sidebar As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(7, 23, 38)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(22, 55, 82)),
            .BorderThickness = New Thickness(0, 0, 1, 0)
        }
        Grid.SetColumn(sidebar, 0)

        Dim sidebarInner As New StackPanel() With {.Margin = New Thickness(18, 14, 18, 8)}
        ' With LastChildFill, the last child added (sidebarInner) fills whatever height the
        ' bottom-docked footer leaves, which is why the footer is added to the dock before
        ' sidebarInner.
        Dim sidebarDock As New DockPanel() With {.LastChildFill = True}
        sidebar.Child = sidebarDock

        Dim sidebarFooter As New StackPanel() With {.Margin = New Thickness(16, 0, 16, 20)}
        DockPanel.SetDock(sidebarFooter, Dock.Bottom)
        ' The card has a fixed 180 height, and ClipToBounds cuts the UniformToFill image, which
        ' overflows in one direction, at the card's rectangular bounds.
        sidebarAdCard.Height = 180
        sidebarAdCard.Margin = New Thickness(0, 6, 0, 10)
        sidebarAdCard.Background = New SolidColorBrush(Color.FromRgb(9, 28, 44))
        sidebarAdCard.BorderBrush = New SolidColorBrush(Color.FromRgb(31, 102, 145))
        sidebarAdCard.BorderThickness = New Thickness(1)
        sidebarAdCard.CornerRadius = New CornerRadius(8)
        sidebarAdCard.ClipToBounds = True
        sidebarAdCard.Cursor = Cursors.Hand
        sidebarAdCard.ToolTip = "Advertisement"
        AddHandler sidebarAdCard.MouseLeftButtonUp, AddressOf SidebarAdCard_Click

        Dim sidebarAdHost As New Grid()
        sidebarAdCard.Child = sidebarAdHost
        ' The image and the placeholder share the single cell of sidebarAdHost and overlap; the
        ' image starts collapsed, so the placeholder text shows until the image's Visibility
        ' changes.
        sidebarAdImage.Stretch = Stretch.UniformToFill
        sidebarAdImage.HorizontalAlignment = HorizontalAlignment.Stretch
        sidebarAdImage.VerticalAlignment = VerticalAlignment.Stretch
        sidebarAdImage.Visibility = Visibility.Collapsed
        sidebarAdHost.Children.Add(sidebarAdImage)
        sidebarAdPlaceholder.HorizontalAlignment = HorizontalAlignment.Center
        sidebarAdPlaceholder.VerticalAlignment = VerticalAlignment.Center
        sidebarAdPlaceholder.Children.Add(New TextBlock() With {.Text = "ADVERTISEMENT", .Foreground = cyan, .FontSize = 10, .FontWeight = FontWeights.Bold, .HorizontalAlignment = HorizontalAlignment.Center})
        sidebarAdPlaceholder.Children.Add(New TextBlock() With {.Text = "Loading advertisement...", .Foreground = muted, .FontSize = 11, .Margin = New Thickness(0, 5, 0, 0), .HorizontalAlignment = HorizontalAlignment.Center})
        sidebarAdHost.Children.Add(sidebarAdPlaceholder)
        sidebarFooter.Children.Add(sidebarAdCard)

        Dim websiteButton As New Button() With {
            .Content = "Download SolteBex Template",
            .Height = 48,
            .Padding = New Thickness(8, 6, 8, 6),
            .Background = New SolidColorBrush(Color.FromRgb(9, 70, 126)),
            .Foreground = Brushes.White,
            .BorderBrush = blue,
            .BorderThickness = New Thickness(1),
            .FontSize = 12,
            .FontWeight = FontWeights.SemiBold,
            .Cursor = Cursors.Hand,
            .ToolTip = "https://soltebex.com/"
        }
        AddHandler websiteButton.Click, AddressOf OpenSolteBexWebsite
        sidebarFooter.Children.Add(websiteButton)
        sidebarDock.Children.Add(sidebarFooter)
        sidebarDock.Children.Add(sidebarInner)
        ' The header image is read from the application's base directory; when that file is
        ' missing a plain text title is used instead, so the sidebar always has a heading.
        Dim logoPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyveLin_Header.png")
        If File.Exists(logoPath) Then
            Dim logo As New Image() With {
                .Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(logoPath, UriKind.Absolute)),
                .Width = 184,
                .Height = 100,
                .Stretch = Stretch.Uniform,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .Margin = New Thickness(0, 0, 0, 16)
            }
            sidebarInner.Children.Add(logo)
        Else
            sidebarInner.Children.Add(New TextBlock() With {.Text = "SyveLin", .Foreground = textWhite, .FontSize = 24, .FontWeight = FontWeights.Bold, .Margin = New Thickness(6, 4, 0, 28)})
        End If
        ' Entries are added to sidebarInner after the logo, so they stack below it in this order;
        ' the fill area above the footer is what they grow into.
        AddNavigation(sidebarInner, "SVG Nesting")
        AddNavigation(sidebarInner, "File Converter")
        AddNavigation(sidebarInner, "Image Resize")
        AddNavigation(sidebarInner, "Image Background Remove")
        AddNavigation(sidebarInner, "Image Converter")
        AddNavigation(sidebarInner, "Cutting Studio")
        AddNavigation(sidebarInner, "PPF Cost Calculator")

        root.Children.Add(sidebar)

        ' Content rows are header and toolbar sized to fit, then the canvas views taking all
        ' remaining height, then a fixed 220 for the parts list.
        Dim content As New Grid() With {.Margin = New Thickness(18)}
        content.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        content.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        content.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        content.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(220)})
        Grid.SetColumn(content, 1)
        root.Children.Add(content)

        ' The title stack sits in the star column, and the status stack goes in the auto column,
        ' right-aligned.
        Dim header As New Grid() With {.Margin = New Thickness(0, 0, 0, 14)}
        header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        Dim toolTitleStack As New StackPanel()
        toolTitleStack.Children.Add(New TextBlock() With {.Text = "SVG Nesting", .Foreground = textWhite, .FontSize = 34, .FontWeight = FontWeights.Bold})
        toolTitleStack.Children.Add(New TextBlock() With {.Text = "QuataNia nesting engine • real SVG vector parts", .Foreground = muted, .FontSize = 15, .Margin = New Thickness(0, 2, 0, 0)})
        header.Children.Add(toolTitleStack)

        Dim statusStack As New StackPanel() With {.VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Right}
        txtStatus.Text = "Ready"
        txtStatus.Foreground = cyan
        txtStatus.HorizontalAlignment = HorizontalAlignment.Right
        txtStatus.Margin = New Thickness(15, 0, 0, 5)
        statusStack.Children.Add(txtStatus)

        ' The loading card starts collapsed, so it takes no space in the header until its
        ' Visibility is changed.
        nestLoadingCard.Width = 300
        nestLoadingCard.Background = New SolidColorBrush(Color.FromRgb(9, 28, 44))
        nestLoadingCard.BorderBrush = New SolidColorBrush(Color.FromRgb(31, 102, 145))
        nestLoadingCard.BorderThickness = New Thickness(1)
        nestLoadingCard.CornerRadius = New CornerRadius(9)
        nestLoadingCard.Padding = New Thickness(13, 9, 13, 10)
        nestLoadingCard.Margin = New Thickness(15, 0, 0, 0)
        nestLoadingCard.Visibility = Visibility.Collapsed

        Dim nestLoadingInner As New StackPanel()
        nestLoadingCard.Child = nestLoadingInner

        Dim nestLoadingHeader As New Grid()
        nestLoadingHeader.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        nestLoadingHeader.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        nestLoadingTitle.Text = "OPTIMIZING NEST"
        nestLoadingTitle.Foreground = textWhite
        nestLoadingTitle.FontSize = 12
        nestLoadingTitle.FontWeight = FontWeights.Bold
        nestLoadingHeader.Children.Add(nestLoadingTitle)
        Dim workingBadge As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(19, 67, 94)),
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(8, 2, 8, 2)
        }
        Dim workingBadgeText As New TextBlock() With {.Text = "WORKING", .Foreground = cyan, .FontSize = 9, .FontWeight = FontWeights.Bold}
        workingBadge.Child = workingBadgeText
        Grid.SetColumn(workingBadge, 1)
        nestLoadingHeader.Children.Add(workingBadge)
        nestLoadingInner.Children.Add(nestLoadingHeader)
        nestLoadingDetail.Text = "Preparing parts..."
        nestLoadingDetail.Foreground = muted
        nestLoadingDetail.FontSize = 11
        nestLoadingDetail.Margin = New Thickness(0, 4, 0, 8)
        nestLoadingInner.Children.Add(nestLoadingDetail)

        ' The track width follows from the card: 300 wide, minus 1 of border on each side, minus
        ' 13 of padding on each side, leaves 272.
        Dim nestLoadingBarBack As New Border() With {
            .Width = 272,
            .Height = 5,
            .Background = New SolidColorBrush(Color.FromRgb(22, 52, 72)),
            .CornerRadius = New CornerRadius(3),
            .ClipToBounds = True
        }
        ' A Canvas does not stretch or clamp its children, so the 78-wide fill can be shifted by
        ' nestLoadingBarTransform freely. The track's ClipToBounds hides whatever part moves
        ' outside the 272 width.
        Dim nestLoadingBarHost As New Canvas() With {.Width = 272, .Height = 5}
        nestLoadingBarFill.Width = 78
        nestLoadingBarFill.Height = 5
        nestLoadingBarFill.CornerRadius = New CornerRadius(3)
        ' An angle of 0 makes the gradient run horizontally, from the first colour at the left to
        ' the second at the right.
        nestLoadingBarFill.Background = New LinearGradientBrush(Color.FromRgb(25, 154, 255), Color.FromRgb(255, 112, 18), 0)
        nestLoadingBarFill.RenderTransform = nestLoadingBarTransform
        nestLoadingBarHost.Children.Add(nestLoadingBarFill)
        nestLoadingBarBack.Child = nestLoadingBarHost
        nestLoadingInner.Children.Add(nestLoadingBarBack)
        statusStack.Children.Add(nestLoadingCard)
        Grid.SetColumn(statusStack, 1)
        header.Children.Add(statusStack)

        content.Children.Add(header)

        Dim toolbar As New Border() With {
            .Background = panel,
            .CornerRadius = New CornerRadius(10),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(31, 88, 126)),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(12),
            .Margin = New Thickness(0, 0, 0, 14)
        }
        Grid.SetRow(toolbar, 1)

        Dim toolbarInner As New StackPanel() With {.Orientation = Orientation.Horizontal}
        toolbar.Child = toolbarInner

        ' The import button is created by ActionButton, while the field buttons btnNest and
        ' btnExport already exist and are styled in place with StyleActionButton.
        Dim importButton As Button = ActionButton("Import SVG / PDF", blue)
        AddHandler importButton.Click, AddressOf ImportSvg
        toolbarInner.Children.Add(importButton)

        toolbarInner.Children.Add(LabelText("Roll Width mm"))
        ' The three inputs are plain text boxes seeded with millimetre defaults: 1500 roll width,
        ' 2 gap and 15000 max length.
        txtRollWidth.Text = "1500"
        txtRollWidth.Width = 80
        txtRollWidth.Margin = New Thickness(6, 0, 12, 0)
        txtRollWidth.VerticalContentAlignment = VerticalAlignment.Center
        toolbarInner.Children.Add(txtRollWidth)

        toolbarInner.Children.Add(LabelText("Gap mm"))
        txtGap.Text = "2"
        txtGap.Width = 60
        txtGap.Margin = New Thickness(6, 0, 12, 0)
        txtGap.VerticalContentAlignment = VerticalAlignment.Center
        toolbarInner.Children.Add(txtGap)

        toolbarInner.Children.Add(LabelText("Max Length mm"))
        txtMaxLength.Text = "15000"
        txtMaxLength.Width = 90
        txtMaxLength.Margin = New Thickness(6, 0, 12, 0)
        txtMaxLength.VerticalContentAlignment = VerticalAlignment.Center
        toolbarInner.Children.Add(txtMaxLength)

        btnNest.Content = "Auto Nest"
        StyleActionButton(btnNest, orange)
        AddHandler btnNest.Click, AddressOf AutoNestAsync
        toolbarInner.Children.Add(btnNest)

        btnExport.Content = "Export SVG / PDF"
        StyleActionButton(btnExport, orange)
        ' Export starts disabled, and nothing in BuildUi enables it.
        btnExport.IsEnabled = False
        AddHandler btnExport.Click, AddressOf ExportSvg
        toolbarInner.Children.Add(btnExport)

        content.Children.Add(toolbar)

        Dim viewGrid As New Grid()
        viewGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        ' Star weights 1 and 1.15 split the row's width, so 1000 available becomes about 465 for
        ' source and 535 for nesting.
        viewGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1.15, GridUnitType.Star)})
        Grid.SetRow(viewGrid, 2)
        content.Children.Add(viewGrid)

        Dim left As Border = PanelBox("SOURCE PARTS")
        left.Margin = New Thickness(0, 0, 8, 0)
        Grid.SetColumn(left, 0)
        sourceCanvas.Background = New SolidColorBrush(Color.FromRgb(247, 249, 252))
        ' The canvas has a fixed 1050 by 800 size. The zoom uses LayoutTransform rather than
        ' RenderTransform, so the scaled size is what the scroll viewer measures, and its scroll
        ' extent grows and shrinks with the zoom.
        sourceCanvas.Width = 1050
        sourceCanvas.Height = 800
        sourceCanvas.LayoutTransform = sourceZoomTransform
        sourceScroll.Content = sourceCanvas
        sourceScroll.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        sourceScroll.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        sourceScroll.PanningMode = PanningMode.Both
        ' PreviewMouseWheel tunnels, so the handler sees the wheel before the ScrollViewer's own
        ' scrolling reacts to it.
        AddHandler sourceScroll.PreviewMouseWheel, AddressOf SourceScroll_MouseWheel
        ' This cast requires PanelBox to return a Border whose Child is a DockPanel. Any other
        ' child type throws InvalidCastException here. The zoom bar is docked at the bottom
        ' first, so the scroll viewer added last fills the height between title and zoom bar.
        Dim sourceZoomBar = BuildZoomBar(True)
        DockPanel.SetDock(sourceZoomBar, Dock.Bottom)
        CType(left.Child, DockPanel).Children.Add(sourceZoomBar)
        CType(left.Child, DockPanel).Children.Add(sourceScroll)
        viewGrid.Children.Add(left)

        ' Unlike the left panel, the right panel uses a grid inside the dock. The scroll viewer
        ' fills the star row, and the zoom bar with the summary text stacks in the auto row
        ' beneath it.
        Dim right As Border = PanelBox("NESTING / PLOTTER LAYOUT")
        right.Margin = New Thickness(8, 0, 0, 0)
        Grid.SetColumn(right, 1)
        Dim nestGrid As New Grid()
        nestGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        nestGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        CType(right.Child, DockPanel).Children.Add(nestGrid)
        nestCanvas.Background = Brushes.White
        ' The nesting canvas is 1200 by 800 before zoom and uses the same LayoutTransform approach
        ' as the source canvas, so scrolling tracks the zoomed size.
        nestCanvas.Width = 1200
        nestCanvas.Height = 800
        nestCanvas.LayoutTransform = nestZoomTransform
        nestScroll.Content = nestCanvas
        nestScroll.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        nestScroll.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        nestScroll.PanningMode = PanningMode.Both
        ' The handler is attached on the tunnelling event, the same as for the source view, so
        ' wheel input reaches it before the scroll viewer.
        AddHandler nestScroll.PreviewMouseWheel, AddressOf NestScroll_MouseWheel
        nestGrid.Children.Add(nestScroll)
        Dim nestFooter As New StackPanel() With {.Orientation = Orientation.Vertical}
        nestFooter.Children.Add(BuildZoomBar(False))
        txtSummary.Text = "Import an SVG to begin"
        txtSummary.Foreground = muted
        txtSummary.Margin = New Thickness(4, 8, 4, 2)
        nestFooter.Children.Add(txtSummary)
        Grid.SetRow(nestFooter, 1)
        nestGrid.Children.Add(nestFooter)
        viewGrid.Children.Add(right)

        ' The bottom grid fills the fixed 220 row, and its 14 top margin separates it from the
        ' canvas views.
        Dim bottom As New Grid() With {.Margin = New Thickness(0, 14, 0, 0)}
        bottom.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        Grid.SetRow(bottom, 3)
        content.Children.Add(bottom)

        Dim partsBorder As New Border() With {
            .Background = panel,
            .CornerRadius = New CornerRadius(10),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(30, 89, 126)),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(10),
            .Margin = New Thickness(0)
        }

        Dim partsInner As New Grid()
        ' The header row is fixed at 48 and the list row takes the rest. Inside the 220 row, 14 of
        ' margin leaves 206, and border plus padding remove 22 more, giving 184. Subtracting the
        ' 48 header leaves 136 for the list, above its MinHeight of 110.
        partsInner.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(48)})
        partsInner.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim partsHeader As New Grid()
        partsHeader.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        partsHeader.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        Dim partsTitle As New TextBlock() With {.Text = "PARTS LIST", .Foreground = textWhite, .FontSize = 16, .FontWeight = FontWeights.Bold, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(2, 0, 0, 0)}
        Grid.SetColumn(partsTitle, 0)
        partsHeader.Children.Add(partsTitle)
        Dim deleteSelectionButton As New Button() With {
            .Content = "DELETE SELECTED PART",
            .Height = 34,
            .MinWidth = 190,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .VerticalAlignment = VerticalAlignment.Center
        }
        StyleActionButton(deleteSelectionButton, New SolidColorBrush(Color.FromRgb(190, 45, 45)))
        ' Height, Padding and Margin are assigned after StyleActionButton, so these values win
        ' over anything that call sets.
        deleteSelectionButton.Height = 34
        deleteSelectionButton.Padding = New Thickness(14, 0, 14, 0)
        deleteSelectionButton.Margin = New Thickness(8, 0, 0, 0)
        AddHandler deleteSelectionButton.Click, AddressOf DeleteSelectedPart_Click
        Grid.SetColumn(deleteSelectionButton, 1)
        partsHeader.Children.Add(deleteSelectionButton)
        Grid.SetRow(partsHeader, 0)
        partsInner.Children.Add(partsHeader)

        partsList.Background = New SolidColorBrush(Color.FromRgb(8, 24, 39))
        partsList.Foreground = textWhite
        partsList.BorderThickness = New Thickness(0)
        partsList.MinHeight = 110
        ' These attached properties configure the scroll viewer inside the list's template, so
        ' scrollbars appear only when items overflow.
        ScrollViewer.SetVerticalScrollBarVisibility(partsList, ScrollBarVisibility.Auto)
        ScrollViewer.SetHorizontalScrollBarVisibility(partsList, ScrollBarVisibility.Auto)

        AddHandler partsList.SelectionChanged, AddressOf PartsList_SelectionChanged
        ' PreviewKeyDown tunnels, so the handler sees key presses before the list's own keyboard
        ' handling does.
        AddHandler partsList.PreviewKeyDown, AddressOf PartsList_PreviewKeyDown
        Grid.SetRow(partsList, 1)
        partsInner.Children.Add(partsList)
        partsBorder.Child = partsInner
        bottom.Children.Add(partsBorder)

        nestingView = content
        ' content was added to root earlier. It is removed before it goes into moduleHost, because
        ' a WPF element can have only one parent.
        root.Children.Remove(content)
        ' moduleHost takes the content's place in column 1 of root, showing the nesting view.
        moduleHost.Content = nestingView
        Grid.SetColumn(moduleHost, 1)
        root.Children.Add(moduleHost)

        ' Runs last, once every navigation entry and moduleHost are in the tree.
        UpdateNavigation()
        Return root
    End Function
End Class
