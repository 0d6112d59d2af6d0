Imports drtemp

Public Class CommonMethodTests
    <Fact>
    Public Sub DimensionViewChecksTheViewThenStopsAtItsHiddenMemberNames()
        Dim s As New PlateSheet()
        Dim tool As New CommonMethod()
        s.App.ActiveDoc = Nothing
        tool.DimensionView(s.App)
        s.App.ActiveDoc = New PartDoc()
        tool.DimensionView(s.App)
        s.App.ActiveDoc = s.Drawing
        s.Drawing.ActiveDrawingView = Nothing
        tool.DimensionView(s.App)
        s.Drawing.ActiveDrawingView = s.View
        ' PlateSheet only adds its body in Outline, so at this point the active view shows
        ' nothing.
        tool.DimensionView(s.App)
        Dim assembly As New PlateSheet(New ModelDoc2(SolidWorks.Interop.swconst.swDocumentTypes_e.swDocASSEMBLY))
        ' Each new sheet copies the earlier messages, so hole.App ends up holding all six in call
        ' order.
        assembly.App.Messages.AddRange(s.App.Messages)
        assembly.Outline(0, 0, 0.1, 0, 0.1, 0.06, 0, 0.06)
        tool.DimensionView(assembly.App)
        Dim hole As New PlateSheet()
        hole.App.Messages.AddRange(assembly.App.Messages)
        Dim rim As New Vertex(0.01, 0, 0)
        ' The only edge starts and ends at the same vertex, a full circle.
        hole.View.AddComponent(hole.Body).AddEdge(New Edge(rim, rim, {0, 0, 0}, {0, 0, 1}))
        tool.DimensionView(hole.App)

        ' Each expected id is turned into its text by CommonMethod.GetText: 610 twice for the
        ' missing document and the part document, then one id each for no view, an empty view, an
        ' assembly and the circle.
        Assert.Equal({610, 610, 626, 644, 658, 678}.Select(AddressOf CommonMethod.GetText), hole.App.Messages)
        Assert.Empty(s.Drawing.Dimensions)
        Assert.Empty(assembly.Drawing.Dimensions)
        Assert.Empty(hole.Drawing.Dimensions)

        Dim plate As New PlateSheet()
        plate.Outline(0, 0, 0.1, 0, 0.1, 0.06, 0, 0.06)
        ' An outline that passes every check leaves no message; the call then throws
        ' MissingMemberException.
        Assert.Throws(Of MissingMemberException)(Sub() tool.DimensionView(plate.App))
        Assert.Empty(plate.App.Messages)
    End Sub

    <Fact>
    Public Sub AutoDimensionOutlineFromInternetReportsAPartAsItDoesNoDocument()
        ' Both end at the same message box, which throws where there is no display.
        Dim app As New SldWorks()
        ' Record.Exception returns Nothing when nothing is thrown, and ?.GetType() lets both be
        ' Nothing and still compare equal.
        Dim noDocument As Exception = Record.Exception(Sub() CommonMethod.AutoDimensionOutlineFromInternet(app))
        app.ActiveDoc = New PartDoc()
        Dim part As Exception = Record.Exception(Sub() CommonMethod.AutoDimensionOutlineFromInternet(app))

        Assert.Equal(noDocument?.GetType(), part?.GetType())
    End Sub

    <Fact>
    Public Sub EnableFlatternReportsAPartWithoutSheetMetal()
        Dim part As New PartDoc()
        part.AddFeature(New Feature("Boss-Extrude1", "Extrusion"))
        part.AddFeature(New Feature("Fillet1", "Fillet"))
        ' Each ByRef starts at the opposite of its expected value, so the assertions show the
        ' method wrote every one.
        Dim done As Boolean = False, enable As Boolean = True, thickness As Double = 1

        Assert.True(CommonMethod.EnableFlattern(part, done, enable, thickness))
        Assert.True(done)
        Assert.False(enable)
        Assert.Equal(0, thickness)
    End Sub
End Class
