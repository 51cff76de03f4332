Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Auto Nest as the program runs it: the worker beside the program gets the document on standard
''' input with RunNestWorkerAsync's arguments, and NestPlan.Parse reads its answer.
''' </summary>
Public Class NestWorkerTests
    ' One user unit is 0.5 mm. Sizes in mm: 1 rect 60x20, 2 circle 30x30, 3 triangle 40x25,
    ' 4 polygon 10x45, 5 ellipse 300x250 (wider than the roll at every angle), 6 rect 50x50.
    Private Const Svg As String =
        "<svg xmlns='http://www.w3.org/2000/svg' width='500mm' height='500mm' viewBox='0 0 1000 1000'>" &
        "<defs><rect width='5' height='5'/></defs>" &
        "<rect x='0' y='0' width='120' height='40'/><circle cx='200' cy='200' r='30'/>" &
        "<path d='M300 300 L380 300 L340 350 Z'/><polygon points='10,500 30,500 30,590 10,590'/>" &
        "<ellipse cx='500' cy='500' rx='300' ry='250'/><rect x='700' y='0' width='100' height='100'/></svg>"

    ''' <summary>
    ''' Size in mm of each shape in Svg, keyed by its source index, at 0.5 mm per user unit. For
    ''' example, index 1's rect is 120x40 units, so it is 60x20 mm. The tests use these sizes to
    ''' rebuild each placement's box.
    ''' </summary>
    Private Shared ReadOnly SizesMm As New Dictionary(Of Integer, (Double, Double)) From {
        {1, (60, 20)}, {2, (30, 30)}, {3, (40, 25)}, {4, (10, 45)}, {5, (300, 250)}, {6, (50, 50)}}

    ''' <summary>
    ''' Starts the built worker through "dotnet" with the SVG on standard input. It returns the exit
    ''' code and all standard output, so a test can check a failure or parse the plan.
    ''' </summary>
    Private Shared Function RunWorker(indices As String, width As String, Optional maxLength As String = "1000") As (ExitCode As Integer, StdOut As String)
        Dim root = New DirectoryInfo(AppContext.BaseDirectory)
        ' With the test output in a folder such as Debug\<framework>\, this gives "Debug", so the
        ' worker comes from the same build configuration as the tests.
        Dim configuration = root.Parent.Name
        While Not File.Exists(Path.Combine(root.FullName, "SyveLin.slnx"))
            root = root.Parent
        End While
        Dim worker = Path.Combine(root.FullName, "src", "bin", configuration, "net10.0-windows", "NestEngine", "ar_nest_worker.dll")
        Dim psi As New ProcessStartInfo("dotnet") With {.RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The gap is fixed at 3 mm, which the overlap check below relies on. The angles are passed
        ' in the order 90, 0, 270, 180.
        For Each arg In {worker, "--stdin-svg", "--indices", indices, "--width", width, "--max-length", maxLength, "--gap", "3", "--angles", "90,0,270,180", "--cell", "5"}
            psi.ArgumentList.Add(arg)
        Next
        Using p = Process.Start(psi)
            p.StandardInput.Write(Svg)
            ' Input is closed before output is read so the worker sees the end of the document.
            p.StandardInput.Close()
            ' Standard output is read to the end before WaitForExit, so the worker is never left
            ' waiting on a full output pipe.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    <Fact>
    Public Sub AutoNestPlacesEachPartOnceGapApartWithinTheRoll()
        Dim run = RunWorker("1,2,3,4,5,6", "100")
        Assert.Equal(0, run.ExitCode)
        ' Only the last output line is parsed as the plan. Trim drops the trailing newline, so
        ' that last line is the JSON itself.
        Dim plan = NestPlan.Parse(run.StdOut.Trim().Split(vbLf).Last())

        ' Each index appears exactly once among the placements.
        Assert.Equal({1, 2, 3, 4, 5, 6}, plan.Placements.Select(Function(p) p.SourceIndex).OrderBy(Function(i) i))
        Dim optionalPart = plan.Placements.Single(Function(p) p.Area = "optional")
        Assert.Equal(5, optionalPart.SourceIndex)
        ' Part 5 is 300x250 mm, so it cannot fit a 100 mm roll at any angle. It goes to the
        ' optional strip, which lies at negative y no deeper than OptionalHeightMm.
        Assert.True(optionalPart.YMm < 0 AndAlso optionalPart.YMm >= -plan.OptionalHeightMm)

        ' The used length holds every placement, the optional strip's too, as the all parts export needs.
        Dim boxes = plan.Placements.Select(Function(p)
                                               Dim size = SizesMm(p.SourceIndex)
                                               ' An angle of 90 or 270 swaps width and height. Rect
                                               ' 1 turned by 90, for example, spans 20 mm in x and
                                               ' 60 mm in y.
                                               Dim turned = p.Angle Mod 180 <> 0
                                               Return (p.XMm, p.YMm, If(turned, size.Item2, size.Item1), If(turned, size.Item1, size.Item2), p.Area)
                                           End Function).ToList()
        For Each a In boxes
            If a.Area = "cut" Then Assert.InRange(a.YMm, 0.0, 100.0 - a.Item4)
            Assert.True(a.XMm + a.Item3 <= plan.UsedLengthMm + 0.001)
            For Each b In boxes.Where(Function(o) Not o.Equals(a))
                ' Two boxes count as apart when they are separated by at least the 3 mm gap along
                ' x or y. The 0.001 allows for rounding.
                Assert.True(b.XMm >= a.XMm + a.Item3 + 3 - 0.001 OrElse a.XMm >= b.XMm + b.Item3 + 3 - 0.001 OrElse
                            b.YMm >= a.YMm + a.Item4 + 3 - 0.001 OrElse a.YMm >= b.YMm + b.Item4 + 3 - 0.001)
            Next
        Next
    End Sub

    <Fact>
    Public Sub AutoNestSendsAPartPastMaxLengthToTheOptionalStrip()
        ' The max length is 40 mm. Circle 2 (30 mm) fits in the cut area, but rect 6 is 50 mm on
        ' every side, so it goes to the optional strip.
        Dim plan = NestPlan.Parse(RunWorker("2,6", "100", "40").StdOut.Trim().Split(vbLf).Last())
        Assert.Equal("cut", plan.Placements.Single(Function(p) p.SourceIndex = 2).Area)
        Assert.Equal("optional", plan.Placements.Single(Function(p) p.SourceIndex = 6).Area)
        Assert.Equal(1, plan.OptionalCount)
    End Sub

    ''' <summary>
    ''' Index 7 names none of the six shapes, and a width of 0 is not positive. In both cases the
    ''' worker must exit with a nonzero code.
    ''' </summary>
    <Theory>
    <InlineData("1,7", "100")>
    <InlineData("1", "0")>
    Public Sub AutoNestFailsOnAnIndexThatNamesNoPartOrAWidthThatIsNotPositive(indices As String, width As String)
        Assert.NotEqual(0, RunWorker(indices, width).ExitCode)
    End Sub
End Class
