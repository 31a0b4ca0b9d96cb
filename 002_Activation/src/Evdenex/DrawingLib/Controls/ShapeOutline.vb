Imports System.Windows
Imports Evdenex.DrawingInterface

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' The points of the shape that a shape tool makes of a stroke, on the page. Line: the stroke's first and last point.
''' Bezier: a curve along the points, its start and then a control point and an end point by turns. Rectangle,
''' RectangleOpacity and Ellipse: the corners of the stroke's box; Circle: those of the square round the box's centre
''' that takes the box in. CircleQuarant: the right angle of a quarter circle in that square (the corner farthest from
''' the middle of the stroke) and the two ends of its arc, clockwise. Triangle: top middle, bottom right, bottom left of
''' the box. RegularPolygon: the corners on the circle of the square, the first at the top.
''' </summary>
Friend NotInheritable Class ShapeOutline
    Friend Const PolygonSides As Integer = 5

    Friend Shared Function PointsOf(tool As ToolType, points As IList(Of Point)) As List(Of Point)
        Dim left As Double = points.Min(Function(p) p.X), top As Double = points.Min(Function(p) p.Y)
        Dim width As Double = points.Max(Function(p) p.X) - left, height As Double = points.Max(Function(p) p.Y) - top
        Dim side As Double = Math.Max(width, height)
        Dim square As New Point(left + (width - side) / 2, top + (height - side) / 2)
        Select Case tool
            Case ToolType.Line
                Return New List(Of Point) From {points(0), points(points.Count - 1)}
            Case ToolType.Bezier
                Dim curve As New List(Of Point) From {points(0)}
                For i As Integer = 1 To points.Count - 2
                    curve.Add(points(i))
                    curve.Add(If(i = points.Count - 2, points(i + 1), New Point((points(i).X + points(i + 1).X) / 2, (points(i).Y + points(i + 1).Y) / 2)))
                Next
                If curve.Count = 1 Then curve.AddRange({points(points.Count - 1), points(points.Count - 1)})
                Return curve
            Case ToolType.Circle
                Return New List(Of Point) From {square, New Point(square.X + side, square.Y + side)}
            Case ToolType.CircleQuarant
                Dim corners As Point() = {square, New Point(square.X + side, square.Y), New Point(square.X + side, square.Y + side), New Point(square.X, square.Y + side)}
                Dim middle As Point = points(points.Count \ 2)
                Dim k As Integer = Enumerable.Range(0, 4).OrderByDescending(Function(i) (corners(i) - middle).LengthSquared).First()
                Return New List(Of Point) From {corners(k), corners((k + 1) Mod 4), corners((k + 3) Mod 4)}
            Case ToolType.Triangle
                Return New List(Of Point) From {New Point(left + width / 2, top), New Point(left + width, top + height), New Point(left, top + height)}
            Case ToolType.RegularPolygon
                Return Enumerable.Range(0, PolygonSides).Select(Function(i) New Point(square.X + side / 2 * (1 + Math.Sin(2 * Math.PI * i / PolygonSides)),
                                                                                      square.Y + side / 2 * (1 - Math.Cos(2 * Math.PI * i / PolygonSides)))).ToList()
            Case Else
                Return New List(Of Point) From {New Point(left, top), New Point(left + width, top + height)}
        End Select
    End Function
End Class
End Namespace
