' Handles the machine-cut side of the studio window: a button handler picks a cutter routine by
' the chosen machine name, and the Cameo 4 routine turns canvas paths into a JSON job for an
' external bridge program. Before sending, the Cameo routine needs a second press: the first one
' sets the canvas to the Cameo cut area. After that it checks the Force, Speed, Depth and Passes
' fields, builds and mirrors the mm paths, and asks for confirmation. The job then goes out
' through RunBridgeAsync, and a nonzero exit code becomes an exception that the click handler
' reports.
Option Strict Off
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32

Partial Public Class CuttingStudioWindow
    Inherits Window

    ' Convert selected path pixel coordinates to mm coordinates.
    ' mirrorX=True flips left/right across the paths' horizontal extent.
    Private Shared Function PathsPixelsToMm(paths As IEnumerable(Of List(Of Point)), Optional mirrorX As Boolean = False) As List(Of List(Of Point))
        ' Pixel paths are flattened so that minX and maxX span every path together, not each path
        ' alone. With no points at all, the result is an empty list.
        Dim pixelPoints = paths.SelectMany(Function(x) x).ToList()
        If pixelPoints.Count = 0 Then Return New List(Of List(Of Point))()
        Dim minX = pixelPoints.Min(Function(p) p.X)
        Dim maxX = pixelPoints.Max(Function(p) p.X)
        ' X is measured from minX, or from maxX when mirrored, and Y from zero. For example, with
        ' minX 100, maxX 400 and 4 pixels per mm, a point at x=100 maps to 0 mm normally and 75 mm
        ' mirrored, plus CutOriginXmm.
        Return paths.Select(Function(path) path.Select(Function(p) New Point(If(mirrorX, (maxX - p.X) / PixelsPerMm + CutOriginXmm, (p.X - minX) / PixelsPerMm + CutOriginXmm), p.Y / PixelsPerMm + CutOriginYmm)).ToList()).ToList()
    End Function

    Private Shared Function FindBridgeFile(folderName As String, fileName As String) As String
        ' The application's base directory is checked first.
        Dim preferred = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folderName, fileName)
        If File.Exists(preferred) Then Return preferred

        ' Then the base directory itself and up to six parent directories are walked, stopping
        ' early at the filesystem root. Nothing is returned if no candidate exists.
        Dim current = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        For depth = 0 To 6
            If current Is Nothing Then Exit For
            Dim candidate = Path.Combine(current.FullName, folderName, fileName)
            If File.Exists(candidate) Then Return candidate
            current = current.Parent
        Next
        Return Nothing
    End Function

    Private Sub SaveProjectPlaceholder(sender As Object, e As RoutedEventArgs)
        ShowStatus("Project Save will be connected after the editor workflow is approved.")
    End Sub

    Private Sub ExportSvgPlaceholder(sender As Object, e As RoutedEventArgs)
        ShowStatus("Export SVG will be connected after object editing is finalized.")
    End Sub

    Private Sub TestCutPlaceholder(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Test Cut UI is ready. Next we will connect this button to the selected machine driver.", "AR Cutting Studio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub SendToCutPlaceholder(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Cutting Studio design is ready. Machine communication will be connected in the next step.", "AR Cutting Studio", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Every status message replaces the text shown before it.
    ''' </summary>
    Private Sub ShowStatus(message As String)
        statusText.Text = message
    End Sub

    Private Sub RefreshCutAreaBoundaryIfActive()
        ' The cut-area boundary visual is refreshed only after machineBoundaryActivated has been
        ' set.
        If machineBoundaryActivated Then
            EnsureCutAreaBoundaryVisual()
        End If
    End Sub

    ''' <summary>
    ''' Holds a named undo/redo pair as two delegates.
    ''' </summary>
    Private Class StudioDirectAction
        Public Property Name As String
        Public Property UndoAction As Action
        Public Property RedoAction As Action
    End Class

    ''' <summary>
    ''' Holds the pixel-space paths chosen for cutting, with counts of the objects that were kept
    ''' and left out.
    ''' </summary>
    Private Class CutPathBuildResult
        Public Property Paths As New List(Of List(Of Point))
        Public Property IncludedObjects As Integer
        Public Property ExcludedObjects As Integer
    End Class

    ''' <summary>
    ''' Holds the exit code and captured output streams from a bridge run. Both strings default to
    ''' empty.
    ''' </summary>
    Private Class BridgeRunResult
        Public Property ExitCode As Integer
        Public Property StdOut As String = ""
        Public Property StdErr As String = ""
    End Class

#Region "Cameo 4 Bluetooth Cutter Bridge"

    Private Class MimakiMediaSize
        Public Property LengthMm As Double
        Public Property WidthMm As Double
        ''' <summary>
        ''' Keeps the unparsed text alongside the parsed length and width.
        ''' </summary>
        Public Property Raw As String = ""
    End Class

    Private Async Sub MachineCutButton_Click(sender As Object, e As RoutedEventArgs)
        ' With nothing selected, the handler returns before the button is disabled.
        If machineBox.SelectedItem Is Nothing Then Return
        Dim selectedMachine As String = machineBox.SelectedItem.ToString()

        Try
            ' The button stays disabled while a job runs, so it cannot be double-sent. The Finally
            ' block re-enables it on success, on error, and on the unknown-machine Return.
            machineCutButton.IsEnabled = False
            Select Case selectedMachine
                Case "Cameo 4"
                    Await CutCameo4Async()
                Case "Mimaki CG-60AR"
                    Await CutMimakiAsync()
                Case "Graphtec CE6000-120"
                    Await CutGraphtecAsync()
                Case Else
                    Return
            End Select
        Catch ex As Exception
            ' Validation and bridge failures from the cut routines arrive here as exceptions and
            ' are shown in both the status bar and a dialog.
            ShowStatus(selectedMachine & " cut error: " & ex.Message)
            MessageBox.Show(ex.Message, selectedMachine & " - Cut Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            machineCutButton.IsEnabled = True
        End Try
    End Sub

    Private Async Function CutCameo4Async() As Task
        ' This is the first-press setup. It runs when the profile is not yet prepared, or when the
        ' canvas size in mm differs from the Cameo dimensions by more than MinViewZoom. It then
        ' returns so the user can check the layout before pressing again.
        If Not cameoProfilePrepared OrElse Math.Abs(designCanvas.Width / PixelsPerMm - CameoMaxLengthMm) > MinViewZoom OrElse Math.Abs(designCanvas.Height / PixelsPerMm - CameoMaxWidthMm) > MinViewZoom Then
            SetPhysicalCutArea(CameoMaxLengthMm, CameoMaxWidthMm)
            cameoProfilePrepared = True
            ShowStatus("Cameo 4 ready | Cut Area 600 x 300 mm | check layout/settings, then press CUT again")
            MessageBox.Show("CAMEO 4 READY" & Environment.NewLine & Environment.NewLine &
                            "Cut Area: 600 mm LENGTH x 300 mm WIDTH." & Environment.NewLine &
                            "Set Force / Speed / Depth / Passes and make sure all required vectors are inside the Cut Area." & Environment.NewLine &
                            Environment.NewLine & "Press CUT again to send the job.",
                            "Cameo 4 - Page & Settings Ready", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim force As Integer
        ' Each field must parse as an integer within its range, or the whole job is aborted with
        ' an exception.
        If Not Int32.TryParse(forceBox.Text, force) OrElse force < 1 OrElse force > 33 Then
            Throw New InvalidOperationException("Cameo Force must be from 1 to 33.")
        End If

        Dim speed As Integer
        If Not Int32.TryParse(speedBox.Text, speed) OrElse speed < 1 OrElse speed > 10 Then
            Throw New InvalidOperationException("Cameo Speed must be from 1 to 10.")
        End If

        Dim depth As Integer
        ' Depth alone allows 0, which is sent as is and shown as unchanged in the confirmation.
        If Not Int32.TryParse(depthBox.Text, depth) OrElse depth < 0 OrElse depth > 10 Then
            Throw New InvalidOperationException("Cameo Depth must be from 0 to 10. Use 0 to keep the current/manual blade setting.")
        End If

        Dim passes As Integer
        If Not Int32.TryParse(passesBox.Text, passes) OrElse passes < 1 OrElse passes > 10 Then
            Throw New InvalidOperationException("Cameo Passes must be from 1 to 10.")
        End If

        ' If no path lies fully inside the cut area, the job fails here, before any dialog
        ' appears.
        Dim buildResult = BuildMachineCutPaths(CameoMaxLengthMm, CameoMaxWidthMm)
        If buildResult.Paths.Count = 0 Then
            Throw New InvalidOperationException("No complete vector path is inside the Cameo 600 x 300 mm Cut Area.")
        End If

        ' Paths are mirrored left to right. The envelope is measured after the conversion, so it
        ' is in mm.
        Dim mmPaths = PathsPixelsToMm(buildResult.Paths, True)
        Dim allPoints = mmPaths.SelectMany(Function(p) p).ToList()
        Dim envelopeWidth = allPoints.Max(Function(p) p.X) - allPoints.Min(Function(p) p.X)
        Dim envelopeHeight = allPoints.Max(Function(p) p.Y) - allPoints.Min(Function(p) p.Y)

        ' Anything other than OK, including closing the dialog, returns without sending.
        If MessageBox.Show("CAMEO 4 CUT" & Environment.NewLine & Environment.NewLine &
                           $"Inside / ready: {buildResult.IncludedObjects} object(s)" & Environment.NewLine &
                           $"Outside / skipped: {buildResult.ExcludedObjects} object(s)" & Environment.NewLine &
                           $"Envelope: {envelopeWidth:0.00} x {envelopeHeight:0.00} mm" & Environment.NewLine &
                           $"Depth: {If(depth = 0, "unchanged", depth.ToString)}  Force: {force}  Speed: {speed}  Passes: {passes}" & Environment.NewLine &
                           Environment.NewLine &
                           "Make sure Cameo 4 is ON, paired by Bluetooth, and Silhouette Studio is closed.",
                           "Cameo 4 - Ready to Cut",
                           MessageBoxButton.OKCancel, MessageBoxImage.Warning) <> MessageBoxResult.OK Then Return

        ' The job is built as a plain dictionary so JsonSerializer writes it as a JSON object. Its
        ' position is the lowest X and Y of the mirrored mm points, and each path becomes a list
        ' of {x, y} objects.
        Dim job As New Dictionary(Of String, Object) From {
            {"model", "CAMEO 4"},
            {"transport", "Bluetooth COM"},
            {"command", "CUT_AREA_PATHS"},
            {"pageLengthMm", CameoMaxLengthMm},
            {"pageWidthMm", CameoMaxWidthMm},
            {"includedObjects", buildResult.IncludedObjects},
            {"excludedObjects", buildResult.ExcludedObjects},
            {"widthMm", envelopeWidth},
            {"heightMm", envelopeHeight},
            {"positionXmm", allPoints.Min(Function(p) p.X)},
            {"positionYmm", allPoints.Min(Function(p) p.Y)},
            {"offsetMm", 0.0},
            {"registrationScan", False},
            {"depth", depth},
            {"force", force},
            {"speed", speed},
            {"passes", passes},
            {"paths", mmPaths.Select(Function(path) path.Select(Function(pt) New Dictionary(Of String, Double) From {{"x", pt.X}, {"y", pt.Y}}).ToList()).ToList()}
        }

        ShowStatus($"Cameo 4: sending {buildResult.IncludedObjects} object(s)...")
        ' The serialized job is handed over together with the bridge folder, the executable and
        ' script names, and the --stdin-job flag.
        Dim result = Await RunBridgeAsync("CameoBridge", "ar_cameo_bridge.exe", "ar_cameo_bridge.py", "--stdin-job", JsonSerializer.Serialize(job))
        If result.ExitCode <> 0 Then
            ' Standard error is preferred as the failure message. Standard output is used only
            ' when standard error is blank.
            Dim bridgeError = If(String.IsNullOrWhiteSpace(result.StdErr), result.StdOut, result.StdErr)
            Throw New InvalidOperationException(bridgeError.Trim())
        End If

        ShowStatus("Cameo 4 cut job sent successfully")
        MessageBox.Show("SUCCESS. Cameo 4 cut job was sent successfully.", "Cameo 4", MessageBoxButton.OK, MessageBoxImage.Information)
    End Function

#End Region

End Class
