' Provides SolidWorks drawing-view helpers: flipping a view, rotating a flat-pattern view from
' three given points, and adding overall horizontal and vertical dimensions to a view. DimBoundary
' drives the dimensioning path: swGetvertex collects visible vertex objects and their model
' coordinates into a flat x,y,z array, swTransM_to_Dr converts those coordinates in place to view
' space, and MarkPoint picks the extreme vertices and dimensions between them. The vertex array
' and the coordinate array share indexes, so vertex i's coordinates sit at 3*i to 3*i+2. No state
' is kept between calls; all data moves through parameters.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SWW = SolidWorks.Interop.sldworks
Namespace drtemp
Public Class drawing


    ''' <summary>
    ''' Tries the opposite flip state and keeps it only if more edges become visible; otherwise the
    ''' original state is put back.
    ''' </summary>
    Public Sub FipView(ByVal swview As SolidWorks.Interop.sldworks.View)
        Dim Flip As Boolean
        Dim NumEdges As Long
        Dim flippedEdges As Long

        If swview Is Nothing Then
            Exit Sub
        End If

        ' The original state is saved first so it can be restored if flipping does not help.
        Flip = swview.FlipView

        NumEdges = swview.GetVisibleEntityCount2(Nothing, swViewEntityType_e.swViewEntityType_Edge)

        swview.FlipView = Not Flip

        flippedEdges = swview.GetVisibleEntityCount2(Nothing, swViewEntityType_e.swViewEntityType_Edge)

        ' Only a strict increase keeps the flip; with equal counts the original state is restored
        ' below.
        If flippedEdges > NumEdges Then
            Exit Sub
        End If

        swview.FlipView = Flip

    End Sub
    ''' <summary>
    ''' Returns False only when xyznum(0) is below 3. Any view that is not a flat pattern returns
    ''' True without being rotated.
    ''' </summary>
    Public Function swRotate2(ByVal swApp As SWW.SldWorks, ByVal swDrawing As SWW.DrawingDoc, ByVal Done As Boolean, _
 ByVal X() As Double, ByVal Y() As Double, ByVal Z() As Double, ByVal icenum As Integer, ByVal xyznum() As Double, ByVal swview As SWW.View) As Boolean


        Dim boolstatus As Boolean
        Dim sketchTransform As SWW.MathTransform
        Dim viewTransform As SWW.MathTransform
        Dim view2Sketch As SWW.Sketch
        Dim swMathUtil As SWW.MathUtility
        Dim pt1 As SWW.MathPoint, pt2 As SWW.MathPoint, pt3 As SWW.MathPoint
        Dim t1 As SWW.MathPoint, t2 As SWW.MathPoint, t3 As SWW.MathPoint
        Dim X12() As Double

        Dim x1 As Double, y1 As Double, z1 As Double
        Dim x2 As Double, y2 As Double, z2 As Double
        Dim x3 As Double, y3 As Double, z3 As Double
        Dim length1 As Double, length2 As Double
        Dim radiai As Double

        Dim barcx As Double, barcy As Double, barcz As Double
        Dim angle As Double

        Done = False
        swRotate2 = False

        If xyznum(0) = -1 Or xyznum(0) < 3 Then
            Done = False
            swRotate2 = False
            Exit Function
        End If

        ' Inference is switched off before any selection and is switched back on at the end. The
        ' early exit above returns before this, so it never changes the toggle.
        swApp.SetUserPreferenceToggle(swUserPreferenceToggle_e.swSketchInference, False)


        If swview.IsFlatPatternView Then

            view2Sketch = swview.GetSketch
            viewTransform = swview.ModelToViewTransform
            sketchTransform = view2Sketch.ModelToSketchTransform

            swMathUtil = swApp.GetMathUtility

            ReDim X12(2)
            X12(0) = X(0)
            X12(1) = Y(0)
            X12(2) = Z(0)
            pt1 = swMathUtil.CreatePoint(X12)

            X12(0) = X(1)
            X12(1) = Y(1)
            X12(2) = Z(1)
            pt2 = swMathUtil.CreatePoint(X12)

            X12(0) = X(2)
            X12(1) = Y(2)
            X12(2) = Z(2)
            pt3 = swMathUtil.CreatePoint(X12)

            ' Each point goes model to view, then into the view sketch's space, so the rest of the
            ' math works in the sketch plane.
            t1 = pt1.MultiplyTransform(viewTransform).MultiplyTransform(sketchTransform)
            t2 = pt2.MultiplyTransform(viewTransform).MultiplyTransform(sketchTransform)
            t3 = pt3.MultiplyTransform(viewTransform).MultiplyTransform(sketchTransform)

            x1 = t1.ArrayData(0)
            y1 = t1.ArrayData(1)
            z1 = t1.ArrayData(2)

            x2 = t2.ArrayData(0)
            y2 = t2.ArrayData(1)
            z2 = t2.ArrayData(2)

            x3 = t3.ArrayData(0)
            y3 = t3.ArrayData(1)
            z3 = t3.ArrayData(2)

            ' Only X and Y count. Point 2 is the shared end, and the longer of the two segments
            ' from it is chosen.
            length1 = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
            length2 = Math.Sqrt((x2 - x3) ^ 2 + (y2 - y3) ^ 2)

            If length1 >= length2 Then
                radiai = length1
                barcx = x1
                barcy = y1
                barcz = z1
            Else
                radiai = length2
                barcx = x3
                barcy = y3
                barcz = z3
            End If

            ' This gives the vector from point 2 to the farther point. Rounding to 7 places turns
            ' near-zero noise into an exact 0 for the tests below.
            barcx = Math.Round(barcx - x2, 7)
            barcy = Math.Round(barcy - y2, 7)

            ' Examples: vector (1,1) gives 3π/4, (1,-1) gives π/4, (0,1) gives π/2 and (2,0) gives
            ' 0. In each case, the angle plus the vector's own direction is a multiple of π.
            If barcx = 0 Then
                angle = Math.PI / 2
            ElseIf barcy * barcx > 0 Then
                angle = Math.PI - Math.Atan(Math.Abs(barcy) / Math.Abs(barcx))
            ElseIf barcy * barcx < 0 Then
                angle = Math.Atan(Math.Abs(barcy) / Math.Abs(barcx))
            ElseIf barcy = 0 Then
                angle = 0
            End If

            ' The selection is cleared and the view is selected alone, because DrawingViewRotate
            ' acts on the selected view.
            swDrawing.ClearSelection2(True)

            swDrawing.ActivateView(swview.Name)

            boolstatus = swDrawing.Extension.SelectByID2(swview.Name, "DRAWINGVIEW", 0, 0, 0, False, 0, Nothing, 0)

            boolstatus = swDrawing.DrawingViewRotate(angle)

        End If

        swApp.SetUserPreferenceToggle(swUserPreferenceToggle_e.swSketchInference, True)

        Done = True
        swRotate2 = True

    End Function


    ''' <summary>
    ''' Runs only if some visible component shows at least 3 vertices.
    ''' </summary>
    Public Sub DimBoundary(ByVal swApp As SWW.SldWorks, ByVal swDrawing As SWW.DrawingDoc, ByVal myview As SWW.View)

        Dim Data() As Double
        Dim outs() As SWW.Vertex
        Dim swMathUtil As SWW.MathUtility
        Dim swCompArray As Object
        Dim swComp As Object
        Dim lCompIndex As Integer
        Dim bVertHasVisEndPt As Boolean

        bVertHasVisEndPt = False

        swCompArray = myview.GetVisibleComponents()

        ' The flag is set if any visible component shows at least 3 vertices. The loop does not
        ' stop early.
        For lCompIndex = LBound(swCompArray) To UBound(swCompArray)

            swComp = swCompArray(lCompIndex)

            If myview.GetVisibleEntityCount2(swComp, swViewEntityType_e.swViewEntityType_Vertex) >= 3 Then
                bVertHasVisEndPt = True
            End If

        Next lCompIndex

        If bVertHasVisEndPt Then

            swMathUtil = swApp.GetMathUtility

            ' Data and outs start unallocated and are filled through the ByRef parameters.
            swGetvertex(swDrawing, myview, Data, outs)

            ' Data is passed ByVal, but an array still shares its elements, so the in-place
            ' conversion is what MarkPoint reads.
            swTransM_to_Dr(myview, Data, swMathUtil)

            MarkPoint(Data, myview, swDrawing, outs)

        End If

    End Sub

    ''' <summary>
    ''' Overwrites each x,y,z triple in Data with its model-to-view transformed value. The array
    ''' length is not changed.
    ''' </summary>
    Public Sub swTransM_to_Dr(ByVal myview As SWW.View, ByVal Data() As Double, ByVal swMathUtil As SWW.MathUtility)

        Dim myMathP As SWW.MathPoint
        Dim myMathT As SWW.MathTransform
        Dim Data_test(2) As Double
        Dim xform As SWW.MathPoint
        Dim lNumVerts As Integer
        Dim i As Integer


        myMathT = myview.ModelToViewTransform
        ' This is the last vertex index. For example, 12 entries give UBound 11, so 12/3-1 = 3 and
        ' vertices 0 to 3 are processed.
        lNumVerts = (UBound(Data) + 1) / 3 - 1


        For i = 0 To lNumVerts

            Data_test(0) = Data(3 * i)
            Data_test(1) = Data(3 * i + 1)
            Data_test(2) = Data(3 * i + 2)


            myMathP = swMathUtil.CreatePoint(Data_test)

            xform = myMathP.MultiplyTransform(myMathT)

            Data(3 * i) = xform.ArrayData(0)
            Data(3 * i + 1) = xform.ArrayData(1)
            Data(3 * i + 2) = xform.ArrayData(2)


        Next i


    End Sub

    Public Sub MarkPoint(ByVal Data() As Double, ByVal myview As SWW.View, ByVal swDrawing As SWW.DrawingDoc, _
    ByVal VertexObj() As SWW.Vertex)


        Dim outline As SWW.DisplayDimension
        Dim outlinevalue As Object

        Dim X1 As Double, X2 As Double
        Dim Y1 As Double, Y2 As Double

        Dim pos As Double
        Dim Boolstatus As Boolean

        Dim leftVert As Long, rightVert As Long, bottomVert As Long, topVert As Long
        Dim i As Integer
        Dim lastVert As Integer


        ' The tolerance treats coordinates within 1e-8 as equal, both when comparing and when
        ' breaking ties.
        pos = 0.00000001

        Dim topPt(2) As Double, bottomPt(2) As Double, leftPt(2) As Double, rightPt(2) As Double

        ' All four extremes start at vertex 0, so the loop only replaces them with strictly better
        ' candidates.
        topPt(0) = Data(0)
        topPt(1) = Data(1)
        topPt(2) = Data(2)

        bottomPt(0) = Data(0)
        bottomPt(1) = Data(1)
        bottomPt(2) = Data(2)

        leftPt(0) = Data(0)
        leftPt(1) = Data(1)
        leftPt(2) = Data(2)

        rightPt(0) = Data(0)
        rightPt(1) = Data(1)
        rightPt(2) = Data(2)

        leftVert = 0
        rightVert = 0
        topVert = 0
        bottomVert = 0

        lastVert = (UBound(Data) + 1) / 3 - 1

        For i = 0 To lastVert

            ' And binds tighter than Or, so this reads: higher Y, or equal Y and smaller X.
            ' Example: with vertices (0,5), (-2,5) and (3,1), index 1 wins top on the X tie-break.
            If Data(3 * i + 1) - topPt(1) > pos Or Math.Abs(Data(3 * i + 1) - topPt(1)) < pos And topPt(0) - Data(3 * i) > pos Then
                topPt(0) = Data(3 * i)
                topPt(1) = Data(3 * i + 1)
                topPt(2) = Data(3 * i + 2)
                topVert = i
            End If

            ' Bottom takes the lowest Y and breaks ties with the smaller X.
            If Data(3 * i + 1) - bottomPt(1) < -pos Or Math.Abs(Data(3 * i + 1) - bottomPt(1)) < pos And bottomPt(0) - Data(3 * i) > pos Then
                bottomPt(0) = Data(3 * i)
                bottomPt(1) = Data(3 * i + 1)
                bottomPt(2) = Data(3 * i + 2)
                bottomVert = i
            End If

            ' Left takes the smallest X and breaks ties with the larger Y. Right, below, takes the
            ' largest X and also breaks ties with the larger Y.
            If Data(3 * i) - leftPt(0) < -pos Or Math.Abs(Data(3 * i) - leftPt(0)) < pos And leftPt(1) - Data(3 * i + 1) < -pos Then
                leftPt(0) = Data(3 * i)
                leftPt(1) = Data(3 * i + 1)
                leftPt(2) = Data(3 * i + 2)
                leftVert = i
            End If

            If Data(3 * i) - rightPt(0) > pos Or Math.Abs(Data(3 * i) - rightPt(0)) < pos And rightPt(1) - Data(3 * i + 1) < -pos Then
                rightPt(0) = Data(3 * i)
                rightPt(1) = Data(3 * i + 1)
                rightPt(2) = Data(3 * i + 2)
                rightVert = i
            End If

        Next i

        ' GetOutline gives the view box as xmin, ymin, xmax, ymax. The width dimension text goes
        ' at the top centre and the height text at the left middle.
        outlinevalue = myview.GetOutline()

        X1 = (outlinevalue(2) + outlinevalue(0)) / 2
        Y1 = outlinevalue(3)
        X2 = outlinevalue(0)
        Y2 = (outlinevalue(3) + outlinevalue(1)) / 2

        '***************************************************************************************

        Boolstatus = VertexObj(leftVert).Select2(True, Nothing)
        Boolstatus = VertexObj(rightVert).Select2(True, Nothing)

        ' The two vertices selected with append make AddDimension measure between them. The
        ' selection is cleared before the next pair.
        outline = swDrawing.AddDimension(X1, Y1, 0)

        swDrawing.ClearSelection2(True)

        '************************************************************************

        Boolstatus = VertexObj(topVert).Select2(True, Nothing)
        Boolstatus = VertexObj(bottomVert).Select2(True, Nothing)

        outline = swDrawing.AddDimension(X2, Y2, 0)

        swDrawing.ClearSelection2(True)

    End Sub


    ''' <summary>
    ''' Each ReDim discards the arrays filled for earlier components, so the result holds the
    ''' vertices of the last component that returned any.
    ''' </summary>
    Public Sub swGetvertex(ByVal swDrawing As SWW.DrawingDoc, ByVal myview As SWW.View, ByRef vertexPt() As Double, _
    ByRef VertexObj() As SWW.Vertex)

        Dim swComp As SWW.Component2
        Dim vert As Long
        Dim vertexPoint As Object
        Dim Componentarray As Object
        Dim vertexArray As Object
        Dim CompNo As Long
        Dim vertexCount As Integer


        Componentarray = myview.GetVisibleComponents()

        For CompNo = LBound(Componentarray) To UBound(Componentarray)

            swComp = Componentarray(CompNo)

            vertexArray = myview.GetVisibleEntities2(swComp, swViewEntityType_e.swViewEntityType_Vertex)

            If Not IsNothing(vertexArray) Then

                vertexCount = UBound(vertexArray) + 1

                ReDim vertexPt(3 * vertexCount - 1)
                ' ReDim with vertexCount as the upper bound leaves one extra slot, which stays
                ' Nothing.
                ReDim VertexObj(vertexCount)

                For vert = 0 To vertexCount - 1

                    VertexObj(vert) = vertexArray(vert)

                    ' If the vertex entry is Nothing, its three coordinates keep the 0 they got
                    ' from ReDim.
                    If Not VertexObj(vert) Is Nothing Then

                        vertexPoint = VertexObj(vert).GetPoint()

                        vertexPt(3 * vert) = vertexPoint(0)
                        vertexPt(3 * vert + 1) = vertexPoint(1)
                        vertexPt(3 * vert + 2) = vertexPoint(2)

                    End If

                Next vert

            End If

        Next CompNo

    End Sub

End Class
End Namespace
