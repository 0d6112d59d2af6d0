''' <summary>
''' Plays the host: lays out a drawing view of a U channel (2 mm sheet, inner radius 2 mm, walls
''' 50 mm apart and 30 mm high) in the CAD stand-in, runs AutoBendDimemsion2 and prints the
''' dimensions it added.
''' </summary>
Module Program
    Private ReadOnly body As New Component2()
    ''' <summary>
    ''' Vertices are looked up by their unrounded "x;y" text, so two edges ending at exactly the
    ''' same coordinates share one Vertex object instead of holding two equal ones.
    ''' </summary>
    Private ReadOnly vertices As New Dictionary(Of String, Vertex)

    Private Function Point(x As Double, y As Double) As Vertex
        Dim key As String = x & ";" & y
        If Not vertices.ContainsKey(key) Then vertices(key) = New Vertex(x, y, 0)
        Return vertices(key)
    End Function

    Private Sub Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        body.AddEdge(New Edge(Point(x1, y1), Point(x2, y2)))
    End Sub

    Private Sub Arc(cx As Double, cy As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        ' The arc edge gets its centre and the normal {0, 0, 1}, the same normal SheetBuilder.Arc
        ' uses for a counter-clockwise arc.
        body.AddEdge(New Edge(Point(x1, y1), Point(x2, y2), {cx, cy, 0}, {0, 0, 1}))
    End Sub

    Private Function Describe(entity As Object) As String
        If TypeOf entity Is Vertex Then
            Dim p As Double() = CType(entity, Vertex).GetPoint()
            ' Coordinates are kept in metres and printed in millimetres, so 0.05 prints as 50.
            Return String.Format("vertex ({0:0.###}, {1:0.###}) mm", p(0) * 1000, p(1) * 1000)
        End If
        ' Anything that is not a Vertex is cast to Edge, and CType throws InvalidCastException for
        ' any other kind of entity.
        Dim e As Edge = CType(entity, Edge)
        Dim a As Double() = e.GetStartVertex().GetPoint(), b As Double() = e.GetEndVertex().GetPoint()
        Return String.Format("line ({0:0.###}, {1:0.###})-({2:0.###}, {3:0.###}) mm", a(0) * 1000, a(1) * 1000, b(0) * 1000, b(1) * 1000)
    End Function

    Sub Main()
        ' Coordinates are in metres. The twelve edges trace the channel: the outer and inner left
        ' wall and its top cap, the outer (4 mm) and inner (2 mm) arcs of the left bend about
        ' (0.004, 0.004), the outer and inner bottom, then the right bend about (0.046, 0.004) and
        ' the right wall.
        Line(0, 0.004, 0, 0.03)
        Line(0.002, 0.004, 0.002, 0.03)
        Line(0, 0.03, 0.002, 0.03)
        Arc(0.004, 0.004, 0, 0.004, 0.004, 0)
        Arc(0.004, 0.004, 0.002, 0.004, 0.004, 0.002)
        Line(0.004, 0, 0.046, 0)
        Line(0.004, 0.002, 0.046, 0.002)
        Arc(0.046, 0.004, 0.046, 0, 0.05, 0.004)
        Arc(0.046, 0.004, 0.046, 0.002, 0.048, 0.004)
        Line(0.05, 0.004, 0.05, 0.03)
        Line(0.048, 0.004, 0.048, 0.03)
        Line(0.048, 0.03, 0.05, 0.03)

        Dim app As New SldWorks()
        Dim drawing As New DrawingDoc()
        ' With an identity rotation, offset (0.1, 0.1) and scale 1, a model point (x, y) lands on
        ' the sheet at (x + 0.1, y + 0.1).
        Dim view As View = drawing.AddView(New View("Drawing View1", New PartDoc(), New MathTransform({1, 0, 0, 0, 1, 0, 0, 0, 1}, {0.1, 0.1, 0}, 1)))
        view.AddComponent(body)
        ' The active document and view must both be set before the tool runs; the tests show it
        ' only reports a message when either is missing.
        drawing.ActiveDrawingView = view
        app.ActiveDoc = drawing

        Dim tool As New Ixrivia.WelvaVio()
        tool.swApp = app
        tool.AutoBendDimemsion2()

        ' For this channel the tests expect no messages, only the three dimensions.
        For Each message As String In app.Messages
            Console.WriteLine("message: " & message)
        Next
        For Each d As DisplayDimension In drawing.Dimensions
            Console.WriteLine("{0:0.###} mm at ({1:0.###}, {2:0.###}) mm on the sheet: {3}", d.Value * 1000, d.X * 1000, d.Y * 1000,
                              String.Join(" to ", d.Entities.Select(AddressOf Describe)))
        Next
    End Sub
End Module
