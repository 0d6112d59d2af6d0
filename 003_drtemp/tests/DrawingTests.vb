Imports drtemp

Public Class DrawingTests
    <Fact>
    Public Sub DimBoundaryAddsTheOverallWidthAndHeight()
        Dim s As New PlateSheet()
        ' An L: the leftmost and rightmost vertices, (0, 0.07) and (0.09, 0.02), are not level.
        s.Outline(0, 0, 0.09, 0, 0.09, 0.02, 0.02, 0.02, 0.02, 0.07, 0, 0.07)

        Call New drawing().DimBoundary(s.App, s.Drawing, s.View)

        Dim dims As List(Of DisplayDimension) = s.Drawing.Dimensions
        Assert.Equal(2, dims.Count)
        Assert.Equal(0.09, dims(0).Value, 9)
        ' Sheet positions include the view's offset (0.2, 0.15). The width's text sits at the
        ' middle, 0.2 + 0.045, and at the top, 0.15 + 0.07.
        Assert.Equal(0.245, dims(0).X, 9)
        Assert.Equal(0.22, dims(0).Y, 9)
        Assert.Equal(0.07, dims(1).Value, 9)
        ' The height's text sits on the left edge, 0.2 + 0, at mid-height, 0.15 + 0.035.
        Assert.Equal(0.2, dims(1).X, 9)
        Assert.Equal(0.185, dims(1).Y, 9)
    End Sub

    <Fact>
    Public Sub FipViewKeepsTheFlipThatShowsMoreEdges()
        Dim s As New PlateSheet()
        Dim edges As Edge() = s.Outline(0, 0, 0.1, 0, 0.1, 0.06, 0, 0.06)
        ' edges(3) is left unset, so two edges are seen flipped against one unflipped, and the
        ' flip is kept.
        edges(0).SeenWhenFlipped = False
        edges(1).SeenWhenFlipped = True
        edges(2).SeenWhenFlipped = True

        Call New drawing().FipView(s.View)
        Assert.True(s.View.FlipView)

        ' One edge seen from each side: an equal count puts the first state back.
        edges(2).SeenWhenFlipped = Nothing
        Call New drawing().FipView(s.View)
        Assert.True(s.View.FlipView)
    End Sub

    Private Shared Function Rotate(s As PlateSheet, x1 As Double, y1 As Double, count As Double) As Boolean
        ' The three arrays hold the x, y and z values of three picked points: (x1, y1, 0), the
        ' corner (0, 0, 0) and (0.01, 0, 0). The last array gives the point count.
        Return New drawing().swRotate2(s.App, s.Drawing, False, {x1, 0, 0.01}, {y1, 0, 0}, {0, 0, 0}, 0, {count}, s.View)
    End Function

    <Fact>
    Public Sub SwRotate2TurnsAFlatPatternToThePickedPoints()
        ' Each pick gives x1, y1 and the rotation expected in radians.
        For Each pick In {({0, 0.05, Math.PI / 2}), ({0.03, 0.03, 3 * Math.PI / 4}), ({0.05, 0, 0})}
            Dim s As New PlateSheet()
            s.View.IsFlatPatternView = True
            Assert.True(Rotate(s, pick(0), pick(1), 3))
            Assert.Equal(pick(2), s.View.Rotation, 9)
            ' The sketch inference preference must be on after each call.
            Assert.True(s.App.UserPreferenceToggles(SolidWorks.Interop.swconst.swUserPreferenceToggle_e.swSketchInference))
        Next

        Dim fewer As New PlateSheet()
        fewer.View.IsFlatPatternView = True
        ' With a count of 2 the call returns False and the view is not turned.
        Assert.False(Rotate(fewer, 0, 0.05, 2))
        Assert.Equal(0, fewer.View.Rotation)

        Dim folded As New PlateSheet()
        ' A view that is not a flat pattern gives True but keeps its rotation.
        Assert.True(Rotate(folded, 0, 0.05, 3))
        Assert.Equal(0, folded.View.Rotation)
    End Sub
End Class
