Imports System.Text.Json
Imports Xunit

''' <summary>
''' Checks NestPlan.Parse against one fixed plan string holding two placements, one in the cut area
''' and one in the optional strip at a negative y. The first test reads top-level numbers and
''' per-placement fields; the others use String.Replace to change a single field, showing that a
''' missing required property such as gapMm throws KeyNotFoundException instead of taking a default,
''' and that a JSON null area comes back as Nothing.
''' </summary>
Public Class NestPlanTests
    Private Const PlanJson As String =
        "{""widthMm"":600,""maxLengthMm"":1000,""gapMm"":2,""usedLengthMm"":120.5,""optionalCount"":1,""optionalHeightMm"":40,""elapsedSeconds"":0.2," &
        """placements"":[{""requestId"":1,""sourceIndex"":3,""angle"":90,""xMm"":0,""yMm"":10.5,""area"":""cut""}," &
        "{""requestId"":2,""sourceIndex"":5,""angle"":0,""xMm"":0,""yMm"":-40,""area"":""optional""}]}"

    <Fact>
    Public Sub ParseReadsPlanAndPlacements()
        Dim plan = NestPlan.Parse(PlanJson)
        Assert.Equal(600.0, plan.WidthMm)
        Assert.Equal(120.5, plan.UsedLengthMm)
        Assert.Equal(1, plan.OptionalCount)
        Assert.Equal(2, plan.Placements.Count)
        Assert.Equal(3, plan.Placements(0).SourceIndex)
        Assert.Equal(90.0, plan.Placements(0).Angle)
        Assert.Equal(10.5, plan.Placements(0).YMm)
        Assert.Equal("optional", plan.Placements(1).Area)
    End Sub

    <Fact>
    Public Sub ParseThrowsOnMissingProperty()
        Assert.Throws(Of KeyNotFoundException)(Function() NestPlan.Parse(PlanJson.Replace("""gapMm"":2,", "")))
    End Sub

    <Fact>
    Public Sub ParseGivesNothingForNullArea()
        Dim plan = NestPlan.Parse(PlanJson.Replace("""area"":""cut""", """area"":null"))
        Assert.Null(plan.Placements(0).Area)
    End Sub
End Class
