''' <summary>
''' Checks how ShapeOutline.PointsOf turns a drawn stroke into the points of each shape tool, and
''' which buttons ButtonManager puts in its groups. The shape cases first use a quarter arc whose
''' bounding box is 100 by 100, then a flat two-point stroke whose box is 80 by 40, and every
''' expected point is derived from those boxes or from the stroke's own points. The button cases
''' read the Children of the strokes, drawing and utilities groups and compare their ID, Command and
''' CommandParameter values.
''' </summary>
Public Class BoardToolTests

    <Xunit.Fact>
    Public Sub ShapeToolsMakeTheirShapeOverTheStrokesExtent()
        ' A quarter arc round (0,0), drawn from (100,0) to (0,100).
        Dim stroke As New List(Of System.Windows.Point) From {New System.Windows.Point(100, 0), New System.Windows.Point(92, 38), New System.Windows.Point(71, 71),
                                                               New System.Windows.Point(38, 92), New System.Windows.Point(0, 100)}
        ' The lambda captures the variable stroke rather than its list, so reassigning stroke
        ' further down changes what every later outline call reads.
        Dim outline = Function(tool As Evdenex.DrawingInterface.ToolType) Evdenex.DrawingLib.Controls.ShapeOutline.PointsOf(tool, stroke)

        Xunit.Assert.Equal({stroke(0), stroke(4)}, outline(Evdenex.DrawingInterface.ToolType.Line))
        ' For CircleQuarant, the expected points are the box corner at (0,0) followed by the
        ' stroke's two ends, (100,0) and (0,100).
        Xunit.Assert.Equal({New System.Windows.Point(0, 0), New System.Windows.Point(100, 0), New System.Windows.Point(0, 100)},
                           outline(Evdenex.DrawingInterface.ToolType.CircleQuarant))
        ' The triangle's apex sits at the middle of the top edge, x = (0 + 100) / 2 = 50, and its
        ' base runs along the bottom corners of the 100 by 100 box.
        Xunit.Assert.Equal({New System.Windows.Point(50, 0), New System.Windows.Point(100, 100), New System.Windows.Point(0, 100)},
                           outline(Evdenex.DrawingInterface.ToolType.Triangle))
        Dim curve = outline(Evdenex.DrawingInterface.ToolType.Bezier)
        ' The third point is the midpoint of stroke(1) and stroke(2): ((92 + 71) / 2, (38 + 71) /
        ' 2) = (81.5, 54.5). Five stroke points give seven curve points, and the last one is the
        ' stroke's end.
        Xunit.Assert.Equal({stroke(0), stroke(1), New System.Windows.Point(81.5, 54.5), stroke(2)}, curve.Take(4))
        Xunit.Assert.Equal(stroke(4), curve.Last())
        Xunit.Assert.Equal(7, curve.Count)

        ' A flat stroke: the circle takes the square round its box's centre.
        stroke = New List(Of System.Windows.Point) From {New System.Windows.Point(0, 0), New System.Windows.Point(80, 40)}
        ' The box runs from (0,0) to (80,40), so its centre is (40,20). A square of side 80 around
        ' that centre spans Y from 20 - 40 = -20 to 20 + 40 = 60.
        Xunit.Assert.Equal({New System.Windows.Point(0, -20), New System.Windows.Point(80, 60)}, outline(Evdenex.DrawingInterface.ToolType.Circle))
        ' RectangleOpacity keeps the box exactly as drawn, without squaring it.
        Xunit.Assert.Equal({New System.Windows.Point(0, 0), New System.Windows.Point(80, 40)}, outline(Evdenex.DrawingInterface.ToolType.RectangleOpacity))
        ' The first polygon vertex is the top middle of that 80-wide square, (40,-20), not of the
        ' 40-high box.
        Xunit.Assert.Equal(New System.Windows.Point(40, -20), outline(Evdenex.DrawingInterface.ToolType.RegularPolygon)(0))
    End Sub

    <Xunit.Fact>
    Public Sub ToolbarOpensTheMeasuringUtilitiesAndOffersNoToolWithoutCode()
        Dim utilities = Evdenex.UI.Buttons.ButtonManager.GetUtilitiesButtonInfo().Children
        For Each opened In New Dictionary(Of String, String) From {{"Ruler", "RulerButton"}, {"Compass", "CompassesButton"}, {"Protractor", "ProtractorButton"}, {"Screenshot", "ScreenShotButton"}}
            ' Single fails if the ID is missing or appears more than once.
            Dim entry = utilities.Single(Function(b) b.ID = opened.Key)
            Xunit.Assert.Equal("utility.openutils", entry.Command)
            Xunit.Assert.Equal(opened.Value, CStr(entry.CommandParameter))
        Next
        Dim offered = {Evdenex.UI.Buttons.ButtonManager.GetStrokesButtonInfo(), Evdenex.UI.Buttons.ButtonManager.GetDrawingButtonInfo(),
                       Evdenex.UI.Buttons.ButtonManager.GetUtilitiesButtonInfo()}.SelectMany(Function(g) g.Children).Select(Function(b) b.ID)
        ' The test fails if any of these IDs appears in any of the three groups.
        Xunit.Assert.Empty(offered.Intersect({"Measurer", "Wand", "ImageSnipper", "ColorFilterShot", "TemporaryBoard", "ShowResourceDialog", "CarbonCopy"}))
    End Sub
End Class
