''' <summary>
''' Plays the host for the drawing tests: a drawing whose view shows a body drawn in the model's
''' XY plane, placed on the sheet at (0.2, 0.15), scale 1.
''' </summary>
Friend Class PlateSheet
    Public ReadOnly App As New SldWorks()
    Public ReadOnly Drawing As New DrawingDoc()
    Public ReadOnly View As View
    Public ReadOnly Body As New Component2()

    Public Sub New(Optional referenced As ModelDoc2 = Nothing)
        View = Drawing.AddView(New View("Drawing View1", If(referenced, New PartDoc()),
                                        New MathTransform({1, 0, 0, 0, 1, 0, 0, 0, 1}, {0.2, 0.15, 0}, 1)))
        Drawing.ActiveDrawingView = View
        App.ActiveDoc = Drawing
    End Sub

    ''' <summary>Adds the body, with one line through each pair of the given x, y corners in turn, closing the loop.</summary>
    Public Function Outline(ParamArray xy As Double()) As Edge()
        View.AddComponent(Body)
        Dim corners As Vertex() = Enumerable.Range(0, xy.Length \ 2).Select(Function(i) New Vertex(xy(2 * i), xy(2 * i + 1), 0)).ToArray()
        Return corners.Select(Function(c, i) Body.AddEdge(New Edge(c, corners((i + 1) Mod corners.Length)))).ToArray()
    End Function
End Class
