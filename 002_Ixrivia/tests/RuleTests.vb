''' <summary>
''' Calls WelvaVio's geometry helpers directly with hand-picked coordinates, on a fresh SheetBuilder
''' whose App is given to the tool in the constructor. xUnit creates a new instance for each fact,
''' so no test sees another's edges or dimensions. Each helper takes points as x, y, z triples in
''' model metres together with the view. Placements are checked on the sheet through
''' SheetBuilder.AssertAt.
''' </summary>
Public Class RuleTests
    Private ReadOnly sheet As New SheetBuilder()
    Private ReadOnly tool As New WelvaVio()

    Public Sub New()
        tool.swApp = sheet.App
    End Sub

    <Fact>
    Public Sub ArcFilter2PairsConcentricArcsAndLeavesFullCirclesOut()
        Dim smallArc As Edge = sheet.Arc(0, 0, 0.002, 0, 0, 0.002)
        ' This edge starts and ends at the same vertex (0.003, 0), so it is a full circle about
        ' the origin.
        Dim hole As Edge = sheet.Body.AddEdge(New Edge(sheet.Point(0.003, 0), sheet.Point(0.003, 0), {0, 0, 0}, {0, 0, 1}))
        Dim bigArc As Edge = sheet.Arc(0, 0, 0.004, 0, 0, 0.004)
        ' This arc is about (0.1, 0), so no other arc shares its centre.
        Dim elsewhere As Edge = sheet.Arc(0.1, 0, 0.104, 0, 0.1, 0.004)
        Dim bigCircles() As Edge = Nothing, smallCircles() As Edge = Nothing

        ' The 4 mm and 2 mm arcs about the origin pair up: the larger goes to bigCircles and the
        ' smaller to smallCircles. The full circle and the arc with no partner are left out.
        Assert.True(tool.ArcFilter2({smallArc, hole, bigArc, elsewhere}, bigCircles, smallCircles))
        Assert.Equal({bigArc}, bigCircles)
        Assert.Equal({smallArc}, smallCircles)

        bigCircles = Nothing
        Assert.False(tool.ArcFilter2({hole, elsewhere}, bigCircles, smallCircles))
        Assert.Null(bigCircles)
    End Sub

    <Fact>
    Public Sub MatchInDrawingLineTellsWhetherThePointLiesOnTheSegment()
        ' Vertical segment from (0.01, 0) to (0.01, 0.02).
        Assert.True(tool.MatchInDrawingLine(0.01, 0, 0, 0.01, 0.02, 0, sheet.View, 0.01, 0.015, 0))
        Assert.False(tool.MatchInDrawingLine(0.01, 0, 0, 0.01, 0.02, 0, sheet.View, 0.01, 0.025, 0))
        ' Sloped segment from (0, 0) to (0.02, 0.01).
        Assert.True(tool.MatchInDrawingLine(0, 0, 0, 0.02, 0.01, 0, sheet.View, 0.01, 0.005, 0))
        ' (0.03, 0.015) lies on the line y = x / 2 but beyond the segment's end at x = 0.02.
        Assert.False(tool.MatchInDrawingLine(0, 0, 0, 0.02, 0.01, 0, sheet.View, 0.03, 0.015, 0))
        ' At x = 0.01 the line gives y = 0.005, so this point is 1 mm off it.
        Assert.False(tool.MatchInDrawingLine(0, 0, 0, 0.02, 0.01, 0, sheet.View, 0.01, 0.006, 0))
    End Sub

    <Fact>
    Public Sub MatchInDrawing2TellsWhetherTwoSegmentsAreParallel()
        ' The first six numbers and the view give one segment and the last six the other. Here
        ' both segments are vertical.
        Assert.True(tool.MatchInDrawing2(0, 0, 0, 0, 0.01, 0, sheet.View, 0.05, 0.03, 0, 0.05, 0.07, 0))
        Assert.False(tool.MatchInDrawing2(0, 0, 0, 0, 0.01, 0, sheet.View, 0, 0, 0, 0.02, 0.01, 0))
        ' The slopes are 0.01 / 0.02 = 0.5 and 0.02 / 0.04 = 0.5, so the segments are parallel. In
        ' the next case the second slope is 0.03 / 0.04 = 0.75.
        Assert.True(tool.MatchInDrawing2(0, 0, 0, 0.02, 0.01, 0, sheet.View, 0.01, 0.05, 0, 0.05, 0.07, 0))
        Assert.False(tool.MatchInDrawing2(0, 0, 0, 0.02, 0.01, 0, sheet.View, 0.01, 0.05, 0, 0.05, 0.08, 0))
    End Sub

    <Fact>
    Public Sub CaculateDimPosPutsTheTextBelowRightOrAcrossThePair()
        Dim x As Double, y As Double, z As Double
        ' The text goes at the pair's midpoint, 3.5 mm off the chord: below a horizontal pair, to
        ' the right of a vertical pair, and along the perpendicular for a 45° pair.
        Assert.True(tool.CaculateDimPos(0, 0, 0, 0.02, 0, 0, sheet.View, x, y, z))
        SheetBuilder.AssertAt(0.01, -0.0035, x, y)
        Assert.True(tool.CaculateDimPos(0, 0, 0, 0, 0.02, 0, sheet.View, x, y, z))
        SheetBuilder.AssertAt(0.0035, 0.01, x, y)
        Assert.True(tool.CaculateDimPos(0, 0, 0, 0.02, 0.02, 0, sheet.View, x, y, z))
        SheetBuilder.AssertAt(0.01 + 0.0035 * Math.Sqrt(0.5), 0.01 - 0.0035 * Math.Sqrt(0.5), x, y)
    End Sub

    <Fact>
    Public Sub CaculateDimPos3PutsTheTextAwayFromTheSecondPair()
        Dim x As Double, y As Double, z As Double
        ' Inner ends above the outer ends: the text goes up.
        tool.CaculateDimPos3(0, 0.01, 0, 0.02, 0.01, 0, 0, 0, 0, 0.02, 0, 0, sheet.View, x, y, z, 0.015)
        SheetBuilder.AssertAt(0.01, 0.025, x, y)
        ' Inner ends below: down.
        tool.CaculateDimPos3(0, 0, 0, 0.02, 0, 0, 0, 0.01, 0, 0.02, 0.01, 0, sheet.View, x, y, z, 0.015)
        SheetBuilder.AssertAt(0.01, -0.015, x, y)
        ' Inner ends to the right: right; to the left: left.
        tool.CaculateDimPos3(0.01, 0, 0, 0.01, 0.02, 0, 0, 0, 0, 0, 0.02, 0, sheet.View, x, y, z, 0.015)
        SheetBuilder.AssertAt(0.025, 0.01, x, y)
        tool.CaculateDimPos3(0, 0, 0, 0, 0.02, 0, 0.01, 0, 0, 0.01, 0.02, 0, sheet.View, x, y, z, 0.015)
        SheetBuilder.AssertAt(-0.015, 0.01, x, y)
        ' Sloped chord, the second pair to the lower left: along the perpendicular, up and left of it.
        tool.CaculateDimPos3(0, 0.02, 0, 0.02, 0, 0, 0, 0, 0, 0, 0, 0, sheet.View, x, y, z, 0.015)
        SheetBuilder.AssertAt(0.01 + 0.015 * Math.Sqrt(0.5), 0.01 + 0.015 * Math.Sqrt(0.5), x, y)
    End Sub
End Class
