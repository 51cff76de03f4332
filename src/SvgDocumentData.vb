' Loads an SVG file, or an SVG produced from a PDF, into a millimetre-based model holding the
' source bytes, a copy of the root element, the page size and a list of drawable shapes. Both
' loaders parse the text with LINQ to XML and work out a millimetres-per-user-unit scale and a
' page size. They then pass the root and that scale to ReadGraphicParts. It converts each
' supported shape element to path data, parses it as a WPF Geometry, and keeps shapes whose bounds
' have positive width and height. Numbers and lengths are parsed with the invariant culture
' throughout.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml.Linq

Public Class SvgDocumentData
    Public Property FilePath As String = ""
    Public Property SourceBytes As Byte() = Array.Empty(Of Byte)()
    Public Property Root As XElement = Nothing
    Public Property WidthMm As Double
    Public Property HeightMm As Double
    ''' <summary>
    ''' Millimetres per SVG user unit. Load falls back to 1.0 when the viewBox or width gives no
    ''' usable ratio.
    ''' </summary>
    Public Property UnitScaleMm As Double
    Public Property Parts As New List(Of SvgVectorPart)()

    Public Shared Function Load(filePath As String) As SvgDocumentData
        ' The file is read twice: the raw bytes are kept unchanged in SourceBytes, while the text
        ' is what gets parsed.
        Dim bytes = File.ReadAllBytes(filePath)
        Dim text = File.ReadAllText(filePath)
        Dim doc = XDocument.Parse(text, LoadOptions.PreserveWhitespace)
        If doc.Root Is Nothing Then Throw New InvalidDataException("SVG root not found.")

        Dim root = doc.Root
        Dim scale = GetUnitScaleMm(root)
        Dim size = GetPhysicalSizeMm(root, scale)
        Dim parts = ReadGraphicParts(root, scale)

        If parts.Count = 0 Then
            Throw New InvalidDataException("No visible SVG vector parts were found. Supported: path, polygon, polyline, rect, circle, ellipse, line.")
        End If

        ' Root is a deep copy made by the XElement constructor, so later edits to it do not reach
        ' the parsed document.
        Return New SvgDocumentData With {
            .FilePath = filePath,
            .SourceBytes = bytes,
            .Root = New XElement(root),
            .WidthMm = size.Item1,
            .HeightMm = size.Item2,
            .UnitScaleMm = scale,
            .Parts = parts
        }
    End Function

    Public Shared Function LoadPdfConverted(svgFilePath As String, originalPdfPath As String) As SvgDocumentData
        Dim text = File.ReadAllText(svgFilePath)
        Dim doc = XDocument.Parse(text, LoadOptions.PreserveWhitespace)
        If doc.Root Is Nothing Then Throw New InvalidDataException("Converted PDF SVG root not found.")

        Dim root = doc.Root
        ' PDF user units are points (1/72 inch), so the scale is fixed at about 0.3528 mm per unit
        ' whatever the width and height attributes say.
        Const scale As Double = 25.4 / 72.0

        Dim viewBox = ParseNumbers(If(CStr(root.Attribute("viewBox")), ""))
        Dim wMm, hMm As Double

        ' For example, viewBox "0 0 612 792" gives 215.9 by 279.4 mm, which is written back as
        ' width="215.9mm" and height="279.4mm".
        If viewBox.Count = 4 AndAlso viewBox(2) > 0 AndAlso viewBox(3) > 0 Then
            wMm = viewBox(2) * scale
            hMm = viewBox(3) * scale
            root.SetAttributeValue("width", wMm.ToString("0.########", CultureInfo.InvariantCulture) & "mm")
            root.SetAttributeValue("height", hMm.ToString("0.########", CultureInfo.InvariantCulture) & "mm")
        Else
            ' With no valid viewBox, the existing width and height are converted to millimetres; a
            ' missing or unparseable value stays 0 and that attribute is left untouched.
            wMm = ParseLengthMm(If(CStr(root.Attribute("width")), ""))
            hMm = ParseLengthMm(If(CStr(root.Attribute("height")), ""))

            If wMm > 0 Then
                root.SetAttributeValue("width", wMm.ToString("0.########", CultureInfo.InvariantCulture) & "mm")
            End If

            If hMm > 0 Then
                root.SetAttributeValue("height", hMm.ToString("0.########", CultureInfo.InvariantCulture) & "mm")
            End If
        End If

        ' Unlike Load, SourceBytes here holds the edited document re-serialized as UTF-8, and
        ' FilePath is set to the PDF path rather than the SVG path.
        Dim convertedText = doc.ToString(SaveOptions.DisableFormatting)
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(convertedText)
        Dim parts = ReadGraphicParts(root, scale)

        If parts.Count = 0 Then
            Throw New InvalidDataException("No cuttable vector paths were found in this PDF.")
        End If

        Return New SvgDocumentData With {
        .FilePath = originalPdfPath,
        .SourceBytes = bytes,
        .Root = New XElement(root),
        .WidthMm = wMm,
        .HeightMm = hMm,
        .UnitScaleMm = scale,
        .Parts = parts
    }
    End Function

    Private Shared Function ReadGraphicParts(root As XElement, scale As Double) As List(Of SvgVectorPart)
        ' If any g element has an id containing "Layer", only the first such group is scanned;
        ' otherwise the whole tree is scanned.
        Dim layer = root.Descendants().FirstOrDefault(Function(g) g.Name.LocalName.Equals("g", StringComparison.OrdinalIgnoreCase) AndAlso If(CStr(g.Attribute("id")), "").Contains("Layer", StringComparison.OrdinalIgnoreCase))
        Dim source = If(layer IsNot Nothing, layer.Descendants(), root.Descendants())
        Dim shapeNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"path", "polygon", "polyline", "rect", "circle", "ellipse", "line"}
        Dim result As New List(Of SvgVectorPart)
        Dim index = 0

        For Each elem In source
            Dim name = elem.Name.LocalName
            If Not shapeNames.Contains(name) Then Continue For
            ' The defs/symbol/clipPath/mask filter applies only in whole-tree mode; inside a
            ' chosen layer, every shape is taken.
            If layer Is Nothing AndAlso elem.Ancestors().Any(Function(a) IsBlockedContainer(a.Name.LocalName)) Then Continue For

            Dim d = ShapeToPathD(elem)
            If String.IsNullOrWhiteSpace(d) Then Continue For

            ' The index counts every shape with non-blank path data, including ones dropped below,
            ' so Index values can have gaps: if the second shape fails to parse, the parts are
            ' numbered 1 and 3.
            index += 1
            Try
                Dim geom = Geometry.Parse(d)
                Dim b = geom.Bounds
                ' Zero width or zero height drops the shape, so a purely horizontal or vertical
                ' line or path is never kept.
                If b.IsEmpty OrElse b.Width <= 0 OrElse b.Height <= 0 Then Continue For

                ' WidthMm and HeightMm are the geometry's bounds in the element's own coordinates
                ' multiplied by the scale.
                result.Add(New SvgVectorPart With {
                    .Index = index,
                    .Element = New XElement(elem),
                    .Geometry = geom,
                    .UnitScaleMm = scale,
                    .WidthMm = b.Width * scale,
                    .HeightMm = b.Height * scale
                })
            Catch ex As Exception
            End Try
        Next
        Return result
    End Function

    Private Shared Function IsBlockedContainer(name As String) As Boolean
        Return name.Equals("defs", StringComparison.OrdinalIgnoreCase) OrElse
               name.Equals("symbol", StringComparison.OrdinalIgnoreCase) OrElse
               name.Equals("clipPath", StringComparison.OrdinalIgnoreCase) OrElse
               name.Equals("mask", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns SVG path mini-language for one shape element; an empty string tells the caller to
    ''' skip the shape.
    ''' </summary>
    Private Shared Function ShapeToPathD(elem As XElement) As String
        Dim name = elem.Name.LocalName.ToLowerInvariant()
        Select Case name
            Case "path"
                Return If(CStr(elem.Attribute("d")), "").Trim()
            Case "polygon", "polyline"
                Dim nums = ParseNumbers(If(CStr(elem.Attribute("points")), ""))
                ' Fewer than two coordinate pairs gives no path, and an odd trailing number is
                ' ignored by the check inside the loop.
                If nums.Count < 4 Then Return ""
                Dim sb As New System.Text.StringBuilder()
                sb.AppendFormat(CultureInfo.InvariantCulture, "M{0} {1}", nums(0), nums(1))
                For j = 2 To nums.Count - 1 Step 2
                    If j + 1 >= nums.Count Then Exit For
                    sb.AppendFormat(CultureInfo.InvariantCulture, " L{0} {1}", nums(j), nums(j + 1))
                Next
                If name = "polygon" Then sb.Append(" Z")
                Return sb.ToString()
            Case "rect"
                Dim x = NumAttr(elem, "x"), y = NumAttr(elem, "y"), w = NumAttr(elem, "width"), h = NumAttr(elem, "height")
                If w <= 0 OrElse h <= 0 Then Return ""
                ' For example, x=10, y=20, width=30, height=5 gives "M10 20 H40 V25 H10 Z"; corner
                ' rounding attributes are not read.
                Return String.Format(CultureInfo.InvariantCulture, "M{0} {1} H{2} V{3} H{0} Z", x, y, x + w, y + h)
            Case "circle"
                Return EllipsePath(NumAttr(elem, "cx"), NumAttr(elem, "cy"), NumAttr(elem, "r"), NumAttr(elem, "r"))
            Case "ellipse"
                Return EllipsePath(NumAttr(elem, "cx"), NumAttr(elem, "cy"), NumAttr(elem, "rx"), NumAttr(elem, "ry"))
            Case "line"
                Return String.Format(CultureInfo.InvariantCulture, "M{0} {1} L{2} {3}", NumAttr(elem, "x1"), NumAttr(elem, "y1"), NumAttr(elem, "x2"), NumAttr(elem, "y2"))
            Case Else
                Return ""
        End Select
    End Function

    Private Shared Function EllipsePath(cx As Double, cy As Double, rx As Double, ry As Double) As String
        If rx <= 0 OrElse ry <= 0 Then Return ""
        ' Two half-ellipse arcs run from the leftmost point to the rightmost and back. For
        ' example, cx=50, cy=50, r=10 gives "M40 50 A10 10 0 1 0 60 50 A10 10 0 1 0 40 50 Z".
        Return String.Format(CultureInfo.InvariantCulture, "M{0} {1} A{2} {3} 0 1 0 {4} {1} A{2} {3} 0 1 0 {0} {1} Z", cx - rx, cy, rx, ry, cx + rx)
    End Function

    ''' <summary>
    ''' Only the first number in the attribute is used, so "5mm" reads as 5. A missing attribute, or
    ''' one with no number, reads as 0.
    ''' </summary>
    Private Shared Function NumAttr(elem As XElement, name As String) As Double
        Dim nums = ParseNumbers(If(CStr(elem.Attribute(name)), ""))
        If nums.Count = 0 Then Return 0
        Return nums(0)
    End Function

    Private Shared Function ParseNumbers(text As String) As List(Of Double)
        Dim list As New List(Of Double)
        ' Matches forms such as "-.5", "3." and "1e-3" and skips everything else. "10,20 30"
        ' yields 10, 20, 30, and "1.5.5" yields 1.5 and .5.
        For Each numberMatch As Match In Regex.Matches(If(text, ""), "[-+]?(?:\d*\.\d+|\d+\.?)(?:[eE][-+]?\d+)?")
            Dim v As Double
            If Double.TryParse(numberMatch.Value, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then list.Add(v)
        Next
        Return list
    End Function

    ''' <summary>
    ''' The ratio is physical width over viewBox width. For example, width="210mm" with viewBox
    ''' width 793.7 gives about 0.2646 mm per unit.
    ''' </summary>
    Private Shared Function GetUnitScaleMm(root As XElement) As Double
        Dim nums = ParseNumbers(If(CStr(root.Attribute("viewBox")), ""))
        If nums.Count = 4 AndAlso nums(2) > 0 Then
            Dim width = ParseLengthMm(If(CStr(root.Attribute("width")), ""))
            If width > 0 Then Return width / nums(2)
        End If
        Return 1.0
    End Function

    Private Shared Function GetPhysicalSizeMm(root As XElement, scale As Double) As Tuple(Of Double, Double)
        Dim w = ParseLengthMm(If(CStr(root.Attribute("width")), ""))
        Dim h = ParseLengthMm(If(CStr(root.Attribute("height")), ""))
        Dim vb = ParseNumbers(If(CStr(root.Attribute("viewBox")), ""))
        ' A missing dimension falls back to the viewBox size times the scale. With neither the
        ' attribute nor a viewBox, it stays 0.
        If w <= 0 AndAlso vb.Count = 4 Then w = vb(2) * scale
        If h <= 0 AndAlso vb.Count = 4 Then h = vb(3) * scale
        Return Tuple.Create(w, h)
    End Function

    Private Shared Function ParseLengthMm(value As String) As Double
        If String.IsNullOrWhiteSpace(value) Then Return 0
        ' A unitless value is taken as CSS pixels at 96 per inch, so "96" becomes 25.4 mm. A
        ' captured string that TryParse rejects, such as "1.2.3", returns 0.
        Dim m = Regex.Match(value, "^\s*([0-9.+\-eE]+)\s*(in|mm|cm|pt|px)?", RegexOptions.IgnoreCase)
        If Not m.Success Then Return 0
        Dim n As Double
        If Not Double.TryParse(m.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return 0
        Select Case m.Groups(2).Value.ToLowerInvariant()
            Case "in" : Return n * 25.4
            Case "cm" : Return n * 10
            Case "mm" : Return n
            Case "pt" : Return n * 25.4 / 72.0
            Case Else : Return n * 25.4 / 96.0
        End Select
    End Function
End Class
