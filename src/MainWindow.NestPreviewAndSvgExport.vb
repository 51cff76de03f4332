' Draws a computed nest plan on a canvas, shows a looping progress bar while nesting runs, and
' writes the plan to SVG or PDF after asking whether parts outside the roll should be kept.
' DrawNestPlan and ExportNestedSvg both read the shared currentSvg and currentPlan fields. Each
' matches a placement to its source part by index and places it from its X/Y in millimetres and
' its angle. Optional parts sit at negative Y, in a strip of OptionalHeightMm above the roll, so
' the preview shifts and the SVG widens its frame by that height. ExportSvg controls the export:
' it needs both fields set, asks about optional parts through ShowExportAreaDialog, then picks the
' PDF or SVG writer from the chosen file.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Xml.Linq
Partial Public Class MainWindow
    Inherits Window



    ''' <summary>
    ''' Builds a canvas shape for one part in four steps: scale the geometry to millimetres,
    ''' optionally rotate it about the origin, shift it so its bounding box starts at 0,0, then
    ''' scale it to pixels. The caller then only sets Canvas.Left and Canvas.Top. For example, a 10
    ''' x 20 mm part turned 90 degrees has bounds starting at X = -20; the translate adds 20, and at
    ''' 2 px/mm the part ends up 40 x 20 px.
    ''' </summary>
    Private Function CreatePreviewPath(part As SvgVectorPart, angle As Double, pxPerMm As Double) As Shapes.Path
        ' Cloned so the transforms set here do not change the part's own geometry.
        Dim g = part.Geometry.CloneCurrentValue()
        Dim unitScale = New ScaleTransform(part.UnitScaleMm, part.UnitScaleMm)
        g.Transform = unitScale
        ' Bounds take the transform into account, so these are the millimetre bounds of the
        ' unrotated part.
        Dim bounds = g.Bounds

        ' Angles within 0.0001 degrees of zero are treated as unrotated.
        If Math.Abs(angle) > 0.0001 Then
            Dim rotated = g.CloneCurrentValue()
            ' The scale comes first and the rotation second, so the part turns around the origin
            ' in millimetre space.
            rotated.Transform = New TransformGroup() With {
                .Children = New TransformCollection(New Transform() {
                    g.Transform.CloneCurrentValue(),
                    New RotateTransform(angle)
                })
            }

            g = rotated
            ' Rotating about the origin can push the bounds into negative X or Y; the translate
            ' below uses these bounds to bring the part back.
            bounds = g.Bounds
        End If

        Dim finalTransform = New TransformGroup()

        ' Keeps the millimetre scale, plus any rotation, as the first step of the combined
        ' transform.
        If g.Transform IsNot Nothing AndAlso g.Transform IsNot Transform.Identity Then
            finalTransform.Children.Add(g.Transform.CloneCurrentValue())
        End If

        ' The translation is applied in millimetres, before the pixel scale, so the top-left
        ' corner of the bounds lands exactly on the shape's origin.
        finalTransform.Children.Add(New TranslateTransform(-bounds.X, -bounds.Y))
        finalTransform.Children.Add(New ScaleTransform(pxPerMm, pxPerMm))

        g.Transform = finalTransform

        Return New Shapes.Path() With {
            .Data = g,
            .Fill = New SolidColorBrush(Color.FromRgb(28, 57, 79)),
            .Stroke = New SolidColorBrush(Color.FromRgb(36, 160, 255)),
            .StrokeThickness = 1.2,
            .SnapsToDevicePixels = True
        }
    End Function

    ''' <summary>
    ''' Shows the loading card with the variation number and part count, and restarts the sliding
    ''' bar from its left position.
    ''' </summary>
    Private Sub StartNestLoading(variationNumber As Integer, partCount As Integer)
        txtStatus.Text = $"Optimizing nest • variation {variationNumber}"
        nestLoadingDetail.Text = $"Variation {variationNumber}  •  {partCount} parts  •  searching best layout"
        nestLoadingCard.Visibility = Visibility.Visible
        ' The running animation is cleared first so the plain X value below takes effect; while an
        ' animation holds the property, a local value would not show.
        nestLoadingBarTransform.BeginAnimation(TranslateTransform.XProperty, Nothing)
        nestLoadingBarTransform.X = -82

        ' The bar sweeps from -82 to 276 in 1.15 s, then jumps back to -82 for each new cycle
        ' because AutoReverse is off.
        Dim anim = New DoubleAnimation() With {
            .From = -82,
            .To = 276,
            .Duration = New Duration(TimeSpan.FromSeconds(1.15)),
            .RepeatBehavior = RepeatBehavior.Forever,
            .AutoReverse = False
        }
        anim.EasingFunction = New SineEase() With {.EasingMode = EasingMode.EaseInOut}

        nestLoadingBarTransform.BeginAnimation(TranslateTransform.XProperty, anim)
    End Sub

    ''' <summary>
    ''' Reverses StartNestLoading: it removes the animation before resetting X, for the same reason,
    ''' and then hides the card.
    ''' </summary>
    Private Sub StopNestLoading()
        nestLoadingBarTransform.BeginAnimation(TranslateTransform.XProperty, Nothing)
        nestLoadingBarTransform.X = -82
        nestLoadingCard.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Redraws the preview from scratch; if no SVG is loaded, the canvas is left empty.
    ''' </summary>
    Private Sub DrawNestPlan(plan As NestPlan)
        nestCanvas.Children.Clear()
        If currentSvg Is Nothing Then Return

        ' With optional parts, optOffset is minus the optional strip height. Subtracting it below
        ' moves the roll and every part down by that height, so parts at negative Y still appear
        ' on the canvas. For example, with a 300 mm strip at 2 px/mm, a part at Y = -300 sits at
        ' the top margin and the roll begins 600 px lower.
        Dim optOffset = If(plan.OptionalCount > 0, -plan.OptionalHeightMm, 0.0)
        Dim totalH = plan.WidthMm - optOffset
        Dim px = NestPreviewPxPerMm
        Dim ox = 25.0
        Dim oy = 25.0

        ' The canvas grows with the plan but never shrinks below 1000 x 650 px; the extra 70 px
        ' leaves room for the 25 px margins.
        nestCanvas.Width = Math.Max(1000.0, plan.UsedLengthMm * px + 70)
        nestCanvas.Height = Math.Max(650.0, totalH * px + 70)

        ' Outline of the roll only, without the optional strip.
        Dim border = New Rectangle() With {
            .Width = plan.UsedLengthMm * px,
            .Height = plan.WidthMm * px,
            .Fill = New SolidColorBrush(Color.FromRgb(247, 249, 252)),
            .Stroke = New SolidColorBrush(Color.FromRgb(40, 120, 190)),
            .StrokeThickness = 2
        }

        Canvas.SetLeft(border, ox)
        Canvas.SetTop(border, oy + (-optOffset) * px)
        nestCanvas.Children.Add(border)

        For Each placement In plan.Placements
            ' Placements whose source part is not found are skipped rather than drawn.
            Dim part = currentSvg.Parts.FirstOrDefault(Function(p) p.Index = placement.SourceIndex)
            If part Is Nothing Then Continue For

            Dim previewPath = CreatePreviewPath(part, placement.Angle, px)

            ' Preview paths start at their own bounds, so the placement X/Y is the top-left corner
            ' of the rotated part.
            Canvas.SetLeft(previewPath, ox + placement.XMm * px)
            Canvas.SetTop(previewPath, oy + (placement.YMm - optOffset) * px)
            nestCanvas.Children.Add(previewPath)
        Next
    End Sub

    ''' <summary>
    ''' Shows a borderless modal dialog and returns 1 for save all parts, 2 for nesting area only,
    ''' and 0 for cancel or close. The button handlers write into result, so the button that closed
    ''' the dialog decides the return value. Closing the dialog any other way leaves the return
    ''' value at 0.
    ''' </summary>
    Private Function ShowExportAreaDialog(optionalCount As Integer, rollWidthMm As Double) As Integer
        Dim result = 0

        ' A transparent window with no style lets the rounded border act as the visible edge; WPF
        ' requires WindowStyle None when AllowsTransparency is set. Owner is needed for
        ' CenterOwner placement.
        Dim dlg As New Window() With {
        .Title = "Choose Export Area",
        .Width = 620,
        .Height = 355,
        .ResizeMode = ResizeMode.NoResize,
        .WindowStartupLocation = WindowStartupLocation.CenterOwner,
        .WindowStyle = WindowStyle.None,
        .AllowsTransparency = True,
        .Background = Brushes.Transparent,
        .ShowInTaskbar = False,
        .Owner = Me
    }

        Dim outer As New Border() With {
        .Background = New SolidColorBrush(Color.FromRgb(8, 24, 39)),
        .BorderBrush = New SolidColorBrush(Color.FromRgb(34, 157, 230)),
        .BorderThickness = New Thickness(1.5),
        .CornerRadius = New CornerRadius(14),
        .Padding = New Thickness(24)
    }

        ' The rows hold, in order, the title bar, the separator, the content (which takes the
        ' spare height) and the buttons.
        Dim root As New Grid()
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim titleBar As New Grid()
        titleBar.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        titleBar.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        Dim title As New TextBlock() With {
        .Text = "Choose Export Area",
        .Foreground = Brushes.White,
        .FontSize = 24,
        .FontWeight = FontWeights.Bold,
        .VerticalAlignment = VerticalAlignment.Center
    }
        titleBar.Children.Add(title)

        Dim closeButton As New Button() With {
        .Content = "✕",
        .Width = 36,
        .Height = 36,
        .FontSize = 16,
        .Foreground = New SolidColorBrush(Color.FromRgb(190, 205, 220)),
        .Background = New SolidColorBrush(Color.FromRgb(18, 41, 59)),
        .BorderBrush = New SolidColorBrush(Color.FromRgb(45, 79, 103)),
        .BorderThickness = New Thickness(1),
        .Cursor = Cursors.Hand
    }
        Grid.SetColumn(closeButton, 1)
        titleBar.Children.Add(closeButton)

        Grid.SetRow(titleBar, 0)
        root.Children.Add(titleBar)

        Dim separator As New Border() With {
        .Height = 2,
        .Margin = New Thickness(0, 14, 0, 18),
        .Background = New SolidColorBrush(Color.FromRgb(34, 157, 230))
    }
        Grid.SetRow(separator, 1)
        root.Children.Add(separator)

        Dim content As New StackPanel() With {.Orientation = Orientation.Vertical}

        Dim message As New StackPanel() With {.Orientation = Orientation.Horizontal}

        Dim icon As New Border() With {
        .Width = 48,
        .Height = 48,
        .CornerRadius = New CornerRadius(24),
        .Background = New SolidColorBrush(Color.FromRgb(255, 142, 38)),
        .Margin = New Thickness(0, 0, 16, 0)
    }
        icon.Child = New TextBlock() With {
        .Text = "!",
        .Foreground = Brushes.White,
        .FontSize = 28,
        .FontWeight = FontWeights.Bold,
        .HorizontalAlignment = HorizontalAlignment.Center,
        .VerticalAlignment = VerticalAlignment.Center
    }
        message.Children.Add(icon)

        Dim textStack As New StackPanel()
        ' rollWidthMm uses the 0.## format, so 1600 shows as 1600 and 1600.456 as 1600.46.
        textStack.Children.Add(New TextBlock() With {
        .Text = $"{optionalCount} part(s) are outside the {rollWidthMm:0.##} mm nesting area",
        .Foreground = Brushes.White,
        .FontSize = 18,
        .FontWeight = FontWeights.SemiBold,
        .TextWrapping = TextWrapping.Wrap
    })
        textStack.Children.Add(New TextBlock() With {
        .Text = "Choose what you want to include in the exported SVG / PDF.",
        .Foreground = New SolidColorBrush(Color.FromRgb(154, 181, 205)),
        .FontSize = 13,
        .Margin = New Thickness(0, 7, 0, 0),
        .TextWrapping = TextWrapping.Wrap
    })
        message.Children.Add(textStack)

        content.Children.Add(message)

        Dim infoBox As New Border() With {
        .Background = New SolidColorBrush(Color.FromRgb(11, 34, 52)),
        .BorderBrush = New SolidColorBrush(Color.FromRgb(30, 73, 101)),
        .BorderThickness = New Thickness(1),
        .CornerRadius = New CornerRadius(8),
        .Padding = New Thickness(14),
        .Margin = New Thickness(0, 18, 0, 0)
    }
        infoBox.Child = New TextBlock() With {
        .Text = "SAVE ALL keeps every part, including the parts above/outside the roll.  NESTING AREA ONLY exports only the parts inside the active roll area.",
        .Foreground = New SolidColorBrush(Color.FromRgb(184, 204, 220)),
        .FontSize = 12.5,
        .TextWrapping = TextWrapping.Wrap
    }
        content.Children.Add(infoBox)

        Grid.SetRow(content, 2)
        root.Children.Add(content)

        ' The columns hold two equal-width action buttons, two 12 px gaps and a fixed 120 px
        ' Cancel column.
        Dim buttons As New Grid() With {.Margin = New Thickness(0, 22, 0, 0)}
        buttons.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        buttons.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(12)})
        buttons.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        buttons.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(12)})
        buttons.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(120)})

        Dim saveAll As New Button() With {
        .Content = "SAVE ALL PARTS",
        .Height = 46,
        .Foreground = Brushes.White,
        .Background = New SolidColorBrush(Color.FromRgb(255, 103, 0)),
        .BorderBrush = New SolidColorBrush(Color.FromRgb(255, 130, 45)),
        .BorderThickness = New Thickness(1),
        .FontWeight = FontWeights.Bold,
        .Cursor = Cursors.Hand
    }
        Grid.SetColumn(saveAll, 0)
        buttons.Children.Add(saveAll)

        Dim nestingOnly As New Button() With {
        .Content = "NESTING AREA ONLY",
        .Height = 46,
        .Foreground = Brushes.White,
        .Background = New SolidColorBrush(Color.FromRgb(21, 112, 174)),
        .BorderBrush = New SolidColorBrush(Color.FromRgb(45, 166, 235)),
        .BorderThickness = New Thickness(1),
        .FontWeight = FontWeights.Bold,
        .Cursor = Cursors.Hand
    }
        Grid.SetColumn(nestingOnly, 2)
        buttons.Children.Add(nestingOnly)

        Dim cancel As New Button() With {
        .Content = "CANCEL",
        .Height = 46,
        .Foreground = New SolidColorBrush(Color.FromRgb(205, 218, 229)),
        .Background = New SolidColorBrush(Color.FromRgb(24, 45, 62)),
        .BorderBrush = New SolidColorBrush(Color.FromRgb(61, 91, 112)),
        .BorderThickness = New Thickness(1),
        .FontWeight = FontWeights.SemiBold,
        .Cursor = Cursors.Hand
    }
        Grid.SetColumn(cancel, 4)
        buttons.Children.Add(cancel)

        Grid.SetRow(buttons, 3)
        root.Children.Add(buttons)

        outer.Child = root
        dlg.Content = outer

        AddHandler saveAll.Click, Sub()
                                      result = 1
                                      dlg.DialogResult = True
                                      dlg.Close()
                                  End Sub

        AddHandler nestingOnly.Click, Sub()
                                          result = 2
                                          dlg.DialogResult = True
                                          dlg.Close()
                                      End Sub

        AddHandler cancel.Click, Sub()
                                     result = 0
                                     dlg.DialogResult = False
                                     dlg.Close()
                                 End Sub

        AddHandler closeButton.Click, Sub()
                                          result = 0
                                          dlg.DialogResult = False
                                          dlg.Close()
                                      End Sub

        ' With no system title bar, dragging the outer border moves the window. DragMove is only
        ' called while the left button is down, because it fails otherwise.
        AddHandler outer.MouseLeftButtonDown, Sub(s, ev)
                                                  If ev.ButtonState = MouseButtonState.Pressed Then
                                                      dlg.DragMove()
                                                  End If
                                              End Sub

        ' Blocks until one of the handlers closes the dialog.
        dlg.ShowDialog()
        Return result
    End Function

    ''' <summary>
    ''' Export button handler: checks that a plan exists, asks about optional parts when there are
    ''' any, and passes the choice to the PDF or SVG writer.
    ''' </summary>
    Private Sub ExportSvg(sender As Object, e As RoutedEventArgs)
        If currentSvg Is Nothing OrElse currentPlan Is Nothing Then
            MessageBox.Show("Run Auto Nest first.")
            Return
        End If

        ' Counts placements tagged optional; when none are tagged, the plan's own OptionalCount is
        ' used instead.
        Dim optionalParts = currentPlan.Placements.Where(Function(p) String.Equals(p.Area, "optional", StringComparison.OrdinalIgnoreCase)).Count()

        If optionalParts = 0 Then
            optionalParts = currentPlan.OptionalCount
        End If

        ' When there are no optional parts, no dialog appears and everything is exported.
        Dim includeOptional As Boolean = True

        If optionalParts > 0 Then
            Dim exportChoice = ShowExportAreaDialog(optionalParts, currentPlan.WidthMm)

            If exportChoice = 0 Then
                Return
            End If

            ' Choice 1 keeps the optional parts; choice 2 drops them.
            includeOptional = (exportChoice = 1)
        End If

        Dim defaultName = IO.Path.GetFileNameWithoutExtension(currentSvg.FilePath) & "_Nested"

        Dim dlg As New Microsoft.Win32.SaveFileDialog() With {
                .Filter = "SVG file (*.svg)|*.svg|PDF file (*.pdf)|*.pdf",
                .FilterIndex = 1,
                .FileName = defaultName & ".svg",
                .AddExtension = True,
                .DefaultExt = ".svg"
            }

        If dlg.ShowDialog() <> True Then Return

        Try
            Dim ext = IO.Path.GetExtension(dlg.FileName).ToLowerInvariant()

            ' PDF is chosen either by a typed .pdf extension or by the PDF filter, and the
            ' extension is then forced to match. So plan.svg saved under the PDF filter becomes
            ' plan.pdf.
            If ext = ".pdf" OrElse dlg.FilterIndex = 2 Then
                Dim pdfPath = IO.Path.ChangeExtension(dlg.FileName, ".pdf")
                ExportNestedPdf(pdfPath, includeOptional)
                txtStatus.Text = If(includeOptional, "PDF exported: all parts", "PDF exported: nesting area only")
            Else
                ' Any other name is written as SVG; for example, plan.txt becomes plan.svg.
                Dim svgPath = IO.Path.ChangeExtension(dlg.FileName, ".svg")
                ExportNestedSvg(svgPath, includeOptional)
                txtStatus.Text = If(includeOptional, "SVG exported: all parts", "SVG exported: nesting area only")
            End If

        Catch ex As Exception
            ' Failures in either writer end up here, and the status text is left unchanged.
            MessageBox.Show(ex.Message, "Export failed", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Writes a new SVG that holds one copy of the source element for each kept placement. Each
    ''' copy gets a single matrix transform that scales, rotates and positions it in millimetres.
    ''' Parts go into either an optional group or a cut group, so the two sets can be told apart in
    ''' the output.
    ''' </summary>
    Private Sub ExportNestedSvg(fileName As String, includeOptional As Boolean)
        If currentSvg Is Nothing OrElse currentPlan Is Nothing Then Return

        ' Using the source root's namespace keeps the new elements in the same namespace as the
        ' copied parts and defs.
        Dim ns As XNamespace = currentSvg.Root.Name.Namespace
        Dim doc As New XElement(ns + "svg")
        ' Width and height are given in mm and match the viewBox extents, so one user unit equals
        ' one millimetre.
        doc.SetAttributeValue("width", currentPlan.UsedLengthMm.ToString("0.###", CultureInfo.InvariantCulture) & "mm")

        ' Geometry refers to the original SVG. When the export includes the optional parts, the
        ' SVG rectangle also takes in the optional strip above the roll, so every part fits.
        Dim optionalHeight = If(includeOptional AndAlso currentPlan.OptionalCount > 0, -currentPlan.OptionalHeightMm, 0.0)
        Dim cutWidth = If(includeOptional, currentPlan.WidthMm - optionalHeight, currentPlan.WidthMm)

        ' Example: a used length of 2500, a roll of 1600 and a 300 mm strip with optional parts
        ' give a height of 1900mm and a viewBox of 0 -300 2500 1900, so the view starts above the
        ' roll.
        doc.SetAttributeValue("height", cutWidth.ToString("0.###", CultureInfo.InvariantCulture) & "mm")
        doc.SetAttributeValue("viewBox", $"0 {optionalHeight.ToString("0.###", CultureInfo.InvariantCulture)} {currentPlan.UsedLengthMm.ToString("0.###", CultureInfo.InvariantCulture)} {cutWidth.ToString("0.###", CultureInfo.InvariantCulture)}")
        doc.SetAttributeValue("version", "1.1")

        ' Only the original defs block is copied, with any clip paths, patterns or gradients.
        Dim defs = currentSvg.Root.Elements().FirstOrDefault(Function(x) x.Name.LocalName.Equals("defs", StringComparison.OrdinalIgnoreCase))
        ' XElement's copy constructor makes a deep copy of the defs, so the source tree is not
        ' changed.
        If defs IsNot Nothing Then doc.Add(New XElement(defs))

        Dim cutGroup As New XElement(ns + "g")
        cutGroup.SetAttributeValue("id", "AR_NEST_CUT")

        Dim optionalGroup As New XElement(ns + "g")
        optionalGroup.SetAttributeValue("id", "AR_NEST_OPTIONAL")

        For Each placement In currentPlan.Placements
            ' A placement is optional when it is tagged so, or when it sits in the optional strip
            ' at negative Y, as every optional placement does.
            Dim isOptional = String.Equals(placement.Area, "optional", StringComparison.OrdinalIgnoreCase) OrElse placement.YMm < 0
            If includeOptional OrElse Not isOptional Then
                ' First throws when no part matches, and the Try in ExportSvg reports this as an
                ' export failure; the preview skips such placements instead.
                Dim part = currentSvg.Parts.First(Function(p) p.Index = placement.SourceIndex)
                ' A copy of the original vector element, given the part's full scale, rotation and
                ' translation below.
                Dim geomElement As New XElement(part.Element)
                ' Any transform on the copy is dropped because the matrix set below replaces it.
                geomElement.Attribute("transform")?.Remove()

                Dim rad As Double = placement.Angle * Math.PI / 180.0
                Dim cosA As Double = Math.Cos(rad)
                Dim sinA As Double = Math.Sin(rad)
                Dim rotatedBounds = part.GetRotatedBoundsMm(placement.Angle)

                ' Subtracting the origin of the rotated bounds puts the rotated part's top-left
                ' corner at XMm, YMm, the same way as the translate in CreatePreviewPath.
                Dim localX As Double = placement.XMm - rotatedBounds.X
                Dim localY As Double = placement.YMm - rotatedBounds.Y
                Dim s As Double = part.UnitScaleMm
                ' SVG matrix(a b c d e f) maps x,y to (a x + c y + e, b x + d y + f), so this
                ' applies scale s, then rotation by the angle, then translation. At 90 degrees
                ' with s = 1 it is very close to matrix(0 1 -1 0 localX localY).
                geomElement.SetAttributeValue("transform",
                    String.Format(CultureInfo.InvariantCulture,
                        "matrix({0} {1} {2} {3} {4} {5})",
                        s * cosA, s * sinA, -s * sinA, s * cosA, localX, localY))

                ' Part index 7 gives the id part_007.
                geomElement.SetAttributeValue("id", $"part_{part.Index:000}")

                If isOptional Then
                    optionalGroup.Add(geomElement)
                Else
                    cutGroup.Add(geomElement)
                End If
            End If
        Next

        ' The optional group comes first and is left out when empty; the cut group is always
        ' written, even when empty.
        If optionalGroup.HasElements Then doc.Add(optionalGroup)
        doc.Add(cutGroup)
        Dim xdoc = New XDocument(New XDeclaration("1.0", "utf-8", Nothing), doc)
        ' XDocument.Save overwrites any existing file at this path.
        xdoc.Save(fileName)
    End Sub

End Class
