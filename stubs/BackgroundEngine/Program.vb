' Stand-in for the background-removal worker BackgroundEngine/AR_Remove_Background_Worker.exe that
' Image Background Remove runs (RunBatchWorkerAsync). --model is accepted, but no model is used:
' pixels close in colour to the average of the image's border become transparent and the rest
' stays as it was.
Imports System.IO
Imports SixLabors.ImageSharp
Imports SixLabors.ImageSharp.Formats.Png
Imports SixLabors.ImageSharp.PixelFormats

Module Program
    ''' <summary>
    ''' Largest RGB distance from the border colour that still counts as background.
    ''' </summary>
    Private Const Tolerance As Double = 48

    Function Main(args As String()) As Integer
        Dim manifestIndex = Array.IndexOf(args, "--manifest")
        Dim lines As String()
        Try
            If manifestIndex < 0 OrElse manifestIndex + 1 >= args.Length Then Throw New ArgumentException("--manifest <file> is required.")
            lines = File.ReadAllLines(args(manifestIndex + 1), Text.Encoding.UTF8)
        Catch ex As Exception
            Console.WriteLine("FATAL|" & ex.Message)
            Return 1
        End Try

        For Each line In lines.Where(Function(l) l.Trim() <> "")
            Dim fields = line.Split(ControlChars.Tab)
            Try
                If fields.Length < 2 Then Throw New InvalidDataException("The line has no target path.")
                Using image = SixLabors.ImageSharp.Image.Load(Of Rgba32)(fields(0))
                    RemoveBackground(image)
                    ' The colour type is set, since a source PNG without alpha would otherwise keep it.
                    image.SaveAsPng(fields(1), New PngEncoder With {.ColorType = PngColorType.RgbWithAlpha})
                End Using
                Console.WriteLine($"OK|{fields(0)}|{fields(1)}")
            Catch ex As Exception
                ' One protocol line an image, so only the reason's first line is printed.
                Console.WriteLine($"FAIL|{fields(0)}|{ex.Message.Split(ControlChars.Lf)(0).Trim()}")
            End Try
        Next
        Return 0
    End Function

    Private Sub RemoveBackground(image As Image(Of Rgba32))
        Dim border As New List(Of Rgba32)()
        For x = 0 To image.Width - 1
            border.Add(image(x, 0))
            border.Add(image(x, image.Height - 1))
        Next
        For y = 0 To image.Height - 1
            border.Add(image(0, y))
            border.Add(image(image.Width - 1, y))
        Next
        Dim r = border.Average(Function(c) CDbl(c.R)), g = border.Average(Function(c) CDbl(c.G)), b = border.Average(Function(c) CDbl(c.B))

        For y = 0 To image.Height - 1
            For x = 0 To image.Width - 1
                Dim pixel = image(x, y)
                If Math.Sqrt((pixel.R - r) ^ 2 + (pixel.G - g) ^ 2 + (pixel.B - b) ^ 2) <= Tolerance Then
                    image(x, y) = New Rgba32(pixel.R, pixel.G, pixel.B, 0)
                End If
            Next
        Next
    End Sub
End Module
