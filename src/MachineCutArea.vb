Imports System.Windows

''' <summary>
''' Cut-area geometry for the Cutting Studio's machine jobs, in canvas units.
''' </summary>
Friend NotInheritable Class MachineCutArea

    ''' <summary>
    ''' The rectangle (0,0)-(width,height) as a closed polygon of its four corners.
    ''' </summary>
    Public Shared Function BuildCutAreaRectPolygon(width As Double, height As Double) As List(Of Point)
        Return New List(Of Point) From {New Point(0, 0), New Point(width, 0), New Point(width, height), New Point(0, height)}
    End Function

    ''' <summary>
    ''' True for a point inside the polygon or on one of its edges.
    ''' </summary>
    Public Shared Function IsPointInsideMachineCutArea(point As Point, polygon As IList(Of Point)) As Boolean
        Dim inside = False
        Dim j = polygon.Count - 1
        For i = 0 To polygon.Count - 1
            Dim a = polygon(i), b = polygon(j)
            ' On the edge a-b: collinear with it and within its extent.
            Dim cross = (b.X - a.X) * (point.Y - a.Y) - (b.Y - a.Y) * (point.X - a.X)
            If Math.Abs(cross) < 0.000001 AndAlso
               point.X >= Math.Min(a.X, b.X) AndAlso point.X <= Math.Max(a.X, b.X) AndAlso
               point.Y >= Math.Min(a.Y, b.Y) AndAlso point.Y <= Math.Max(a.Y, b.Y) Then
                Return True
            End If
            ' Even-odd crossing count of a ray running to the right of the point.
            If (a.Y > point.Y) <> (b.Y > point.Y) AndAlso
               point.X < (b.X - a.X) * (point.Y - a.Y) / (b.Y - a.Y) + a.X Then
                inside = Not inside
            End If
            j = i
        Next
        Return inside
    End Function
End Class
