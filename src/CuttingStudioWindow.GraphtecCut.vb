' Prepares the cutter's cut area and sends vector paths to it directly over USB as HP-GL, in two
' presses. On the first press, or whenever the canvas height no longer matches the cutter's
' maximum cut width, it only resizes the cut area, sets graphtecProfilePrepared and stops. On a
' later press it builds the machine paths inside that area, converts them to millimetres and shows
' their bounding envelope. After the user confirms, it sends the paths on a worker thread and
' reports the byte and path counts.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class CuttingStudioWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns early on the first pass and on cancel; any exception from path building or sending
    ''' propagates to the caller through the returned task.
    ''' </summary>
    Private Async Function CutGraphtecAsync() As Task
        ' ============================================================
        '  Graphtec CE6000-120
        '  Direct HP-GL over the Windows USB printer interface
        '  No CutMaster3 is launched.
        ' ============================================================

        If Not graphtecProfilePrepared OrElse Math.Abs((designCanvas.Height / PixelsPerMm) - GraphtecCe6000MaxCutWidthMm) > MinViewZoom Then
            ' Compatibility branch from the CUT-button flow. Pressing CUT
            ' should always prepare the CE6000-120 profile and stop before
            ' sending vectors. This keeps the UI aligned with the machine
            ' limits instead of sending directly from the first CUT press.
            Dim graphtecPhysicalWidthMm As Double = Math.Max(1.0, designCanvas.Width / PixelsPerMm)
            ' The test at the top compares canvas height in millimetres with this same maximum
            ' width, so the next press skips this branch only when the two agree within
            ' MinViewZoom.
            SetPhysicalCutArea(graphtecPhysicalWidthMm, GraphtecCe6000MaxCutWidthMm)

            graphtecProfilePrepared = True
            ShowStatus("Graphtec CE6000-120 selected | width set to 1190 mm | position artwork, then press CUT again")
            System.Windows.MessageBox.Show(
                "GRAPHTEC CE6000-120 CUT AREA READY" & Environment.NewLine & Environment.NewLine &
                "Width has been set to 1190 mm." & Environment.NewLine &
                "Set your item inside the Cut Area, then press CUT again." & Environment.NewLine & Environment.NewLine &
                "Force and Speed remain whatever is set on the Graphtec panel.",
                "Graphtec CE6000-120 - Cut Area Set",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Information)
            ' Nothing is sent on this pass; the user must press CUT again.
            Return
        End If

        ' Math.Max keeps the width at least 1 mm, so a zero-width canvas still yields a positive
        ' area.
        Dim cePhysicalWidthMm As Double = Math.Max(1.0, designCanvas.Width / PixelsPerMm)
        Dim graphtecResult As CutPathBuildResult = BuildMachineCutPaths(cePhysicalWidthMm, GraphtecCe6000MaxCutWidthMm)

        ' Stops before any dialog or USB traffic when no path lies completely inside the area; the
        ' envelope below also needs at least one point.
        If graphtecResult.Paths.Count = 0 Then
            Throw New InvalidOperationException("No complete vector path is inside the Graphtec Cut Area.")
        End If

        ' From here on all coordinates are millimetres.
        Dim graphtecPaths As List(Of List(Of System.Windows.Point)) = PathsPixelsToMm(graphtecResult.Paths, False)

        Dim graphtecAllMmPoints As List(Of System.Windows.Point) = graphtecPaths.SelectMany(Function(x) x).ToList()
        ' Envelope is the bounding box of every point, e.g. X from 10 to 250 mm gives 240.00 mm.
        Dim graphtecGeometriesWidthMm As Double = graphtecAllMmPoints.Max(Function(p) p.X) - graphtecAllMmPoints.Min(Function(p) p.X)
        Dim graphtecGeometriesHeightMm As Double = graphtecAllMmPoints.Max(Function(p) p.Y) - graphtecAllMmPoints.Min(Function(p) p.Y)

        ' Ask only for an explicit stop. Force/Speed must come from the panel.
        Dim graphtecStartResult As System.Windows.MessageBoxResult = System.Windows.MessageBox.Show(
            "GRAPHTEC CE6000-120 DIRECT USB CUT" & Environment.NewLine & Environment.NewLine &
            $"Inside / ready: {graphtecResult.IncludedObjects} object(s)" & Environment.NewLine &
            $"Outside / skipped: {graphtecResult.ExcludedObjects} object(s)" & Environment.NewLine &
            $"Envelope: {graphtecGeometriesWidthMm:0.00} x {graphtecGeometriesHeightMm:0.00} mm" & Environment.NewLine & Environment.NewLine &
            "Before OK: COMMAND = HP-GL, SignCut is CLOSED, Graphtec is ON/USB connected, and Force/Speed are set on the cutter panel.",
            "Graphtec CE6000-120 - Ready to Cut",
            System.Windows.MessageBoxButton.OKCancel,
            System.Windows.MessageBoxImage.Warning)
        ' Cancel or closing the dialog sends nothing.
        If graphtecStartResult <> System.Windows.MessageBoxResult.OK Then Return

        ShowStatus($"Graphtec CE6000-120: sending {graphtecResult.IncludedObjects} vector object(s) by USB / HP-GL...")
        ' Task.Run keeps the window responsive while the USB write runs; GraphtecDefaultForce and
        ' GraphtecDefaultSpeed are passed with the paths.
        Dim directResult As GraphtecUsbDirect.SendResult =
            Await Task.Run(Function() GraphtecUsbDirect.CutHpgl(graphtecPaths, GraphtecDefaultForce, GraphtecDefaultSpeed))

        ' Both counts come from the send result, not from the included-object count shown earlier.
        ShowStatus($"Graphtec cut sent successfully | {directResult.BytesSent:N0} bytes | {directResult.PathCount} path(s)")
        System.Windows.MessageBox.Show(
            "SUCCESS. Graphtec cut sent directly by USB / HP-GL." & Environment.NewLine & Environment.NewLine &
            $"Paths: {directResult.PathCount}" & Environment.NewLine &
            $"USB payload: {directResult.BytesSent:N0} bytes",
            "Graphtec CE6000-120",
            System.Windows.MessageBoxButton.OK,
            System.Windows.MessageBoxImage.Information)
    End Function

End Class
