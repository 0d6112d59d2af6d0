' Stand-in for the CAD host's model geometry and drawing views: edges on shared vertices with
' line and circle curves, components, and views that place them on the sheet.
Namespace SolidWorks.Interop.sldworks
    Public MustInherit Class Entity
    End Class

    Public Class Vertex
        Inherits Entity
        Private ReadOnly point As Double()
        Friend Component As Component2

        Public Sub New(x As Double, y As Double, z As Double)
            point = {x, y, z}
        End Sub

        Public Function GetPoint() As Object
            Return point.Clone()
        End Function

        ''' <summary>Selects the vertex in the view that shows its component.</summary>
        Public Function Select2(append As Boolean, data As SelectData) As Boolean
            If Component Is Nothing OrElse Component.View Is Nothing Then Return False
            Return Component.View.SelectEntity(Me, append)
        End Function
    End Class

    Public Class Edge
        Inherits Entity
        Private ReadOnly startVertex As Vertex
        Private ReadOnly endVertex As Vertex
        Private ReadOnly curve As Curve
        ''' <summary>Nothing: seen from both sides; True or False: seen only with the view flipped or not.</summary>
        Public Property SeenWhenFlipped As Boolean?

        ''' <summary>A straight edge.</summary>
        Public Sub New(startVertex As Vertex, endVertex As Vertex)
            Me.New(startVertex, endVertex, New Curve(startVertex.GetPoint(), endVertex.GetPoint()))
        End Sub

        ''' <summary>A circular edge from start to end, counter-clockwise about axis; a full circle when both are one vertex.</summary>
        Public Sub New(startVertex As Vertex, endVertex As Vertex, centre As Double(), axis As Double())
            Me.New(startVertex, endVertex, New Curve(centre, axis, startVertex.GetPoint(), endVertex.GetPoint()))
        End Sub

        Private Sub New(startVertex As Vertex, endVertex As Vertex, curve As Curve)
            Me.startVertex = startVertex
            Me.endVertex = endVertex
            Me.curve = curve
        End Sub

        Public Function GetCurve() As Curve
            Return curve
        End Function

        Public Function GetStartVertex() As Vertex
            Return startVertex
        End Function

        Public Function GetEndVertex() As Vertex
            Return endVertex
        End Function

        ''' <summary>The start point, then the end point.</summary>
        Public Function GetCurveParams2() As Object
            ' Only six values come back here, whereas SolidWorks follows the two points with the
            ' start and end parameters and further packed values in the same array.
            Return CType(startVertex.GetPoint(), Double()).Concat(CType(endVertex.GetPoint(), Double())).ToArray()
        End Function
    End Class

    ''' <summary>A line (point and unit direction, parameter = length) or a circle arc (parameter = angle).</summary>
    Public Class Curve
        Private ReadOnly origin As Double()
        Private ReadOnly direction As Double()
        Private ReadOnly axis As Double()
        Private ReadOnly radius As Double
        Private ReadOnly endParameter As Double

        Friend Sub New(startPoint As Double(), endPoint As Double())
            origin = startPoint
            direction = Subtract(endPoint, startPoint)
            endParameter = Length(direction)
            direction = Scale(direction, 1 / endParameter)
        End Sub

        Friend Sub New(centre As Double(), axis As Double(), startPoint As Double(), endPoint As Double())
            origin = centre
            Me.axis = Scale(axis, 1 / Length(axis))
            direction = Subtract(startPoint, centre)
            radius = Length(direction)
            direction = Scale(direction, 1 / radius)
            Dim toEnd As Double() = Subtract(endPoint, centre)
            endParameter = Math.Atan2(Dot(Cross(Me.axis, direction), toEnd), Dot(direction, toEnd))
            If endParameter <= 0.000000001 Then endParameter += 2 * Math.PI
        End Sub

        Public Function IsLine() As Boolean
            Return axis Is Nothing
        End Function

        Public Function IsCircle() As Boolean
            Return axis IsNot Nothing
        End Function

        ''' <summary>Centre, axis, radius; Nothing for a line.</summary>
        Public ReadOnly Property CircleParams As Object
            Get
                If IsLine() Then Return Nothing
                Return origin.Concat(axis).Concat({radius}).ToArray()
            End Get
        End Property

        Public Function GetEndParams(ByRef startParameter As Double, ByRef endParameter As Double, ByRef isClosed As Boolean, ByRef isPeriodic As Boolean) As Boolean
            startParameter = 0
            endParameter = Me.endParameter
            isClosed = IsCircle() AndAlso Me.endParameter >= 2 * Math.PI
            isPeriodic = IsCircle()
            Return True
        End Function

        ''' <summary>The point at the parameter, then the first derivative there.</summary>
        Public Function Evaluate(parameter As Double) As Object
            If IsLine() Then Return Add(origin, Scale(direction, parameter)).Concat(direction).ToArray()
            Dim other As Double() = Cross(axis, direction)
            Dim c As Double = Math.Cos(parameter), s As Double = Math.Sin(parameter)
            Dim point As Double() = Add(origin, Add(Scale(direction, radius * c), Scale(other, radius * s)))
            Return point.Concat(Add(Scale(direction, -radius * s), Scale(other, radius * c))).ToArray()
        End Function

        Private Shared Function Add(a As Double(), b As Double()) As Double()
            Return {a(0) + b(0), a(1) + b(1), a(2) + b(2)}
        End Function

        Private Shared Function Subtract(a As Double(), b As Double()) As Double()
            Return {a(0) - b(0), a(1) - b(1), a(2) - b(2)}
        End Function

        Private Shared Function Scale(a As Double(), factor As Double) As Double()
            Return {a(0) * factor, a(1) * factor, a(2) * factor}
        End Function

        Private Shared Function Dot(a As Double(), b As Double()) As Double
            Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
        End Function

        Private Shared Function Cross(a As Double(), b As Double()) As Double()
            Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        End Function

        Private Shared Function Length(a As Double()) As Double
            Return Math.Sqrt(Dot(a, a))
        End Function
    End Class

    ''' <summary>The outline of a curved face as the view sees it, a straight segment.</summary>
    Public Class SilhouetteEdge
        Private ReadOnly startPoint As Double()
        Private ReadOnly endPoint As Double()

        Public Sub New(startPoint As Double(), endPoint As Double())
            Me.startPoint = startPoint
            Me.endPoint = endPoint
        End Sub

        Public Function GetCurve() As Curve
            Return New Curve(startPoint, endPoint)
        End Function
    End Class

    ''' <summary>A body shown in a view: its edges (and so their vertices) and silhouette edges.</summary>
    Public Class Component2
        Friend View As View
        Friend ReadOnly Edges As New List(Of Edge)
        Friend ReadOnly SilhouetteEdges As New List(Of SilhouetteEdge)

        Public Function AddEdge(edge As Edge) As Edge
            Edges.Add(edge)
            edge.GetStartVertex().Component = Me
            edge.GetEndVertex().Component = Me
            Return edge
        End Function

        Public Function AddSilhouetteEdge(edge As SilhouetteEdge) As SilhouetteEdge
            SilhouetteEdges.Add(edge)
            Return edge
        End Function
    End Class

    Public Interface IView
        ReadOnly Property ModelToViewTransform As MathTransform
    End Interface

    Public Class View
        Implements IView
        Private ReadOnly placement As MathTransform
        Private ReadOnly components As New List(Of Component2)
        Public Property Name As String
        Public Property ReferencedDocument As ModelDoc2
        Public Property FlipView As Boolean
        Public Property IsFlatPatternView As Boolean
        Public Property OrientationName As String = ""
        ''' <summary>Radians, counter-clockwise, about the view's centre.</summary>
        Public Property Rotation As Double
        Public Property Drawing As DrawingDoc

        ''' <summary>placement maps model coordinates to sheet coordinates before any rotation.</summary>
        Public Sub New(name As String, referencedDocument As ModelDoc2, placement As MathTransform)
            Me.Name = name
            Me.ReferencedDocument = referencedDocument
            Me.placement = placement
        End Sub

        Public Function AddComponent(component As Component2) As Component2
            components.Add(component)
            component.View = Me
            Return component
        End Function

        Public ReadOnly Property ModelToViewTransform As MathTransform Implements IView.ModelToViewTransform
            Get
                Return placement.Turned(Rotation)
            End Get
        End Property

        Public Function GetVisibleComponentCount() As Integer
            Return components.Count
        End Function

        Public Function GetVisibleComponents() As Object
            Return If(components.Count = 0, Nothing, components.ToArray())
        End Function

        ''' <summary>Edges, their vertices or silhouette edges of one component, or of all for Nothing.</summary>
        Public Function GetVisibleEntities2(component As Object, type As Integer) As Object
            Dim shown As List(Of Component2) = If(component Is Nothing, components, New List(Of Component2) From {component})
            Dim edges = shown.SelectMany(Function(c) c.Edges).Where(Function(e) e.SeenWhenFlipped Is Nothing OrElse e.SeenWhenFlipped.Value = FlipView)
            Dim found As Object()
            Select Case type
                Case swViewEntityType_e.swViewEntityType_Edge
                    found = edges.ToArray()
                Case swViewEntityType_e.swViewEntityType_Vertex
                    found = edges.SelectMany(Function(e) {e.GetStartVertex(), e.GetEndVertex()}).Distinct().ToArray()
                Case swViewEntityType_e.swViewEntityType_SilhouetteEdge
                    found = shown.SelectMany(Function(c) c.SilhouetteEdges).ToArray()
                ' Any other kind, such as faces, gives Nothing in this stub, whereas SolidWorks
                ' also reports faces and other view entities.
                Case Else
                    found = {}
            End Select
            Return If(found.Length = 0, Nothing, found)
        End Function

        Public Function GetVisibleEntityCount2(component As Object, type As Integer) As Integer
            Dim found As Object() = GetVisibleEntities2(component, type)
            Return If(found Is Nothing, 0, found.Length)
        End Function

        Public Function SelectEntity(entity As Object, append As Boolean) As Boolean
            If Drawing Is Nothing Then Return False
            Return Drawing.SelectItem(entity, Me, append)
        End Function

        Public Function GetSketch() As Sketch
            Return New Sketch(Me)
        End Function

        Public Function GetOrientationName() As String
            Return OrientationName
        End Function

        Public Function GetNextView() As View
            Return If(Drawing Is Nothing, Nothing, Drawing.NextView(Me))
        End Function

        ''' <summary>xmin, ymin, xmax, ymax on the sheet of the vertices the view shows.</summary>
        Public Function GetOutline() As Object
            Dim vertices As Object() = GetVisibleEntities2(Nothing, 2)
            ' Only vertex positions are bounded here, so an arc bulging past its end vertices lies
            ' outside the box, and a view with no vertices gives a zero-size box at the sheet
            ' position of the model origin; SolidWorks bounds the view's whole geometry.
            If vertices Is Nothing Then vertices = {New Vertex(0, 0, 0)}
            Dim transform As MathTransform = ModelToViewTransform
            Dim points = vertices.Select(Function(v) transform.Apply(CType(v, Vertex).GetPoint())).ToList()
            Return New Double() {points.Min(Function(p) p(0)), points.Min(Function(p) p(1)), points.Max(Function(p) p(0)), points.Max(Function(p) p(1))}
        End Function
    End Class

    ''' <summary>The sketch of a view, whose space has its origin at the view's centre.</summary>
    Public Class Sketch
        Private ReadOnly view As View

        Friend Sub New(view As View)
            Me.view = view
        End Sub

        Public ReadOnly Property ModelToSketchTransform As MathTransform
            Get
                Dim centre As Double() = view.ModelToViewTransform.Apply({0, 0, 0})
                Return New MathTransform({1, 0, 0, 0, 1, 0, 0, 0, 1}, {-centre(0), -centre(1), -centre(2)}, 1)
            End Get
        End Property
    End Class
End Namespace
