' Checks the roll width, gap and max length typed into the window, then hands the imported SVG's
' source bytes and part indexes to an external nest worker. The worker's JSON output becomes a
' NestPlan, which is drawn and unlocks export. The nest button is disabled during the run and
' re-enabled in Finally. The variation counter cycles through 0–7 and moves on only after a
' successful run, so each re-nest asks for the next variation. SvgVectorPart gives a part's
' millimetre bounds at a given rotation, and ProcessResult carries the worker's exit code and
' output streams.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text
Imports System.Text.Json
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports PdfToSvg

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Because this Async Sub is an event handler, nothing above it can observe its exceptions, so
    ''' the Try block handles every worker or parse failure here.
    ''' </summary>
    Private Async Sub AutoNestAsync(sender As Object, e As RoutedEventArgs)
        If currentSvg Is Nothing OrElse currentSvg.Parts.Count = 0 Then
            MessageBox.Show("Import an SVG first.", "SyveLin", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim rollWidth As Double
        If Not TryPositiveDouble(txtRollWidth.Text, rollWidth) Then
            MessageBox.Show("Enter a valid roll width in mm.")
            Return
        End If

        Dim gap As Double
        ' The gap is read with the invariant culture, so a decimal point is expected whatever the
        ' locale; zero is accepted and negatives are rejected.
        If Not Double.TryParse(txtGap.Text, NumberStyles.Float, CultureInfo.InvariantCulture, gap) OrElse gap < 0 Then
            MessageBox.Show("Enter a valid gap in mm.")
            Return
        End If

        Dim maxLength As Double
        If Not TryPositiveDouble(txtMaxLength.Text, maxLength) Then
            MessageBox.Show("Enter a valid max length in mm.")
            Return
        End If

        btnNest.IsEnabled = False
        ' Export stays off until a new plan parses; on failure currentPlan is cleared and export
        ' is not re-enabled, so an earlier plan cannot be exported after an error.
        btnExport.IsEnabled = False

        ' The requested variation is captured before the Await so the status line reports it even
        ' though nestVariation is advanced afterwards; displays are 1-based.
        Dim variation = nestVariation
        StartNestLoading(variation + 1, currentSvg.Parts.Count)

        Try
            ' Parts with Index 0, 3 and 7 produce "0,3,7"; the invariant culture keeps locale
            ' digit formatting out of the list.
            Dim indexText = String.Join(",", currentSvg.Parts.Select(Function(p) p.Index.ToString(CultureInfo.InvariantCulture)))
            Dim result = Await RunNestWorkerAsync(currentSvg.SourceBytes, indexText, rollWidth, maxLength, gap, variation)
            ' A nonzero exit code or empty stdout counts as failure, and the message prefers
            ' stderr, falling back to stdout.
            If result.ExitCode <> 0 OrElse String.IsNullOrWhiteSpace(result.StdOut) Then
                Dim detail = If(String.IsNullOrWhiteSpace(result.StdErr), result.StdOut, result.StdErr)
                Throw New InvalidOperationException("AR Nest worker failed. " & detail.Trim())
            End If

            currentPlan = NestPlan.Parse(ExtractJsonResult(result.StdOut))
            DrawNestPlan(currentPlan)
            btnExport.IsEnabled = True
            ' After variation 7 the counter wraps to 0, so the button reads "Re-Nest #1" again.
            nestVariation = (nestVariation + 1) Mod 8
            btnNest.Content = $"Re-Nest #{nestVariation + 1}"
            txtStatus.Text = $"NEST variation {variation + 1} complete • {currentPlan.Placements.Count} parts • {currentPlan.ElapsedSeconds:0.0}s"
            txtSummary.Text = $"Used length {currentPlan.UsedLengthMm:0} mm • width {currentPlan.WidthMm:0} mm • gap {currentPlan.GapMm:0.##} mm • optional {currentPlan.OptionalCount}"
        Catch ex As Exception
            currentPlan = Nothing
            MessageBox.Show(ex.Message, "AR Nest Error", MessageBoxButton.OK, MessageBoxImage.Error)
            txtStatus.Text = "NEST error"
        Finally
            StopNestLoading()
            btnNest.IsEnabled = True
        End Try
    End Sub

End Class

Public Class LoginResult
    Public Property Success As Boolean
    Public Property Deleted As Boolean = False
    Public Property Message As String = ""
End Class

Public Class ProcessResult
    Public Property ExitCode As Integer
    Public Property StdOut As String = ""
    Public Property StdErr As String = ""
End Class

Public Class NestPlacement
    Public Property RequestId As Integer
    Public Property SourceIndex As Integer
    Public Property Angle As Double
    Public Property XMm As Double
    Public Property YMm As Double
    Public Property Area As String = "cut"
End Class

Public Class NestPlan
    Public Property WidthMm As Double
    Public Property MaxLengthMm As Double
    Public Property GapMm As Double
    Public Property UsedLengthMm As Double
    Public Property OptionalCount As Integer
    Public Property OptionalHeightMm As Double
    Public Property ElapsedSeconds As Double
    ''' <summary>
    ''' Initialised to an empty list, so a plan with no placements still has a usable collection.
    ''' </summary>
    Public Property Placements As New List(Of NestPlacement)

    ''' <summary>
    ''' Every property read here is required; GetProperty throws when a key is missing and GetDouble
    ''' or GetInt32 throw on the wrong JSON kind, and the caller's Catch reports either. Values are
    ''' copied out before the Using disposes the document.
    ''' </summary>
    Public Shared Function Parse(ByVal jsonText As String) As NestPlan
        Using doc = JsonDocument.Parse(jsonText)
            Dim root = doc.RootElement
            Dim plan As New NestPlan With {
                .WidthMm = root.GetProperty("widthMm").GetDouble(),
                .MaxLengthMm = root.GetProperty("maxLengthMm").GetDouble(),
                .GapMm = root.GetProperty("gapMm").GetDouble(),
                .UsedLengthMm = root.GetProperty("usedLengthMm").GetDouble(),
                .OptionalCount = root.GetProperty("optionalCount").GetInt32(),
                .OptionalHeightMm = root.GetProperty("optionalHeightMm").GetDouble(),
                .ElapsedSeconds = root.GetProperty("elapsedSeconds").GetDouble()
            }
            For Each item In root.GetProperty("placements").EnumerateArray()
                plan.Placements.Add(New NestPlacement With {
                    .RequestId = item.GetProperty("requestId").GetInt32(),
                    .SourceIndex = item.GetProperty("sourceIndex").GetInt32(),
                    .Angle = item.GetProperty("angle").GetDouble(),
                    .XMm = item.GetProperty("xMm").GetDouble(),
                    .YMm = item.GetProperty("yMm").GetDouble(),
                    .Area = item.GetProperty("area").GetString()
                })
            Next
            Return plan
        End Using
    End Function
End Class

Public Class SvgVectorPart
    Public Property Index As Integer
    Public Property Element As XElement = Nothing
    Public Property Geometry As Geometry = Nothing
    Public Property UnitScaleMm As Double
    Public Property WidthMm As Double
    Public Property HeightMm As Double

    ''' <summary>
    ''' Working on an unfrozen clone leaves the stored Geometry untouched. Scaling comes first to
    ''' convert to mm, then rotation about the origin, and Bounds is the axis-aligned box of the
    ''' result. For example, a 10×20 box with scale 1 at 90 degrees yields X −20..0, Y 0..10.
    ''' </summary>
    Public Function GetRotatedBoundsMm(ByVal angle As Double) As Rect
        Dim g = Geometry.CloneCurrentValue()
        Dim group As New TransformGroup()
        group.Children.Add(New ScaleTransform(UnitScaleMm, UnitScaleMm))
        group.Children.Add(New RotateTransform(angle))
        g.Transform = group
        Return g.Bounds
    End Function
End Class
