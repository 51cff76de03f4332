' Stand-in for the Mimaki CG-60AR bridge MimakiBridge/ar_mimaki_usb_diag.exe that the Cutting
' Studio's CUT runs (CutMimakiAsync). No Mimaki is here: --query-media answers with the media size
' set in SYVELIN_MIMAKI_MEDIA_MM ("LENGTHxWIDTH" in mm, 1000x600 when unset), and a job is checked
' and summed up, not cut.
Imports System.Globalization
Imports System.Text.Json

Module Program
    Function Main(args As String()) As Integer
        If Not args.Contains("--query-media") Then Return BridgeJob.Run(args, "Mimaki CG-60AR")

        Dim setting = If(Environment.GetEnvironmentVariable("SYVELIN_MIMAKI_MEDIA_MM"), "1000x600")
        Dim sizes = setting.ToLowerInvariant().Split("x"c)
        Dim length, width As Double
        If sizes.Length <> 2 OrElse Not Double.TryParse(sizes(0), NumberStyles.Float, CultureInfo.InvariantCulture, length) OrElse
           Not Double.TryParse(sizes(1), NumberStyles.Float, CultureInfo.InvariantCulture, width) Then
            Console.Error.WriteLine($"SYVELIN_MIMAKI_MEDIA_MM must read LENGTHxWIDTH in mm, not ""{setting}"".")
            Return 1
        End If
        Console.WriteLine("SELNEVIK_MEDIA_SIZE_JSON=" & JsonSerializer.Serialize(New With {.lengthMm = length, .widthMm = width, .raw = setting}))
        Return 0
    End Function
End Module
