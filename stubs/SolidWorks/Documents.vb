' Stand-in for the CAD host's documents: a selection list, dimensions that measure what is
' selected (in sheet coordinates), sketch points, layers and features, kept in memory.
Namespace SolidWorks.Interop.sldworks
    Public Class ModelDoc2
        Private ReadOnly documentType As swDocumentTypes_e
        ''' <summary>Each selected item with the view it was picked in (Nothing for sketch points and views).</summary>
        Friend ReadOnly Selection As New List(Of KeyValuePair(Of Object, View))
        Public ReadOnly Dimensions As New List(Of DisplayDimension)
        Public ReadOnly Property SketchManager As SketchManager
        Public ReadOnly Property Extension As ModelDocExtension
        Private ReadOnly layers As New LayerMgr()

        Public Sub New(documentType As swDocumentTypes_e)
            Me.documentType = documentType
            SketchManager = New SketchManager(Me)
            Extension = New ModelDocExtension(Me)
        End Sub

        Public Shadows Function [GetType]() As Integer
            Return documentType
        End Function

        Public Function GetLayerManager() As LayerMgr
            Return layers
        End Function

        Public Sub ClearSelection2(all As Boolean)
            Selection.Clear()
        End Sub

        Friend Function SelectItem(item As Object, view As View, append As Boolean) As Boolean
            If item Is Nothing Then Return False
            If Not append Then Selection.Clear()
            Selection.Add(New KeyValuePair(Of Object, View)(item, view))
            Return True
        End Function

        ''' <summary>
        ''' Empty here, whereas SolidWorks' SetPickMode returns the user to the default selection
        ''' mode.
        ''' </summary>
        Public Sub SetPickMode()
        End Sub

        ''' <summary>
        ''' "sgCOINCIDENT" with a sketch point and a line selected puts the point on the line: at
        ''' the foot of its perpendicular, or at the crossing with a line it already lies on.
        ''' </summary>
        Public Function SketchAddConstraints(constraint As String) As Boolean
            Dim point As SketchPoint = Selection.Select(Function(s) s.Key).OfType(Of SketchPoint)().FirstOrDefault()
            Dim line As Double() = Selection.Select(AddressOf SheetGeometry).FirstOrDefault(Function(g) g IsNot Nothing AndAlso g.Length = 4)
            ' Only sgCOINCIDENT between a sketch point and a line is applied, and any other
            ' relation name returns False here, whereas SolidWorks applies the named relation to
            ' whichever sketch entities are selected.
            If constraint <> "sgCOINCIDENT" Or point Is Nothing Or line Is Nothing Then Return False
            Dim crossing As Double() = If(point.OnLine Is Nothing, Nothing, Plane.Crossing(point.OnLine, line))
            If crossing Is Nothing Then crossing = Plane.Foot(point.X, point.Y, line)
            point.X = crossing(0)
            point.Y = crossing(1)
            point.OnLine = line
            Return True
        End Function

        Public Function AddDimension2(x As Double, y As Double, z As Double) As DisplayDimension
            Return AddMeasured(x, y, False)
        End Function

        Public Function AddHorizontalDimension2(x As Double, y As Double, z As Double) As DisplayDimension
            Return AddMeasured(x, y, True)
        End Function

        Public Function AddVerticalDimension2(x As Double, y As Double, z As Double) As DisplayDimension
            Return AddMeasured(x, y, False, True)
        End Function

        ''' <summary>
        ''' Measures the two selected items: two points, their x distance when the text's x lies
        ''' strictly between theirs and its y does not, their y distance the other way round, else
        ''' their straight distance; a point and a line, the point's distance to the line; two
        ''' parallel lines, their distance; two other lines, the angle between them, in radians.
        ''' Horizontal takes the x distance of their first points, vertical their y distance.
        ''' Nothing when the selection is not two such items.
        ''' </summary>
        Private Function AddMeasured(x As Double, y As Double, horizontal As Boolean, Optional vertical As Boolean = False) As DisplayDimension
            If Selection.Count <> 2 Then Return Nothing
            Dim a As Double() = SheetGeometry(Selection(0)), b As Double() = SheetGeometry(Selection(1))
            If a Is Nothing Or b Is Nothing Then Return Nothing
            If a.Length > b.Length Then
                Dim swap As Double() = a
                a = b
                b = swap
            End If
            Dim value As Double, isAngle As Boolean = False
            If horizontal Then
                value = Math.Abs(b(0) - a(0))
            ElseIf vertical Then
                value = Math.Abs(b(1) - a(1))
            ElseIf b.Length = 2 Then
                Dim acrossX As Boolean = Plane.Between(x, a(0), b(0)), acrossY As Boolean = Plane.Between(y, a(1), b(1))
                If acrossX And Not acrossY Then
                    value = Math.Abs(b(0) - a(0))
                ElseIf acrossY And Not acrossX Then
                    value = Math.Abs(b(1) - a(1))
                Else
                    value = Math.Sqrt((b(0) - a(0)) ^ 2 + (b(1) - a(1)) ^ 2)
                End If
            ElseIf a.Length = 2 Then
                value = Plane.Distance(a(0), a(1), b)
            Else
                Dim crossing As Double() = Plane.Crossing(a, b)
                If crossing Is Nothing Then
                    value = Plane.Distance(a(0), a(1), b)
                Else
                    isAngle = True
                    value = Plane.Angle(crossing, a, b)
                End If
            End If
            Dim added As New DisplayDimension(Selection.Select(Function(s) s.Key).ToArray(), value, isAngle, x, y)
            Dimensions.Add(added)
            Return added
        End Function

        ''' <summary>A selected item on the sheet: {x, y} for a point, {x1, y1, x2, y2} for a line, else Nothing.</summary>
        Private Shared Function SheetGeometry(selected As KeyValuePair(Of Object, View)) As Double()
            Dim sketchPoint = TryCast(selected.Key, SketchPoint)
            If sketchPoint IsNot Nothing Then Return {sketchPoint.X, sketchPoint.Y}
            If selected.Value Is Nothing Then Return Nothing
            Dim transform As MathTransform = selected.Value.ModelToViewTransform
            Dim vertex = TryCast(selected.Key, Vertex)
            If vertex IsNot Nothing Then Return transform.Apply(vertex.GetPoint()).Take(2).ToArray()
            Dim edge = TryCast(selected.Key, Edge)
            If edge Is Nothing OrElse Not edge.GetCurve().IsLine() Then Return Nothing
            Dim p1 As Double() = transform.Apply(edge.GetStartVertex().GetPoint())
            Dim p2 As Double() = transform.Apply(edge.GetEndVertex().GetPoint())
            Return {p1(0), p1(1), p2(0), p2(1)}
        End Function
    End Class

    ''' <summary>Plane geometry on sheet coordinates; a line is {x1, y1, x2, y2}.</summary>
    Friend Module Plane
        Function Between(v As Double, p As Double, q As Double) As Boolean
            Return Math.Min(p, q) < v And v < Math.Max(p, q)
        End Function

        Function Crossing(l1 As Double(), l2 As Double()) As Double()
            Dim d1x As Double = l1(2) - l1(0), d1y As Double = l1(3) - l1(1)
            Dim d2x As Double = l2(2) - l2(0), d2y As Double = l2(3) - l2(1)
            Dim cross As Double = d1x * d2y - d1y * d2x
            If Math.Abs(cross) < 0.000000001 * Math.Sqrt((d1x ^ 2 + d1y ^ 2) * (d2x ^ 2 + d2y ^ 2)) Then Return Nothing
            Dim t As Double = ((l2(0) - l1(0)) * d2y - (l2(1) - l1(1)) * d2x) / cross
            Return {l1(0) + t * d1x, l1(1) + t * d1y}
        End Function

        Function Foot(x As Double, y As Double, line As Double()) As Double()
            Dim dx As Double = line(2) - line(0), dy As Double = line(3) - line(1)
            Dim t As Double = ((x - line(0)) * dx + (y - line(1)) * dy) / (dx ^ 2 + dy ^ 2)
            Return {line(0) + t * dx, line(1) + t * dy}
        End Function

        Function Distance(x As Double, y As Double, line As Double()) As Double
            Dim f As Double() = Foot(x, y, line)
            Return Math.Sqrt((x - f(0)) ^ 2 + (y - f(1)) ^ 2)
        End Function

        ''' <summary>The angle at the crossing between the two lines, each taken towards its far end.</summary>
        Function Angle(crossing As Double(), l1 As Double(), l2 As Double()) As Double
            Dim u As Double() = FarDirection(crossing, l1), v As Double() = FarDirection(crossing, l2)
            Return Math.Acos(Math.Max(-1, Math.Min(1, u(0) * v(0) + u(1) * v(1))))
        End Function

        Private Function FarDirection(crossing As Double(), line As Double()) As Double()
            Dim dx1 As Double = line(0) - crossing(0), dy1 As Double = line(1) - crossing(1)
            Dim dx2 As Double = line(2) - crossing(0), dy2 As Double = line(3) - crossing(1)
            If dx2 ^ 2 + dy2 ^ 2 > dx1 ^ 2 + dy1 ^ 2 Then
                dx1 = dx2
                dy1 = dy2
            End If
            Dim length As Double = Math.Sqrt(dx1 ^ 2 + dy1 ^ 2)
            Return {dx1 / length, dy1 / length}
        End Function
    End Module

    Public Class PartDoc
        Inherits ModelDoc2
        Private lastFeature As Feature
        Private first As Feature

        Public Sub New()
            MyBase.New(swDocumentTypes_e.swDocPART)
        End Sub

        Public Function AddFeature(feature As Feature) As Feature
            If first Is Nothing Then first = feature Else lastFeature.NextSibling = feature
            lastFeature = feature
            Return feature
        End Function

        Public Function FirstFeature() As Feature
            Return first
        End Function
    End Class

    Public Class DrawingDoc
        Inherits ModelDoc2
        ''' <summary>The sheet first, then the views in the order they were added.</summary>
        Private ReadOnly views As New List(Of View)
        Public Property ActiveDrawingView As View

        Public Sub New()
            MyBase.New(swDocumentTypes_e.swDocDRAWING)
            AddView(New View("Sheet1", Nothing, New MathTransform({1, 0, 0, 0, 1, 0, 0, 0, 1}, {0, 0, 0}, 1)))
        End Sub

        Public Function AddView(view As View) As View
            view.Drawing = Me
            views.Add(view)
            Return view
        End Function

        Public Function GetFirstView() As View
            Return views(0)
        End Function

        Friend Function NextView(view As View) As View
            Dim index As Integer = views.IndexOf(view) + 1
            Return If(index < views.Count, views(index), Nothing)
        End Function

        Friend Function FindView(name As String) As View
            Return views.FirstOrDefault(Function(v) v.Name = name)
        End Function

        Public Function ActivateView(name As String) As Boolean
            ActiveDrawingView = FindView(name)
            Return ActiveDrawingView IsNot Nothing
        End Function

        ''' <summary>Turns each selected view by angle radians about its centre.</summary>
        Public Function DrawingViewRotate(angle As Double) As Boolean
            Dim turned As Boolean = False
            For Each view In Selection.Select(Function(s) s.Key).OfType(Of View)()
                view.Rotation += angle
                turned = True
            Next
            Return turned
        End Function

        Public Function AddDimension(x As Double, y As Double, z As Double) As DisplayDimension
            Return AddDimension2(x, y, z)
        End Function
    End Class

    Public Class ModelDocExtension
        Private ReadOnly document As ModelDoc2

        Friend Sub New(document As ModelDoc2)
            Me.document = document
        End Sub

        ''' <summary>Selects a drawing view by its name ("DRAWINGVIEW"); other kinds are not kept.</summary>
        Public Function SelectByID2(name As String, type As String, x As Double, y As Double, z As Double, append As Boolean,
                                    mark As Integer, callout As Object, options As Integer) As Boolean
            ' Only drawing views are picked, by name. The x, y, z, mark, callout and options
            ' arguments are ignored, whereas SolidWorks selects any entity type and, with an empty
            ' name, picks at the given coordinates.
            Dim drawing = TryCast(document, DrawingDoc)
            If type <> "DRAWINGVIEW" Or drawing Is Nothing Then Return False
            Return document.SelectItem(drawing.FindView(name), Nothing, append)
        End Function
    End Class

    ''' <summary>
    ''' No members here, unlike SolidWorks' SelectionMgr, which reports the selected objects, their
    ''' count and their types.
    ''' </summary>
    Public Class SelectionMgr
    End Class

    Public Class SelectData
    End Class

    Public Class SketchManager
        Private ReadOnly document As ModelDoc2

        Friend Sub New(document As ModelDoc2)
            Me.document = document
        End Sub

        ''' <summary>A point on the sheet, on the current layer.</summary>
        Public Function CreatePoint(x As Double, y As Double, z As Double) As SketchPoint
            Return New SketchPoint(document, x, y, document.GetLayerManager().GetCurrentLayer())
        End Function
    End Class

    Public Class SketchPoint
        Private ReadOnly document As ModelDoc2
        Public Property X As Double
        Public Property Y As Double
        Public ReadOnly Property Layer As String
        ''' <summary>The last line it was made coincident with.</summary>
        Friend OnLine As Double()

        Friend Sub New(document As ModelDoc2, x As Double, y As Double, layer As String)
            Me.document = document
            Me.X = x
            Me.Y = y
            Me.Layer = layer
        End Sub

        Public Function Select4(append As Boolean, data As SelectData) As Boolean
            Return document.SelectItem(Me, Nothing, append)
        End Function
    End Class

    Public Class DisplayDimension
        ''' <summary>The selected items it measures.</summary>
        Public ReadOnly Property Entities As Object()
        ''' <summary>Metres, or radians when IsAngle.</summary>
        Public ReadOnly Property Value As Double
        Public ReadOnly Property IsAngle As Boolean
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Friend Sub New(entities As Object(), value As Double, isAngle As Boolean, x As Double, y As Double)
            Me.Entities = entities
            Me.Value = value
            Me.IsAngle = isAngle
            Me.X = x
            Me.Y = y
        End Sub
    End Class

    Public Class LayerMgr
        Private ReadOnly layers As New Dictionary(Of String, Layer)
        Private current As String = ""

        Public Function GetCurrentLayer() As String
            Return current
        End Function

        ''' <summary>
        ''' Only the name is kept here: the description, colour, style and width are ignored,
        ''' whereas SolidWorks gives the new layer those settings.
        ''' </summary>
        Public Function AddLayer(name As String, description As String, color As Integer, style As Integer, width As Integer) As Boolean
            If layers.ContainsKey(name) Then Return False
            layers.Add(name, New Layer(name))
            Return True
        End Function

        Public Function GetLayer(name As String) As Layer
            Return If(layers.ContainsKey(name), layers(name), Nothing)
        End Function

        Public Function SetCurrentLayer(name As String) As Boolean
            If name <> "" And Not layers.ContainsKey(name) Then Return False
            current = name
            Return True
        End Function
    End Class

    Public Class Layer
        Public ReadOnly Property Name As String
        Public Property Visible As Boolean = True

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>A feature of a part, with its sub-features; the host sets what it reports.</summary>
    Public Class Feature
        Public Property Name As String
        Public Property TypeName As String
        Public Property Definition As Object
        Public Property ErrorCode As Integer
        Public Property Suppressed As Boolean
        Friend NextSibling As Feature
        Private firstSub As Feature
        Private lastSub As Feature

        Public Sub New(name As String, typeName As String)
            Me.Name = name
            Me.TypeName = typeName
        End Sub

        Public Function AddSubFeature(feature As Feature) As Feature
            If firstSub Is Nothing Then firstSub = feature Else lastSub.NextSibling = feature
            lastSub = feature
            Return feature
        End Function

        Public Function GetTypeName() As String
            Return TypeName
        End Function

        Public Function GetTypeName2() As String
            Return TypeName
        End Function

        Public Function GetDefinition() As Object
            Return Definition
        End Function

        Public Function GetErrorCode2(ByRef isWarning As Boolean) As Integer
            ' Always reports an error rather than a warning here, whereas SolidWorks sets
            ' isWarning to tell which of the two the code is.
            isWarning = False
            Return ErrorCode
        End Function

        Public Function IsSuppressed() As Boolean
            Return Suppressed
        End Function

        Public Function GetFirstSubFeature() As Feature
            Return firstSub
        End Function

        Public Function GetNextSubFeature() As Feature
            Return NextSibling
        End Function

        Public Function GetNextFeature() As Feature
            Return NextSibling
        End Function
    End Class

    Public Class SheetMetalFeatureData
        Public Property Thickness As Double
    End Class

    ''' <summary>
    ''' Empty here, unlike SolidWorks' Configuration and CustomPropertyManager, which expose
    ''' configuration settings and custom properties.
    ''' </summary>
    Public Class Configuration
    End Class

    Public Class CustomPropertyManager
    End Class
End Namespace
