' Turns the current nesting plan into a one-page vector PDF and launches the external nesting
' engine. ExportNestedPdf reads the shared currentSvg and currentPlan fields and flattens each
' placed part's geometry. It maps every point through TransformPdfPoint into page points and
' passes the finished content stream to WriteSimplePdf, which writes the file objects,
' cross-reference table and trailer itself. RunNestWorkerAsync chooses an executable or a Python
' script located by FindNestEngineFile and runs it through RunNestProcessAsync, piping the SVG
' bytes to standard input. ExtractJsonResult can then pick the last JSON object line out of such
' output.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Media
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Xml.Linq

Partial Public Class MainWindow
    Inherits Window

#Region "PDF Export"

    ''' <summary>
    ''' Returns without writing when no SVG or plan is loaded. The page is the used length by the
    ''' strip width, each clamped to at least 1 mm. With includeOptional and at least one optional
    ''' placement, minY becomes minus the optional strip height and the page grows by that amount.
    ''' For example, width 500 with optional height 80 gives minY -80 and a 580 mm page height.
    ''' </summary>
    Private Sub ExportNestedPdf(fileName As String, includeOptional As Boolean)
        If currentSvg Is Nothing OrElse currentPlan Is Nothing Then
            Return
        End If
        Const mmToPt As Double = 72.0 / 25.4
        Dim minY = If(includeOptional AndAlso currentPlan.OptionalCount > 0, -currentPlan.OptionalHeightMm, 0.0)
        Dim lenMm = Math.Max(1.0, currentPlan.UsedLengthMm)
        Dim widMm = Math.Max(1.0, If(includeOptional, currentPlan.WidthMm - minY, currentPlan.WidthMm))
        Dim pageW = lenMm * mmToPt
        Dim pageH = widMm * mmToPt
        ' Build PDF content stream (black filled paths)
        Dim sb As New StringBuilder()
        ' The graphics state is saved with q and restored by the closing Q, and 0 0 0 rg sets a
        ' black fill for every path.
        sb.AppendLine("q")
        sb.AppendLine("0 0 0 rg")
        For Each pl In currentPlan.Placements
            ' As in the SVG export, a placement in the optional strip at negative Y is optional too.
            If Not includeOptional AndAlso (String.Equals(pl.Area, "optional", StringComparison.OrdinalIgnoreCase) OrElse pl.YMm < 0) Then
                Continue For
            End If
            ' Parts are matched by their index, which the worker returns as sourceIndex. Placements
            ' without a matching part or geometry are skipped.
            Dim part = currentSvg.Parts.FirstOrDefault(Function(p) p.Index = pl.SourceIndex)
            If part Is Nothing OrElse part.Geometry Is Nothing Then
                Continue For
            End If
            ' Curves are flattened into straight pieces, so only LineSegment and PolyLineSegment
            ' need handling below. Any other segment kind is not written.
            Dim flat = part.Geometry.GetFlattenedPathGeometry(0.35, ToleranceType.Absolute)
            Dim angRad = pl.Angle * Math.PI / 180.0
            Dim cosA = Math.Cos(angRad)
            Dim sinA = Math.Sin(angRad)
            ' Rotation turns the geometry about its origin, so the rotated bounds' corner is
            ' subtracted to move that corner onto XMm, YMm. For example, bounds X -10 with XMm 50
            ' gives a 60 mm shift.
            Dim bounds = part.GetRotatedBoundsMm(pl.Angle)
            Dim localOffX = pl.XMm - bounds.X
            Dim localOffY = pl.YMm - bounds.Y
            Dim sc = part.UnitScaleMm
            ' Each figure starts a subpath with m and continues with l, and closed figures get h.
            ' All figures of one part are filled by a single f*, and the even-odd rule leaves
            ' nested figures such as holes unfilled.
            For Each f In flat.Figures
                Dim pt = TransformPdfPoint(f.StartPoint, sc, cosA, sinA, localOffX, localOffY, minY, widMm, mmToPt)
                sb.AppendFormat(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} m" & vbLf, pt.X, pt.Y)
                For Each seg In f.Segments
                    If TypeOf seg Is LineSegment Then
                        Dim ls = CType(seg, LineSegment)
                        Dim pt2 = TransformPdfPoint(ls.Point, sc, cosA, sinA, localOffX, localOffY, minY, widMm, mmToPt)
                        sb.AppendFormat(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} l" & vbLf, pt2.X, pt2.Y)
                    ElseIf TypeOf seg Is PolyLineSegment Then
                        Dim polyLine = CType(seg, PolyLineSegment)
                        For Each pt2 In polyLine.Points
                            Dim px = TransformPdfPoint(pt2, sc, cosA, sinA, localOffX, localOffY, minY, widMm, mmToPt)
                            sb.AppendFormat(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} l" & vbLf, px.X, px.Y)
                        Next
                    End If
                Next
                If f.IsClosed Then
                    sb.AppendLine("h")
                End If
            Next
            sb.AppendLine("f*")
        Next
        sb.AppendLine("Q")
        WriteSimplePdf(fileName, pageW, pageH, sb.ToString())
    End Sub

    ''' <summary>
    ''' Scales to millimetres, rotates by the cosine/sine pair and adds the offset. It then converts
    ''' to points and flips Y, because the PDF origin is bottom-left. Subtracting minY brings the
    ''' optional strip inside the page: with minY -80 and height 580, ym -80 maps to the top edge
    ''' (580 mm) and ym 500 maps to 0.
    ''' </summary>
    Private Shared Function TransformPdfPoint(p As Point, sc As Double, c As Double, s As Double, tx As Double, ty As Double,
                                              minY As Double, pageHeightMm As Double, ptPerMm As Double) As Point
        Dim xm = p.X * sc * c - p.Y * sc * s + tx
        Dim ym = p.X * sc * s + p.Y * sc * c + ty
        Dim xp = xm * ptPerMm
        Dim yp = (pageHeightMm - (ym - minY)) * ptPerMm
        Return New Point(xp, yp)
    End Function

    ''' <summary>
    ''' Writes exactly four objects in a fixed order: catalog 1, page tree 2, page 3 and content
    ''' stream 4. References such as /Pages 2 0 R and /Contents 4 0 R rely on that numbering.
    ''' </summary>
    Private Shared Sub WriteSimplePdf(fileName As String, pageWidthPt As Double, pageHeightPt As Double, contentText As String)
        Dim contentBytes = Encoding.ASCII.GetBytes(contentText)
        Dim objects As New List(Of Byte())()
        objects.Add(Encoding.ASCII.GetBytes("<< /Type /Catalog /Pages 2 0 R >>"))
        objects.Add(Encoding.ASCII.GetBytes("<< /Type /Pages /Kids [3 0 R] /Count 1 >>"))
        objects.Add(Encoding.ASCII.GetBytes(String.Format(CultureInfo.InvariantCulture,
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.###} {1:0.###}] /Resources << >> /Contents 4 0 R >>", pageWidthPt, pageHeightPt)))
        ' /Length must equal the byte count of the stream data, so it is taken from the ASCII
        ' bytes rather than from the string.
        Dim contentHeader = Encoding.ASCII.GetBytes("<< /Length " & contentBytes.Length.ToString(CultureInfo.InvariantCulture) & ">>" & vbLf & "stream" & vbLf)
        Dim contentFooter = Encoding.ASCII.GetBytes(vbLf & "endstream")
        Using ms As New MemoryStream()
            ms.Write(contentHeader, 0, contentHeader.Length)
            ms.Write(contentBytes, 0, contentBytes.Length)
            ms.Write(contentFooter, 0, contentFooter.Length)
            objects.Add(ms.ToArray())
        End Using
        Using pdfStream As New MemoryStream()
            Dim header = Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & "%TELVITIA" & vbLf)
            pdfStream.Write(header, 0, header.Length)
            ' The leading placeholder makes offsets(i) line up with object number i. Xref entry 0
            ' is the free entry written below.
            Dim offsets = New List(Of Long)() From {0L}
            For i = 0 To objects.Count - 1
                offsets.Add(pdfStream.Position)
                Dim objectHeader = Encoding.ASCII.GetBytes((i + 1).ToString(CultureInfo.InvariantCulture) & " 0 obj" & vbLf)
                pdfStream.Write(objectHeader, 0, objectHeader.Length)
                pdfStream.Write(objects(i), 0, objects(i).Length)
                Dim objectFooter = Encoding.ASCII.GetBytes(vbLf & "endobj" & vbLf)
                pdfStream.Write(objectFooter, 0, objectFooter.Length)
            Next
            Dim xrefPos = pdfStream.Position
            Dim xrefHead = Encoding.ASCII.GetBytes("xref" & vbLf & "0 " & (objects.Count + 1).ToString(CultureInfo.InvariantCulture) & vbLf)
            pdfStream.Write(xrefHead, 0, xrefHead.Length)
            Dim zero = Encoding.ASCII.GetBytes("0000000000 65535 f " & vbLf)
            pdfStream.Write(zero, 0, zero.Length)
            For i = 1 To objects.Count
                ' Each xref line is exactly 20 bytes: a 10-digit offset, a space, a 5-digit
                ' generation, a space, n, a space and a line feed. Readers rely on this fixed
                ' width.
                Dim line = Encoding.ASCII.GetBytes(offsets(i).ToString("0000000000", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
                pdfStream.Write(line, 0, line.Length)
            Next
            ' startxref holds the byte position of the xref keyword, which was captured before the
            ' table was written.
            Dim trailer = Encoding.ASCII.GetBytes("trailer" & vbLf & "<< /Size " & (objects.Count + 1).ToString(CultureInfo.InvariantCulture) &
                                                   " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xrefPos.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF")
            pdfStream.Write(trailer, 0, trailer.Length)
            File.WriteAllBytes(fileName, pdfStream.ToArray())
        End Using
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Parses with the invariant culture, so a comma decimal separator fails. Zero, negative and
    ''' unparsable input return False, although value may still hold the parsed number.
    ''' </summary>
    Private Shared Function TryPositiveDouble(text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso value > 0
    End Function

    ''' <summary>
    ''' Scans lines from the end and returns the last one shaped like a one-line JSON object, so
    ''' earlier progress text is skipped. If no line matches, the whole trimmed output is returned,
    ''' and null input gives an empty string.
    ''' </summary>
    Private Shared Function ExtractJsonResult(output As String) As String
        Dim lines = (If(output, String.Empty)).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        For i = lines.Length - 1 To 0 Step -1
            Dim line = lines(i).Trim()
            If line.StartsWith("{") AndAlso line.EndsWith("}") Then
                Return line
            End If
        Next
        Return (If(output, String.Empty)).Trim()
    End Function

    ''' <summary>
    ''' Looks only in the NestEngine folder under the application base directory and returns Nothing
    ''' when the file is absent.
    ''' </summary>
    Private Shared Function FindNestEngineFile(fileName As String) As String
        Dim local = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NestEngine", fileName)
        If File.Exists(local) Then
            Return local
        End If
        Return Nothing
    End Function

#End Region

#Region "Nesting"

    ''' <summary>
    ''' Both output streams start reading before any input is written, so the child cannot stall on
    ''' a full output pipe while this side is still writing. Closing standard input signals end of
    ''' data. If Start throws, for example because the program is missing, the exception reaches the
    ''' caller.
    ''' </summary>
    Private Shared Async Function RunNestProcessAsync(fileName As String, arguments As IEnumerable(Of String), inputBytes As Byte()) As Task(Of ProcessResult)
        Dim psi As New ProcessStartInfo With {
            .FileName = fileName,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardInput = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        For Each arg In arguments
            psi.ArgumentList.Add(arg)
        Next

        Using p As New Process()
            p.StartInfo = psi
            p.Start()
            Dim outputTask = p.StandardOutput.ReadToEndAsync()
            Dim errorTask = p.StandardError.ReadToEndAsync()
            Await p.StandardInput.BaseStream.WriteAsync(inputBytes, 0, inputBytes.Length)
            Await p.StandardInput.BaseStream.FlushAsync()
            p.StandardInput.Close()
            Await p.WaitForExitAsync()
            Return New ProcessResult() With {
                .ExitCode = p.ExitCode,
                .StdOut = Await outputTask,
                .StdErr = Await errorTask
            }
        End Using
    End Function

    ''' <summary>
    ''' Eight variations pair an angle order with a cell value. The index is the absolute value
    ''' modulo 8, so 9 and -1 both pick index 1: angles 90,0,270,180 with cell 5.
    ''' </summary>
    Private Shared Async Function RunNestWorkerAsync(sourceSvgBytes As Byte(), indices As String, widthMm As Double, lengthMm As Double, gapMm As Double, variation As Integer) As Task(Of ProcessResult)
        Dim workerPath = FindNestEngineFile("ar_nest_worker.exe")
        Dim nestPlanScript = FindNestEngineFile("ar_nest_plan.py")

        Dim rotSets = {"0,90,180,270", "90,0,270,180", "180,270,0,90", "270,180,90,0", "0,270,90,180", "90,180,0,270", "180,0,270,90", "270,90,180,0"}
        Dim cells = {"5", "5", "5", "5", "4", "4", "6", "6"}
        Dim vi = Math.Abs(variation) Mod rotSets.Length

        Dim workerArgs As New List(Of String) From {
            "--stdin-svg",
            "--indices", indices,
            "--width", widthMm.ToString(CultureInfo.InvariantCulture),
            "--max-length", lengthMm.ToString(CultureInfo.InvariantCulture),
            "--gap", gapMm.ToString(CultureInfo.InvariantCulture),
            "--angles", rotSets(vi),
            "--cell", cells(vi)
        }
        ' The executable is preferred. Otherwise the script runs with the same arguments under
        ' python, and if that call throws, under py -3. When neither file exists,
        ' FileNotFoundException is thrown.
        If String.IsNullOrWhiteSpace(workerPath) = False Then
            Return Await RunNestProcessAsync(workerPath, workerArgs, sourceSvgBytes)
        ElseIf String.IsNullOrWhiteSpace(nestPlanScript) = False Then
            Dim scriptArgs As New List(Of String) From {nestPlanScript}
            scriptArgs.AddRange(workerArgs)
            Dim pythonFailed = False
            Try
                Return Await RunNestProcessAsync("python", scriptArgs, sourceSvgBytes)
            Catch
                pythonFailed = True
            End Try
            If pythonFailed Then
                Dim pyArgs As New List(Of String) From {"-3", nestPlanScript}
                pyArgs.AddRange(workerArgs)
                Return Await RunNestProcessAsync("py", pyArgs, sourceSvgBytes)
            End If
        End If
        Throw New FileNotFoundException("NestEngine\\ar_nest_worker.exe was not found beside the application.")
    End Function

#End Region

End Class
