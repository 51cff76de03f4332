' Shared by the plotter bridge stand-ins (stubs/CameoBridge, stubs/MimakiBridge): no plotter is
' here, so a job is checked for what a plotter would need and summed up on one line instead of
' being cut.
Imports System.IO
Imports System.Text.Json

Public Module BridgeJob

    ''' <summary>
    ''' Reads the job from standard input for --stdin-job. Exit code 0 means sent; otherwise the
    ''' reason goes to standard error with exit code 1.
    ''' </summary>
    Public Function Run(args As String(), machine As String) As Integer
        Try
            If Not args.Contains("--stdin-job") Then Throw New ArgumentException("Usage: --stdin-job (the job as JSON on standard input).")
            Using doc = JsonDocument.Parse(Console.In.ReadToEnd())
                Console.WriteLine(Summarize(doc.RootElement, machine))
            End Using
            Return 0
        Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidDataException
            Console.Error.WriteLine($"{machine} job refused: {ex.Message}")
            Return 1
        End Try
    End Function

    Private Function Summarize(job As JsonElement, machine As String) As String
        Dim command As JsonElement, paths As JsonElement
        If job.ValueKind <> JsonValueKind.Object OrElse Not job.TryGetProperty("command", command) OrElse command.ValueKind <> JsonValueKind.String OrElse command.GetString() <> "CUT_AREA_PATHS" Then
            Throw New InvalidDataException("command must be CUT_AREA_PATHS.")
        End If
        If Not job.TryGetProperty("paths", paths) OrElse paths.ValueKind <> JsonValueKind.Array Then Throw New InvalidDataException("paths is missing.")

        Dim points As New List(Of (X As Double, Y As Double))()
        Dim pathCount = 0
        For Each path In paths.EnumerateArray()
            If path.ValueKind <> JsonValueKind.Array OrElse path.GetArrayLength() < 2 Then Throw New InvalidDataException($"path {pathCount + 1} has fewer than two points.")
            For Each point In path.EnumerateArray()
                points.Add((FiniteNumber(point, "x"), FiniteNumber(point, "y")))
            Next
            pathCount += 1
        Next
        If pathCount = 0 Then Throw New InvalidDataException("the job has no path to cut.")

        Dim pageLength = FiniteNumber(job, "pageLengthMm"), pageWidth = FiniteNumber(job, "pageWidthMm")
        Return $"{machine} stand-in received CUT_AREA_PATHS: {pathCount} path(s), {points.Count} point(s), " &
               $"envelope {points.Min(Function(p) p.X):0.##},{points.Min(Function(p) p.Y):0.##} to {points.Max(Function(p) p.X):0.##},{points.Max(Function(p) p.Y):0.##} " &
               $"on a {pageLength:0.##} x {pageWidth:0.##} mm page."
    End Function

    Private Function FiniteNumber(element As JsonElement, name As String) As Double
        Dim value As JsonElement, number As Double
        If element.ValueKind <> JsonValueKind.Object OrElse Not element.TryGetProperty(name, value) OrElse value.ValueKind <> JsonValueKind.Number OrElse
           Not value.TryGetDouble(number) OrElse Not Double.IsFinite(number) Then
            Throw New InvalidDataException($"{name} must be a finite number.")
        End If
        Return number
    End Function
End Module
