''' <summary>
''' Plays the host for the tests: a drawing with one view of a part profile drawn in the model's
''' XY plane, placed on the sheet at Offset, scale 1. Vertices are shared by their coordinates.
''' </summary>
Friend Class SheetBuilder
    Public Shared ReadOnly Offset As Double() = {0.2, 0.15}
    Public ReadOnly App As New SldWorks()
    Public ReadOnly Drawing As New DrawingDoc()
    Public ReadOnly View As View
    Public ReadOnly Body As New Component2()
    Private ReadOnly vertices As New Dictionary(Of String, Vertex)

    Public Sub New(Optional referenced As ModelDoc2 = Nothing)
        View = Drawing.AddView(New View("Drawing View1", If(referenced, New PartDoc()),
                                        New MathTransform({1, 0, 0, 0, 1, 0, 0, 0, 1}, {Offset(0), Offset(1), 0}, 1)))
        View.AddComponent(Body)
        Drawing.ActiveDrawingView = View
        App.ActiveDoc = Drawing
    End Sub

    Public Function Point(x As Double, y As Double) As Vertex
        Dim key As String = Math.Round(x, 9) & ";" & Math.Round(y, 9)
        If Not vertices.ContainsKey(key) Then vertices(key) = New Vertex(x, y, 0)
        Return vertices(key)
    End Function

    Public Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Edge
        Return Body.AddEdge(New Edge(Point(x1, y1), Point(x2, y2)))
    End Function

    ''' <summary>An arc about (cx, cy) from (x1, y1) to (x2, y2), counter-clockwise unless clockwise.</summary>
    Public Function Arc(cx As Double, cy As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double, Optional clockwise As Boolean = False) As Edge
        Return Body.AddEdge(New Edge(Point(x1, y1), Point(x2, y2), {cx, cy, 0}, {0, 0, If(clockwise, -1, 1)}))
    End Function

    ''' <summary>Asserts that the sheet place (x, y) is where the model point (modelX, modelY) lies.</summary>
    Public Shared Sub AssertAt(modelX As Double, modelY As Double, x As Double, y As Double)
        Assert.Equal(modelX + Offset(0), x, 9)
        Assert.Equal(modelY + Offset(1), y, 9)
    End Sub
End Class
