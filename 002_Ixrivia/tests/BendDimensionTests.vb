''' <summary>
''' Runs AutoBendDimemsion2 on sheet-metal profiles drawn with SheetBuilder and checks the
''' dimensions it leaves in the drawing, in the order they were added, with their entities, values
''' and places on the sheet. Each test draws its geometry first, then calls Run, which gives the
''' builder's App to a new WelvaVio, so the tool reaches the geometry only through that App's active
''' drawing and view. Values are in metres or radians. Positions are given in model coordinates and
''' checked through SheetBuilder.AssertAt, which adds the view's offset. The last test checks the
''' messages given for each missing precondition and that no dimension is added.
''' </summary>
Public Class BendDimensionTests
    ''' <summary>
    ''' This is the precision argument of xUnit's Assert.Equal for doubles: both values must agree
    ''' when rounded to 7 decimals, about 0.1 micrometre in metres.
    ''' </summary>
    Private Const Tolerance As Integer = 7

    ''' <summary>A U channel 2 mm thick, inner radius 2 mm: walls 50 mm apart, 30 mm high.</summary>
    Private Shared Function Channel() As SheetBuilder
        Dim s As New SheetBuilder()
        ' The order of these calls fixes the edge indices used below: 0 is the outer left wall, 5
        ' the outer bottom and 9 the outer right wall.
        s.Line(0, 0.004, 0, 0.03)
        s.Line(0.002, 0.004, 0.002, 0.03)
        s.Line(0, 0.03, 0.002, 0.03)
        s.Arc(0.004, 0.004, 0, 0.004, 0.004, 0)
        s.Arc(0.004, 0.004, 0.002, 0.004, 0.004, 0.002)
        s.Line(0.004, 0, 0.046, 0)
        s.Line(0.004, 0.002, 0.046, 0.002)
        s.Arc(0.046, 0.004, 0.046, 0, 0.05, 0.004)
        s.Arc(0.046, 0.004, 0.046, 0.002, 0.048, 0.004)
        s.Line(0.05, 0.004, 0.05, 0.03)
        s.Line(0.048, 0.004, 0.048, 0.03)
        s.Line(0.048, 0.03, 0.05, 0.03)
        Return s
    End Function

    Private Shared Function Run(s As SheetBuilder) As WelvaVio
        Dim tool As New WelvaVio()
        tool.swApp = s.App
        tool.AutoBendDimemsion2()
        Return tool
    End Function

    <Fact>
    Public Sub TwoRightAngleBendsGetTheWidthAndBothFlangeHeights()
        Dim s As SheetBuilder = Channel()
        Dim edges As Object() = s.View.GetVisibleEntities2(s.Body, swViewEntityType_e.swViewEntityType_Edge)
        ' The indices rely on the view returning edges in the order they were added.
        Dim outerLeft As Edge = edges(0), outerBottom As Edge = edges(5), outerRight As Edge = edges(9)

        Run(s)

        Dim dims As List(Of DisplayDimension) = s.Drawing.Dimensions
        Assert.Equal(3, dims.Count)
        Assert.Equal(New Object() {outerLeft, outerRight}, dims(0).Entities)
        ' The width runs from the outer left wall at x = 0 to the outer right wall at x = 0.05.
        ' Its text sits at the middle, x = 0.025, 3.5 mm below the bottom.
        Assert.Equal(0.05, dims(0).Value, Tolerance)
        SheetBuilder.AssertAt(0.025, -0.0035, dims(0).X, dims(0).Y)
        ' Each flange height runs from the top outer corner of the wall to the outer bottom line
        ' at y = 0, giving 0.03. Its text sits 3.5 mm to the right of the wall's outer line, at
        ' the middle of the straight part: (0.004 + 0.03) / 2 = 0.017.
        Assert.Equal(New Object() {s.Point(0, 0.03), outerBottom}, dims(1).Entities)
        Assert.Equal(0.03, dims(1).Value, Tolerance)
        SheetBuilder.AssertAt(0.0035, 0.017, dims(1).X, dims(1).Y)
        Assert.Equal(New Object() {s.Point(0.05, 0.03), outerBottom}, dims(2).Entities)
        Assert.Equal(0.03, dims(2).Value, Tolerance)
        SheetBuilder.AssertAt(0.0535, 0.017, dims(2).X, dims(2).Y)
        Assert.Empty(s.App.Messages)
    End Sub

    <Fact>
    Public Sub BendThatIsNotRightAngledGetsItsAngleAndAHelperPointAtTheOuterCrossing()
        ' A 90 degree bend whose arcs start on the bottom flange, then a 45 degree bend whose
        ' flange runs 20 mm up at 45 degrees.
        Dim s As New SheetBuilder()
        ' c is cos 45° = sin 45°, so 0.004 * c is each coordinate step of a 45° move along the 4
        ' mm radius.
        Dim c As Double = Math.Sqrt(0.5)
        ' These arcs are drawn clockwise from the bottom flange to the wall, so their ends are the
        ' reverse of the first bend in Channel.
        s.Arc(0.004, 0.004, 0.004, 0, 0, 0.004, clockwise:=True)
        s.Arc(0.004, 0.004, 0.004, 0.002, 0.002, 0.004, clockwise:=True)
        Dim outerLeft As Edge = s.Line(0, 0.004, 0, 0.03)
        s.Line(0.002, 0.004, 0.002, 0.03)
        s.Line(0, 0.03, 0.002, 0.03)
        Dim outerBottom As Edge = s.Line(0.004, 0, 0.046, 0)
        Dim innerBottom As Edge = s.Line(0.004, 0.002, 0.046, 0.002)
        ' The outer arc ends 45° below and to the right of the centre (0.046, 0.004), at about
        ' (0.04883, 0.00117); the sloped lines start there.
        s.Arc(0.046, 0.004, 0.046, 0, 0.046 + 0.004 * c, 0.004 - 0.004 * c)
        s.Arc(0.046, 0.004, 0.046, 0.002, 0.046 + 0.002 * c, 0.004 - 0.002 * c)
        s.Line(0.046 + 0.004 * c, 0.004 - 0.004 * c, 0.046 + 0.004 * c + 0.02 * c, 0.004 - 0.004 * c + 0.02 * c)
        Dim innerSloped As Edge = s.Line(0.046 + 0.002 * c, 0.004 - 0.002 * c, 0.046 + 0.002 * c + 0.02 * c, 0.004 - 0.002 * c + 0.02 * c)
        Dim farEnd As Vertex = s.Point(0.046 + 0.004 * c + 0.02 * c, 0.004 - 0.004 * c + 0.02 * c)
        s.Line(0.046 + 0.004 * c + 0.02 * c, 0.004 - 0.004 * c + 0.02 * c, 0.046 + 0.002 * c + 0.02 * c, 0.004 - 0.002 * c + 0.02 * c)

        Run(s)

        Dim dims As List(Of DisplayDimension) = s.Drawing.Dimensions
        Assert.Equal(4, dims.Count)
        Assert.True(dims(0).IsAngle)
        Assert.Equal(New Object() {innerBottom, innerSloped}, dims(0).Entities)
        ' The angle between the inner bottom and inner sloped lines is 180° − 45° = 135°.
        Assert.Equal(3 * Math.PI / 4, dims(0).Value, Tolerance)

        ' The helper point lies where the outer bottom line meets the outer sloped line.
        Dim helper As SketchPoint = dims(1).Entities(1)
        ' The outer sloped line rises at 45° from (0.046 + 0.004c, 0.004 − 0.004c), so it meets y
        ' = 0 a further 0.004 − 0.004c to the left, at about 0.04766.
        Dim crossingX As Double = 0.046 + 0.004 * c - (0.004 - 0.004 * c)
        SheetBuilder.AssertAt(crossingX, 0, helper.X, helper.Y)
        Assert.Equal("SR20191004", helper.Layer)
        Assert.False(s.Drawing.GetLayerManager().GetLayer("SR20191004").Visible)
        Assert.Equal(New Object() {outerLeft, helper}, dims(1).Entities)
        ' The width is taken from the outer left wall at x = 0, so its value equals crossingX.
        Assert.Equal(crossingX, dims(1).Value, Tolerance)

        Assert.Equal(New Object() {s.Point(0, 0.03), outerBottom}, dims(2).Entities)
        Assert.Equal(0.03, dims(2).Value, Tolerance)
        ' The sloped flange is measured to the helper point, not to the bottom line.
        Assert.Equal(New Object() {farEnd, helper}, dims(3).Entities)
        ' Measured from the helper point, the flange gains the stretch from the crossing to the
        ' arc's end: (0.004 − 0.004c) / c ≈ 0.00166, for about 0.02166 in total.
        Assert.Equal(0.02 + 0.004 * (1 - c) / c, dims(3).Value, Tolerance)
    End Sub

    <Fact>
    Public Sub UnrelatedBendsMissingTheSameLineGetNoDimensionBetweenThem()
        ' Two separate L brackets side by side, each without the inner line of its bottom flange.
        Dim s As New SheetBuilder()
        ' The second bracket is shifted 0.1 m to the right. The test expects no dimension at all,
        ' not even one spanning the two brackets.
        For Each dx As Double In {0, 0.1}
            s.Line(dx, 0.004, dx, 0.03)
            s.Line(dx + 0.002, 0.004, dx + 0.002, 0.03)
            s.Line(dx, 0.03, dx + 0.002, 0.03)
            s.Arc(dx + 0.004, 0.004, dx, 0.004, dx + 0.004, 0)
            s.Arc(dx + 0.004, 0.004, dx + 0.002, 0.004, dx + 0.004, 0.002)
            s.Line(dx + 0.004, 0, dx + 0.03, 0)
        Next

        Run(s)

        Assert.Empty(s.Drawing.Dimensions)
    End Sub

    <Fact>
    Public Sub TellsTheUserWhatIsMissingAndAddsNothing()
        Dim s As New SheetBuilder()
        ' Each Run below is a separate failing case: no document, a part document, a drawing
        ' without an active view, and a view with no component.
        s.App.ActiveDoc = Nothing
        Run(s)
        s.App.ActiveDoc = New PartDoc()
        Run(s)
        s.App.ActiveDoc = s.Drawing
        s.Drawing.ActiveDrawingView = Nothing
        Run(s)
        ' No component is added to this view, so it shows no entities.
        s.Drawing.ActiveDrawingView = s.Drawing.AddView(New View("Empty", New PartDoc(), New MathTransform({1, 0, 0, 0, 1, 0, 0, 0, 1}, {0, 0, 0}, 1)))
        Run(s)
        ' The view here references an assembly; it still gets one line so that the check on the
        ' referenced document type is reached.
        Dim assembly As New SheetBuilder(New ModelDoc2(SolidWorks.Interop.swconst.swDocumentTypes_e.swDocASSEMBLY))
        assembly.Line(0, 0, 0.01, 0)
        Run(assembly)

        ' Messages are checked in call order, one per Run. Both the missing document and the part
        ' document give the same message.
        Assert.Equal({"请进入工程图", "请进入工程图", "请选择一个视图", "视图无实体"}, s.App.Messages)
        Assert.Equal({"目前仅适用于零件"}, assembly.App.Messages)
        Assert.Empty(s.Drawing.Dimensions)
        Assert.Empty(assembly.Drawing.Dimensions)
    End Sub
End Class
