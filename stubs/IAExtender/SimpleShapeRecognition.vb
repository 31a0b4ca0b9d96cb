' Small working replacement for IAExtender's SimpleShapeRecognition, outside code that no registry serves: it
' recognises a pen stroke as a line, rectangle, ellipse or triangle. Only what the board calls: AnalyzeStroke, and
' the result's shape, bounds and name. The recognition is plain geometry on the stroke's points: an open stroke is a
' line when no point strays far from the chord between its ends; a closed one is an ellipse when its points lie near
' the ellipse inscribed in its bounds, else a triangle or a rectangle by the corners that are left when the outline is
' simplified (Douglas-Peucker); a rectangle stands upright, with its corners near those of its bounds.
Namespace IAExtender

    ''' <summary>
    ''' A recognised shape: the WPF shape, drawn from the top left corner of its bounds; the bounds, in the stroke's
    ''' coordinates; and the name: Line, Rectangle, Ellipse or Triangle.
    ''' </summary>
    Public Class RecognizedShape
        Public shape As Shape
        Public bounds As Rect
        Public name As String
    End Class

    Public Class SimpleShapeRecognition

        ' Strokes smaller than this (device-independent pixels) are taps or dots, not shapes.
        Private Const MinimumSize As Double = 8
        ' The ends of a closed stroke are closer than this share of its larger side.
        Private Const ClosedGap As Double = 0.25
        ' A line's points stray from its chord by less than this share of the chord.
        Private Const LineDeviation As Double = 0.08
        ' The mean distance of an ellipse's points from the inscribed ellipse, in radii (a square gives about 0.15).
        Private Const EllipseDeviation As Double = 0.1
        ' The outline is simplified within this share of the mean side of the bounds.
        Private Const CornerTolerance As Double = 0.08
        ' Two corners closer than this many tolerances are one rounded corner.
        Private Const ShortSide As Double = 2.5

        ''' <summary>The shape the stroke draws, or Nothing when it draws none of them.</summary>
        Public Shared Function AnalyzeStroke(stroke As Stroke) As RecognizedShape
            Dim points = stroke.StylusPoints.Select(Function(p) New Point(p.X, p.Y)).ToList()
            Dim corners As List(Of Point) = Nothing
            Dim name = Classify(points, corners)
            If name Is Nothing Then Return Nothing

            Dim bounds = If(name = "Line", New Rect(points.First(), points.Last()), BoundsOf(points))
            Dim origin = bounds.TopLeft
            Dim result As Shape
            Select Case name
                Case "Line"
                    result = New Line With {.X1 = points.First().X - origin.X, .Y1 = points.First().Y - origin.Y,
                                            .X2 = points.Last().X - origin.X, .Y2 = points.Last().Y - origin.Y}
                Case "Triangle"
                    result = New Polygon With {.Points = New PointCollection(corners.Select(Function(c) New Point(c.X - origin.X, c.Y - origin.Y)))}
                Case "Rectangle"
                    result = New Rectangle With {.Width = bounds.Width, .Height = bounds.Height}
                Case Else
                    result = New Ellipse With {.Width = bounds.Width, .Height = bounds.Height}
            End Select
            Return New RecognizedShape With {.shape = result, .bounds = bounds, .name = name}
        End Function

        ''' <summary>The name of the shape the points draw, or Nothing; a triangle's corners go to corners.</summary>
        Private Shared Function Classify(points As List(Of Point), ByRef corners As List(Of Point)) As String
            ' Repeated samples add nothing to the outline.
            points = points.Where(Function(p, i) i = 0 OrElse p <> points(i - 1)).ToList()
            If points.Count < 2 Then Return Nothing
            Dim bounds = BoundsOf(points)
            Dim largest = Math.Max(bounds.Width, bounds.Height)
            If largest < MinimumSize Then Return Nothing

            If (points.Last() - points.First()).Length > ClosedGap * largest Then
                Dim chord = (points.Last() - points.First()).Length
                Return If(points.Max(Function(p) DistanceToLine(p, points.First(), points.Last())) <= LineDeviation * chord, "Line", Nothing)
            End If

            If EllipseError(points, bounds) <= EllipseDeviation Then Return "Ellipse"
            Dim tolerance = CornerTolerance * (bounds.Width + bounds.Height) / 2
            corners = OutlineCorners(points, tolerance)
            Select Case corners.Count
                Case 3 : Return "Triangle"
                Case 4
                    ' Only an upright rectangle: each corner near a corner of the bounds (not a diamond).
                    Dim boxCorners = {bounds.TopLeft, bounds.TopRight, bounds.BottomRight, bounds.BottomLeft}
                    Dim nearBox = corners.All(Function(c) boxCorners.Min(Function(b) (c - b).Length) <= 2 * tolerance)
                    Return If(nearBox, "Rectangle", Nothing)
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' The mean of |r - 1| over the stroke's length, where r is a point's distance from the centre of the bounds in
        ''' radii of the ellipse inscribed in them: 0 for a drawn ellipse.
        ''' </summary>
        Private Shared Function EllipseError(points As List(Of Point), bounds As Rect) As Double
            Dim centre As New Point(bounds.X + bounds.Width / 2, bounds.Y + bounds.Height / 2)
            Dim rx = Math.Max(bounds.Width / 2, 1), ry = Math.Max(bounds.Height / 2, 1)
            Dim total = 0.0, length = 0.0
            For i As Integer = 1 To points.Count - 1
                Dim middle As New Point((points(i).X + points(i - 1).X) / 2, (points(i).Y + points(i - 1).Y) / 2)
                Dim segment = (points(i) - points(i - 1)).Length
                Dim r = Math.Sqrt(((middle.X - centre.X) / rx) ^ 2 + ((middle.Y - centre.Y) / ry) ^ 2)
                total += Math.Abs(r - 1) * segment
                length += segment
            Next
            Return If(length = 0, Double.MaxValue, total / length)
        End Function

        ''' <summary>
        ''' The corners of the closed outline: it is cut at the point farthest from the first, each half is simplified
        ''' within the tolerance, and then corners that lie within the tolerance of the line through their neighbours
        ''' (the stroke's start on a side, an overshoot where it closes) are dropped, the flattest first, and the two ends of a
        ''' short side are joined.
        ''' </summary>
        Private Shared Function OutlineCorners(points As List(Of Point), tolerance As Double) As List(Of Point)
            Dim far = Enumerable.Range(0, points.Count).OrderByDescending(Function(i) (points(i) - points(0)).Length).First()
            Dim corners = Simplify(points.Take(far + 1).ToList(), tolerance)
            corners.AddRange(Simplify(points.Skip(far).ToList(), tolerance).Skip(1))
            If corners.Count > 1 AndAlso corners.Last() = corners.First() Then corners.RemoveAt(corners.Count - 1)
            Do While corners.Count > 3
                Dim n = corners.Count
                Dim flattest = Enumerable.Range(0, n).OrderBy(Function(i) DistanceToLine(corners(i), corners((i + n - 1) Mod n), corners((i + 1) Mod n))).First()
                If DistanceToLine(corners(flattest), corners((flattest + n - 1) Mod n), corners((flattest + 1) Mod n)) <= tolerance Then
                    corners.RemoveAt(flattest)
                    Continue Do
                End If
                ' A rounded corner leaves a short side between two corners: they become the one where the sides beside
                ' them meet.
                Dim shortest = Enumerable.Range(0, n).OrderBy(Function(i) (corners((i + 1) Mod n) - corners(i)).Length).First()
                Dim a = corners(shortest), b = corners((shortest + 1) Mod n)
                If (b - a).Length > ShortSide * tolerance Then Exit Do
                corners(shortest) = Intersection(corners((shortest + n - 1) Mod n), a, b, corners((shortest + 2) Mod n))
                corners.RemoveAt((shortest + 1) Mod n)
            Loop
            Return corners
        End Function

        ''' <summary>Douglas-Peucker: the points of the open path that keep it within the tolerance, ends included.</summary>
        Private Shared Function Simplify(path As List(Of Point), tolerance As Double) As List(Of Point)
            If path.Count < 3 Then Return New List(Of Point)(path)
            Dim index = 0, distance = 0.0
            For i As Integer = 1 To path.Count - 2
                Dim d = DistanceToLine(path(i), path(0), path(path.Count - 1))
                If d > distance Then index = i : distance = d
            Next
            If distance <= tolerance Then Return New List(Of Point) From {path(0), path(path.Count - 1)}
            Dim result = Simplify(path.Take(index + 1).ToList(), tolerance)
            result.AddRange(Simplify(path.Skip(index).ToList(), tolerance).Skip(1))
            Return result
        End Function

        ''' <summary>Where the line through p1 and p2 meets the one through p3 and p4; between p2 and p3 when parallel.</summary>
        Private Shared Function Intersection(p1 As Point, p2 As Point, p3 As Point, p4 As Point) As Point
            Dim d1 = p2 - p1, d2 = p4 - p3
            Dim denominator = Vector.CrossProduct(d1, d2)
            If Math.Abs(denominator) < 0.000001 Then Return New Point((p2.X + p3.X) / 2, (p2.Y + p3.Y) / 2)
            Return p1 + d1 * (Vector.CrossProduct(p3 - p1, d2) / denominator)
        End Function

        ''' <summary>The distance of the point from the line through a and b (from a when they meet).</summary>
        Private Shared Function DistanceToLine(p As Point, a As Point, b As Point) As Double
            Dim ab = b - a
            If ab.Length = 0 Then Return (p - a).Length
            Return Math.Abs(Vector.CrossProduct(ab, p - a)) / ab.Length
        End Function

        Private Shared Function BoundsOf(points As List(Of Point)) As Rect
            Dim result = New Rect(points(0), points(0))
            For Each p In points
                result.Union(p)
            Next
            Return result
        End Function

    End Class

End Namespace
