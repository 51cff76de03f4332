' Stand-in for the nesting engine NestEngine/ar_nest_worker.exe that Auto Nest and Re-Nest run
' (RunNestWorkerAsync). A plain bounding-box nest: each part tries the given angles in their order
' and takes the lowest free grid position along the roll, bottom-left first, kept gap apart from
' the parts already placed. A part that fits nowhere on the roll within max length is placed
' above it, in the optional strip.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports SkiaSharp

Module Program

    Private Class Part
        Public Property RequestId As Integer
        Public Property SourceIndex As Integer
        Public Property Path As SKPath
    End Class

    Private Class Placement
        Public Property Part As Part
        Public Property Angle As Double
        Public Property X As Double
        Public Property Y As Double
        Public Property W As Double
        Public Property H As Double
        Public Property Area As String = "cut"
    End Class

    Function Main(args As String()) As Integer
        Try
            Dim watch = Stopwatch.StartNew()
            Dim options = ReadArguments(args)
            Dim width = NumberOption(options, "--width")
            Dim maxLength = NumberOption(options, "--max-length")
            Dim gap = NumberOption(options, "--gap")
            Dim cell = NumberOption(options, "--cell")
            If width <= 0 Then Throw New ArgumentException("--width must be positive.")
            Dim angles = options("--angles").Split(","c, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) Double.Parse(a, CultureInfo.InvariantCulture)).ToList()
            If angles.Count = 0 Then angles.Add(0)

            Dim document As XElement
            Try
                Using input = Console.OpenStandardInput()
                    document = XDocument.Load(input).Root
                End Using
            Catch ex As Exception
                Throw New InvalidDataException("The SVG could not be read: " & ex.Message)
            End Try
            Dim shapes = ReadShapes(document)

            Dim parts As New List(Of Part)()
            For Each indexText In options("--indices").Split(","c, StringSplitOptions.RemoveEmptyEntries)
                Dim index = Integer.Parse(indexText.Trim(), CultureInfo.InvariantCulture)
                If Not shapes.ContainsKey(index) Then Throw New ArgumentException($"Index {index} names no part of the SVG.")
                parts.Add(New Part With {.RequestId = parts.Count + 1, .SourceIndex = index, .Path = shapes(index)})
            Next

            Dim placements = Nest(parts, angles, width, maxLength, gap, cell)
            Dim cut = placements.Where(Function(p) p.Area = "cut").ToList()
            Dim cutLength = If(cut.Count = 0, 0.0, cut.Max(Function(p) p.X + p.W))
            Dim optionalHeight = PlaceOptional(placements.Where(Function(p) p.Area = "optional").ToList(), cutLength, gap)
            ' The used length is the whole drawing's, so it holds the optional strip's rows too.
            Dim usedLength = If(placements.Count = 0, 0.0, placements.Max(Function(p) p.X + p.W))

            Console.WriteLine(JsonSerializer.Serialize(New With {
                .widthMm = width,
                .maxLengthMm = maxLength,
                .gapMm = gap,
                .usedLengthMm = usedLength,
                .optionalCount = placements.Count - cut.Count,
                .optionalHeightMm = optionalHeight,
                .elapsedSeconds = watch.Elapsed.TotalSeconds,
                .placements = placements.OrderBy(Function(p) p.Part.RequestId).Select(Function(p) New With {
                    .requestId = p.Part.RequestId,
                    .sourceIndex = p.Part.SourceIndex,
                    .angle = p.Angle,
                    .xMm = p.X,
                    .yMm = p.Y,
                    .area = p.Area
                })
            }))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 2
        End Try
    End Function

    Private Function ReadArguments(args As String()) As Dictionary(Of String, String)
        Dim options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim i = 0
        While i < args.Length
            If args(i) = "--stdin-svg" Then
                i += 1
            ElseIf i + 1 < args.Length Then
                options(args(i)) = args(i + 1)
                i += 2
            Else
                Throw New ArgumentException($"Option {args(i)} has no value.")
            End If
        End While
        For Each name In {"--indices", "--width", "--max-length", "--gap", "--angles", "--cell"}
            If Not options.ContainsKey(name) Then Throw New ArgumentException($"Option {name} is missing.")
        Next
        Return options
    End Function

    Private Function NumberOption(options As Dictionary(Of String, String), name As String) As Double
        Dim value As Double
        If Not Double.TryParse(options(name), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Throw New ArgumentException($"{name} is not a number.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Bottom-left nest of the parts' rotated bounding boxes, largest first. Positions sit on the
    ''' cell grid; the candidates are the roll's edge and the far side of each placed box plus gap.
    ''' </summary>
    Private Function Nest(parts As List(Of Part), angles As List(Of Double), width As Double, maxLength As Double, gap As Double, cell As Double) As List(Of Placement)
        Const Tolerance As Double = 0.000001
        Dim snap = Function(v As Double) If(cell > 0, Math.Ceiling(v / cell - Tolerance) * cell, v)
        Dim placed As New List(Of Placement)()
        Dim result As New List(Of Placement)()
        Dim ordered = parts.OrderByDescending(Function(p)
                                                  Dim b = p.Path.TightBounds
                                                  Return b.Width * b.Height
                                              End Function).ToList()
        For Each part In ordered
            Dim best As Placement = Nothing
            For Each angle In angles
                Dim size = RotatedBounds(part.Path, angle)
                If size.Height > width + Tolerance Then Continue For
                Dim xs = {0.0}.Concat(placed.Select(Function(p) snap(p.X + p.W + gap))).Distinct().OrderBy(Function(v) v)
                For Each x In xs
                    If x + size.Width > maxLength + Tolerance Then Exit For
                    If best IsNot Nothing AndAlso x > best.X Then Exit For
                    ' Only the boxes less than gap away along the roll can collide at this x.
                    Dim cx = x
                    Dim column = placed.Where(Function(p) cx < p.X + p.W + gap - Tolerance AndAlso p.X < cx + size.Width + gap - Tolerance).ToList()
                    Dim ys = {0.0}.Concat(column.Select(Function(p) snap(p.Y + p.H + gap))).Distinct().OrderBy(Function(v) v)
                    For Each y In ys
                        If y + size.Height > width + Tolerance Then Exit For
                        If best IsNot Nothing AndAlso x = best.X AndAlso y >= best.Y Then Exit For
                        Dim cy = y
                        Dim free = column.All(Function(p) cy >= p.Y + p.H + gap - Tolerance OrElse p.Y >= cy + size.Height + gap - Tolerance)
                        If free Then
                            best = New Placement With {.Part = part, .Angle = angle, .X = x, .Y = y, .W = size.Width, .H = size.Height}
                            Exit For
                        End If
                    Next
                Next
            Next
            If best Is Nothing Then
                Dim size = RotatedBounds(part.Path, angles(0))
                best = New Placement With {.Part = part, .Angle = angles(0), .W = size.Width, .H = size.Height, .Area = "optional"}
            Else
                placed.Add(best)
            End If
            result.Add(best)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lays the optional parts in rows above the roll, at negative y, each row no longer than the
    ''' cut parts' length (or the longest part), and returns the strip's height.
    ''' </summary>
    Private Function PlaceOptional(parts As List(Of Placement), cutLength As Double, gap As Double) As Double
        If parts.Count = 0 Then Return 0
        Dim rowLength = Math.Max(cutLength, parts.Max(Function(p) p.W))
        Dim rowBottom = -gap, rowHeight = 0.0, x = 0.0
        For Each part In parts
            If x > 0 AndAlso x + part.W > rowLength Then
                rowBottom -= rowHeight + gap
                rowHeight = 0
                x = 0
            End If
            part.X = x
            part.Y = rowBottom - part.H
            x += part.W + gap
            rowHeight = Math.Max(rowHeight, part.H)
        Next
        Return -(rowBottom - rowHeight)
    End Function

    ''' <summary>
    ''' Size of the part in mm after rotation by angle, as the program measures it.
    ''' </summary>
    Private Function RotatedBounds(path As SKPath, angle As Double) As SKRect
        Using rotated As New SKPath(path)
            rotated.Transform(SKMatrix.CreateRotationDegrees(CSng(angle)))
            Return rotated.TightBounds
        End Using
    End Function

    ''' <summary>
    ''' The document's parts by index, counted as the program counts them: 1-based over the drawable
    ''' elements that have path data, inside the first g whose id contains "Layer" where there is
    ''' one, else the whole document less what lies under defs, symbol, clipPath or mask. Paths are
    ''' scaled to mm by the document's unit scale.
    ''' </summary>
    Private Function ReadShapes(root As XElement) As Dictionary(Of Integer, SKPath)
        Dim layer = root.Descendants().FirstOrDefault(Function(g) g.Name.LocalName.Equals("g", StringComparison.OrdinalIgnoreCase) AndAlso
                                                               If(CStr(g.Attribute("id")), "").Contains("Layer", StringComparison.OrdinalIgnoreCase))
        Dim blocked = {"defs", "symbol", "clipPath", "mask"}
        Dim scale = CSng(UnitScaleMm(root))
        Dim shapes As New Dictionary(Of Integer, SKPath)()
        Dim index = 0
        For Each element In If(layer, root).Descendants()
            If layer Is Nothing AndAlso element.Ancestors().Any(Function(a) blocked.Contains(a.Name.LocalName, StringComparer.OrdinalIgnoreCase)) Then Continue For
            Dim path = ShapePath(element)
            If path Is Nothing Then Continue For
            index += 1
            path.Transform(SKMatrix.CreateScale(scale, scale))
            If path.TightBounds.Width > 0 AndAlso path.TightBounds.Height > 0 Then shapes(index) = path
        Next
        Return shapes
    End Function

    ''' <summary>
    ''' The element's outline, Nothing for an element that is not drawn or has no path data.
    ''' </summary>
    Private Function ShapePath(element As XElement) As SKPath
        Dim n = Function(name As String)
                    Dim values = Numbers(CStr(element.Attribute(name)))
                    Return If(values.Count = 0, 0.0F, CSng(values(0)))
                End Function
        Dim path As New SKPath()
        Select Case element.Name.LocalName.ToLowerInvariant()
            Case "path"
                Dim d = If(CStr(element.Attribute("d")), "").Trim()
                If d = "" Then Return Nothing
                Return If(SKPath.ParseSvgPathData(d), New SKPath())
            Case "polygon", "polyline"
                Dim values = Numbers(CStr(element.Attribute("points")))
                If values.Count < 4 Then Return Nothing
                path.AddPoly(Enumerable.Range(0, values.Count \ 2).Select(Function(i) New SKPoint(CSng(values(2 * i)), CSng(values(2 * i + 1)))).ToArray(),
                             element.Name.LocalName.Equals("polygon", StringComparison.OrdinalIgnoreCase))
            Case "rect"
                If n("width") <= 0 OrElse n("height") <= 0 Then Return Nothing
                path.AddRect(SKRect.Create(n("x"), n("y"), n("width"), n("height")))
            Case "circle"
                If n("r") <= 0 Then Return Nothing
                path.AddCircle(n("cx"), n("cy"), n("r"))
            Case "ellipse"
                If n("rx") <= 0 OrElse n("ry") <= 0 Then Return Nothing
                path.AddOval(New SKRect(n("cx") - n("rx"), n("cy") - n("ry"), n("cx") + n("rx"), n("cy") + n("ry")))
            Case "line"
                path.MoveTo(n("x1"), n("y1"))
                path.LineTo(n("x2"), n("y2"))
            Case Else
                Return Nothing
        End Select
        Return path
    End Function

    ''' <summary>
    ''' Millimetres per user unit: the root's width over its viewBox width, else 1.
    ''' </summary>
    Private Function UnitScaleMm(root As XElement) As Double
        Dim viewBox = Numbers(CStr(root.Attribute("viewBox")))
        If viewBox.Count = 4 AndAlso viewBox(2) > 0 Then
            Dim m = Regex.Match(If(CStr(root.Attribute("width")), ""), "^\s*([0-9.+\-eE]+)\s*(in|mm|cm|px)?", RegexOptions.IgnoreCase)
            Dim value As Double
            If m.Success AndAlso Double.TryParse(m.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso value > 0 Then
                Return value * MillimetresPerUnit(m.Groups(2).Value) / viewBox(2)
            End If
        End If
        Return 1.0
    End Function

    ''' <summary>
    ''' A unitless, px or other length is read at 96 pixels per inch.
    ''' </summary>
    Private Function MillimetresPerUnit(unit As String) As Double
        Select Case unit.ToLowerInvariant()
            Case "in" : Return 25.4
            Case "cm" : Return 10
            Case "mm" : Return 1
            Case Else : Return 25.4 / 96.0
        End Select
    End Function

    Private Function Numbers(text As String) As List(Of Double)
        Return Regex.Matches(If(text, ""), "[-+]?(?:\d*\.\d+|\d+\.?)(?:[eE][-+]?\d+)?").
            Select(Function(m) Double.Parse(m.Value, CultureInfo.InvariantCulture)).ToList()
    End Function
End Module
