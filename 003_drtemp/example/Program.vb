''' <summary>
''' Plays the host: lays out the flat pattern of a 120 x 80 mm plate in the CAD stand-in, then
''' calls drawing.DimBoundary, FipView and swRotate2 and prints the dimensions and the rotation.
''' </summary>
Module Program
    Sub Main()
        Dim app As New SldWorks()
        Dim drawingDoc As New DrawingDoc()
        Dim view As View = drawingDoc.AddView(New View("Flat pattern", New PartDoc(), New MathTransform({1, 0, 0, 0, 1, 0, 0, 0, 1}, {0.15, 0.1, 0}, 1)))
        view.IsFlatPatternView = True
        Dim plate As Component2 = view.AddComponent(New Component2())
        Dim corners As Vertex() = {New Vertex(0, 0, 0), New Vertex(0.12, 0, 0), New Vertex(0.12, 0.08, 0), New Vertex(0, 0.08, 0)}
        For i As Integer = 0 To 3
            plate.AddEdge(New Edge(corners(i), corners((i + 1) Mod 4)))
        Next
        app.ActiveDoc = drawingDoc

        Dim tool As New drtemp.drawing()
        tool.DimBoundary(app, drawingDoc, view)
        tool.FipView(view)
        ' Three picked points, the corner (0, 0) in the middle: the farther one, (0.12, 0.08), sets
        ' the turn.
        tool.swRotate2(app, drawingDoc, False, {0.12, 0, 0}, {0.08, 0, 0.08}, {0, 0, 0}, 0, {3}, view)

        For Each d As DisplayDimension In drawingDoc.Dimensions
            Console.WriteLine("dimension {0:0.###} mm at ({1:0.###}, {2:0.###}) mm", d.Value * 1000, d.X * 1000, d.Y * 1000)
        Next
        Console.WriteLine("flipped: {0}", view.FlipView)
        Console.WriteLine("rotation: {0:0.###} degrees", view.Rotation * 180 / Math.PI)
    End Sub
End Module
