' Reads the loaded paper size from a USB cutter through an external bridge program, then sends it
' a cut job built from the window's vector paths. Both the size query and the job go through
' RunBridgeAsync, which starts the bridge, optionally feeds it standard input and collects its
' exit code and output. CutMimakiAsync needs the size first: it sets the cut area from that size,
' builds paths for it, asks the user to confirm, and only then pipes a JSON job to the bridge. A
' non-zero bridge exit becomes an InvalidOperationException carrying stderr, or stdout when stderr
' is blank.
Imports System.Diagnostics
Imports System.IO
Imports System.Text.Json
Imports System.Threading.Tasks
Imports System.Windows

Partial Public Class CuttingStudioWindow
    Inherits Window

    ''' <summary>
    ''' Both candidate files are looked up in the named folder; a found executable wins, otherwise
    ''' the script runs under python, otherwise FileNotFoundException is thrown.
    ''' </summary>
    Private Shared Async Function RunBridgeAsync(folderName As String, exeName As String, pyName As String, argument As String, Optional stdinText As String = Nothing) As Task(Of BridgeRunResult)
        Dim bridgePath = FindBridgeFile(folderName, exeName)
        Dim bridgeScript = FindBridgeFile(folderName, pyName)

        Dim bridgeStart As ProcessStartInfo
        If Not String.IsNullOrWhiteSpace(bridgePath) Then
            bridgeStart = New ProcessStartInfo(bridgePath, argument)
        ElseIf Not String.IsNullOrWhiteSpace(bridgeScript) Then
            ' Uses whatever python the system path resolves; ArgumentList quotes the script path
            ' and argument separately, while the executable branch passes argument as one raw
            ' string.
            bridgeStart = New ProcessStartInfo("python")
            bridgeStart.ArgumentList.Add(bridgeScript)
            bridgeStart.ArgumentList.Add(argument)
        Else
            Throw New FileNotFoundException($"{folderName} bridge was not found beside the application.")
        End If

        ' Shell execution must be off for the three redirections below to be allowed.
        bridgeStart.UseShellExecute = False
        bridgeStart.CreateNoWindow = True
        bridgeStart.RedirectStandardOutput = True
        bridgeStart.RedirectStandardError = True
        bridgeStart.RedirectStandardInput = True

        Using bridgeProcess As New Process With {.StartInfo = bridgeStart}
            If Not bridgeProcess.Start() Then Throw New InvalidOperationException($"Could not start {folderName} bridge.")
            If stdinText IsNot Nothing Then Await bridgeProcess.StandardInput.WriteAsync(stdinText)
            ' Stdin is closed even when nothing was written, so a bridge reading standard input
            ' sees end of input instead of waiting.
            bridgeProcess.StandardInput.Close()

            ' Both streams are read concurrently and only awaited after exit, so neither pipe is
            ' left undrained while the process runs.
            Dim stdoutTask = bridgeProcess.StandardOutput.ReadToEndAsync()
            Dim stderrTask = bridgeProcess.StandardError.ReadToEndAsync()
            Await bridgeProcess.WaitForExitAsync()

            Return New BridgeRunResult With {
                .ExitCode = bridgeProcess.ExitCode,
                .StdOut = Await stdoutTask,
                .StdErr = Await stderrTask
            }
        End Using
    End Function

    Private Async Function QueryMimakiMediaAsync() As Task(Of MimakiMediaSize)
        Dim result = Await RunBridgeAsync("MimakiBridge", "ar_mimaki_usb_diag.exe", "ar_mimaki_usb_diag.py", "--query-media")
        If result.ExitCode <> 0 Then
            ' The error text prefers stderr and falls back to stdout, trimmed.
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(result.StdErr), result.StdOut, result.StdErr).Trim())
        End If

        ' Splits on CRLF or LF and keeps the first line with the marker prefix; all other bridge
        ' output is ignored.
        Dim jsonLine = result.StdOut.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).
            FirstOrDefault(Function(x) x.StartsWith("SELNEVIK_MEDIA_SIZE_JSON=", StringComparison.Ordinal))

        If String.IsNullOrWhiteSpace(jsonLine) Then
            Throw New InvalidOperationException("Mimaki media-size response was not found.")
        End If

        ' The JSON starts right after the marker; lengthMm and widthMm are required and
        ' GetProperty throws if either is missing, while raw falls back to an empty string.
        Using doc = JsonDocument.Parse(jsonLine.Substring("SELNEVIK_MEDIA_SIZE_JSON=".Length))
            Dim root = doc.RootElement
            Dim rawElement As JsonElement
            Return New MimakiMediaSize() With {
                .LengthMm = root.GetProperty("lengthMm").GetDouble(),
                .WidthMm = root.GetProperty("widthMm").GetDouble(),
                .Raw = If(root.TryGetProperty("raw", rawElement), rawElement.GetString(), "")
            }
        End Using
    End Function

    Private Async Function CutMimakiAsync() As Task
        Dim paper As MimakiMediaSize = Nothing

        ShowStatus("Mimaki CG-60AR: checking loaded paper size...")
        paper = Await QueryMimakiMediaAsync()

        ' A zero or negative dimension aborts before the cut area is touched.
        If paper Is Nothing OrElse paper.LengthMm <= 0 OrElse paper.WidthMm <= 0 Then
            Throw New InvalidOperationException("Mimaki returned an invalid paper size.")
        End If

        ' Length and width go to both calls in the same order, so the paths are built against the
        ' measured paper.
        SetPhysicalCutArea(paper.LengthMm, paper.WidthMm)
        Dim buildResult = BuildMachineCutPaths(paper.LengthMm, paper.WidthMm)

        ' With no paths the cut area stays set to the paper, so the next CUT press reuses it after
        ' the user moves the parts.
        If buildResult.Paths.Count = 0 Then
            MessageBox.Show(
                $"YOUR PAPER SIZE: {paper.LengthMm:0.##} x {paper.WidthMm:0.##} mm" & Environment.NewLine & Environment.NewLine &
                "Cut Area has been set automatically. Move required vector parts fully inside it, then press CUT again.",
                "Mimaki CG-60AR - Paper Size Set",
                MessageBoxButton.OK,
                MessageBoxImage.Information)
            Return
        End If

        Dim mmPaths As List(Of List(Of Point)) = PathsPixelsToMm(buildResult.Paths, False)
        Dim allPoints = mmPaths.SelectMany(Function(p) p).ToList()

        ' The envelope spans all points of all paths, for example x from 12 to 112 gives 100.00 mm
        ' in the dialog.
        Dim minX As Double = allPoints.Min(Function(p) p.X)
        Dim maxX As Double = allPoints.Max(Function(p) p.X)
        Dim minY As Double = allPoints.Min(Function(p) p.Y)
        Dim maxY As Double = allPoints.Max(Function(p) p.Y)

        ' Divides the mm coordinates by CutMmPerPixel; with 0.5, a point at 10 mm becomes 20, so
        ' paths in the payload use these units while the min and max fields stay in mm.
        Dim pixelPointsPerPath As List(Of List(Of Point)) = mmPaths.
            Select(Function(path) path.
                    Select(Function(pt) New Point(pt.X / CutMmPerPixel, pt.Y / CutMmPerPixel)).
                    ToList()
            ).
            ToList()

        ' Any answer other than OK, including closing the dialog, returns without sending
        ' anything.
        If MessageBox.Show(
            $"YOUR PAPER SIZE: {paper.LengthMm:0.##} x {paper.WidthMm:0.##} mm" & Environment.NewLine & Environment.NewLine &
            $"Inside / ready: {buildResult.IncludedObjects} object(s)" & Environment.NewLine &
            $"Outside / skipped: {buildResult.ExcludedObjects} object(s)" & Environment.NewLine &
            $"Cut envelope: {(maxX - minX):0.00} x {(maxY - minY):0.00} mm" & Environment.NewLine & Environment.NewLine &
            "Make sure Mimaki is ON, connected by USB, media is loaded, REMOTE mode is active, and FineCut/Illustrator are closed.",
            "Mimaki CG-60AR - Paper Checked",
            MessageBoxButton.OKCancel,
            MessageBoxImage.Warning
        ) <> MessageBoxResult.OK Then Return


        Dim payload As New Dictionary(Of String, Object) From {
            {"model", "Mimaki CG-60AR"},
            {"transport", "FineCut USBFunction.dll"},
            {"command", "CUT_AREA_PATHS"},
            {"pageLengthMm", paper.LengthMm},
            {"pageWidthMm", paper.WidthMm},
            {"detectedMedia", True},
            {"mediaRaw", paper.Raw},
            {"includedObjects", buildResult.IncludedObjects},
            {"excludedObjects", buildResult.ExcludedObjects},
            {"pathCount", buildResult.Paths.Count},
            {"pointCount", allPoints.Count},
            {"minXmm", minX},
            {"minYmm", minY},
            {"maxXmm", maxX},
            {"maxYmm", maxY},
            {"paths", pixelPointsPerPath.
                Select(Function(path) path.
                       Select(Function(pt) New Dictionary(Of String, Double) From {
                           {"x", pt.X},
                           {"y", pt.Y}
                       }).ToList()
                ).
                ToList()}
        }

        ShowStatus($"Mimaki CG-60AR: sending {buildResult.IncludedObjects} object(s)...")
        ' The serialized payload reaches the bridge only through standard input, alongside the
        ' --stdin-job argument.
        Dim bridge = Await RunBridgeAsync("MimakiBridge", "ar_mimaki_usb_diag.exe", "ar_mimaki_usb_diag.py", "--stdin-job", JsonSerializer.Serialize(payload))
        If bridge.ExitCode <> 0 Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(bridge.StdErr), bridge.StdOut, bridge.StdErr).Trim())
        ' Status and success message appear only after the bridge exits with code zero.
        ShowStatus($"Mimaki cut sent | paper {paper.LengthMm:0.##} x {paper.WidthMm:0.##} mm")
        MessageBox.Show("SUCCESS. Mimaki paper size was checked and the cut job was sent.", "Mimaki CG-60AR", MessageBoxButton.OK, MessageBoxImage.Information)


    End Function
End Class
