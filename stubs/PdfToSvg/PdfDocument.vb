' Stand-in for the PdfToSvg library, which is not served here: a small replacement with only the
' members SyveLin calls (PdfDocument.Open, Pages, SaveAsSvg). It hands the PDF reading on to
' PdfPig and writes each page's vector paths as SVG path elements in PDF points.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports UglyToad.PdfPig.Core

Namespace PdfToSvg

    Public NotInheritable Class PdfDocument
        Implements IDisposable

        Private ReadOnly document As UglyToad.PdfPig.PdfDocument

        Private Sub New(document As UglyToad.PdfPig.PdfDocument)
            Me.document = document
        End Sub

        Public Shared Function Open(path As String) As PdfDocument
            Return New PdfDocument(UglyToad.PdfPig.PdfDocument.Open(path))
        End Function

        ''' <summary>
        ''' Pages are read one at a time as the caller enumerates them.
        ''' </summary>
        Public ReadOnly Iterator Property Pages As IEnumerable(Of PdfPage)
            Get
                For Each page In document.GetPages()
                    Yield New PdfPage(page)
                Next
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            document.Dispose()
        End Sub
    End Class

    Public NotInheritable Class PdfPage
        Private ReadOnly page As UglyToad.PdfPig.Content.Page

        Friend Sub New(page As UglyToad.PdfPig.Content.Page)
            Me.page = page
        End Sub

        ''' <summary>
        ''' Writes an SVG whose viewBox "0 0 W H" is the page size in points. PDF's y runs up from
        ''' the bottom of the page, so it is flipped for SVG, whose y runs down. Clipping paths are
        ''' not drawn and are left out.
        ''' </summary>
        Public Sub SaveAsSvg(path As String)
            Dim box = page.MediaBox.Bounds
            Dim width = box.Width, height = box.Height
            Dim svg As XNamespace = "http://www.w3.org/2000/svg"
            Dim root As New XElement(svg + "svg",
                New XAttribute("width", Num(width) & "pt"),
                New XAttribute("height", Num(height) & "pt"),
                New XAttribute("viewBox", $"0 0 {Num(width)} {Num(height)}"))

            For Each pdfPath In page.Paths
                If pdfPath.IsClipping Then Continue For
                Dim d As New StringBuilder()
                For Each subpath In pdfPath
                    For Each pathCommand In subpath.Commands
                        AppendCommand(d, pathCommand, box.Left, box.Bottom, height)
                    Next
                Next
                If d.Length = 0 Then Continue For
                root.Add(New XElement(svg + "path",
                    New XAttribute("d", d.ToString().Trim()),
                    New XAttribute("fill", If(pdfPath.IsFilled, "black", "none")),
                    New XAttribute("stroke", If(pdfPath.IsStroked, "black", "none"))))
            Next

            File.WriteAllText(path, New XDocument(root).ToString(), New UTF8Encoding(False))
        End Sub

        Private Shared Sub AppendCommand(d As StringBuilder, command As PdfSubpath.IPathCommand, left As Double, bottom As Double, height As Double)
            Dim toSvg = Function(p As PdfPoint) $"{Num(p.X - left)} {Num(height - (p.Y - bottom))}"
            Select Case True
                Case TypeOf command Is PdfSubpath.Move
                    d.Append("M").Append(toSvg(DirectCast(command, PdfSubpath.Move).Location)).Append(" "c)
                Case TypeOf command Is PdfSubpath.Line
                    Dim line = DirectCast(command, PdfSubpath.Line)
                    d.Append("L").Append(toSvg(line.To)).Append(" "c)
                Case TypeOf command Is PdfSubpath.CubicBezierCurve
                    Dim curve = DirectCast(command, PdfSubpath.CubicBezierCurve)
                    d.Append("C").Append(toSvg(curve.FirstControlPoint)).Append(" "c).
                      Append(toSvg(curve.SecondControlPoint)).Append(" "c).Append(toSvg(curve.EndPoint)).Append(" "c)
                Case TypeOf command Is PdfSubpath.QuadraticBezierCurve
                    Dim curve = DirectCast(command, PdfSubpath.QuadraticBezierCurve)
                    d.Append("Q").Append(toSvg(curve.ControlPoint)).Append(" "c).Append(toSvg(curve.EndPoint)).Append(" "c)
                Case TypeOf command Is PdfSubpath.Close
                    d.Append("Z ")
            End Select
        End Sub

        Private Shared Function Num(value As Double) As String
            Return value.ToString("0.####", CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
