' Adds bend dimensions to the active view of a SolidWorks drawing that shows a part.
' AutoBendDimemsion2 checks the active document and view. BendDimension then gathers the view's
' visible straight and circular edges, and keeps the straight ones in the shared visibleLineEdge
' field. ArcFilter2 pairs concentric open arcs of different radii into matching bigCircles and
' smallCircles arrays. SortArc2 turns each pair into endpoint and tangent-line data through
' GetVertexDetails3, then adds angle dimensions, distances between bends that share a tangent
' line, and one more length for bends dimensioned only once. The remaining helpers project model
' points through the view transform and compare them at seven decimals.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports System.Math

Public Class WelvaVio
    Public myswApp As SldWorks

    ''' <summary>
    ''' Application object that every method reads for the document, the math utility or the message
    ''' box. It must be assigned before AutoBendDimemsion2 runs, because that method's first
    ''' statement reads ActiveDoc from it.
    ''' </summary>
    Public swApp As SldWorks
    ''' <summary>
    ''' Active drawing, assigned only in AutoBendDimemsion2. The other methods use it for clearing
    ''' selections, AddDimension2, the layer manager and sketch point creation, so calling
    ''' BendDimension directly needs this field set first.
    ''' </summary>
    Dim swModel As ModelDoc2
    Dim swDrawing As DrawingDoc

    ''' <summary>
    ''' Straight visible edges of the current view, including silhouette lines. BendDimension
    ''' refills it and GetVertexDetails3 searches it for the lines tangent to each arc end, so the
    ''' tangent search sees only what the latest BendDimension call gathered.
    ''' </summary>
    Dim visibleLineEdge() As Edge = Nothing

    ''' <summary>
    ''' Entry point. Each guard shows a message and stops without changing the drawing, so a
    ''' dimension pass runs only on an active drawing whose active view shows at least one body of a
    ''' part document.
    ''' </summary>
    Sub AutoBendDimemsion2()
        swModel = swApp.ActiveDoc

        If swModel Is Nothing = True Then
            swApp.SendMsgToUser("请进入工程图")
            Exit Sub
        End If

        ' The result is compared against swDocumentTypes_e, so this is the document-kind query of
        ' ModelDoc2; part and assembly documents stop here.
        If swModel.GetType <> swDocumentTypes_e.swDocDRAWING Then
            swApp.SendMsgToUser("请进入工程图")
            Exit Sub
        End If

        ' The checked ModelDoc2 is reused as a DrawingDoc to reach ActiveDrawingView, while
        ' swModel keeps the same object for the calls that need ModelDoc2 members.
        swDrawing = swModel
        Dim swView As View
        swView = swDrawing.ActiveDrawingView

        If swView Is Nothing = True Then
            swApp.SendMsgToUser("请选择一个视图")
            Exit Sub
        End If
        ' A view with no visible component would give BendDimension nothing to read, so it is
        ' rejected here with a message instead of returning silently.
        If swView.GetVisibleComponentCount = 0 Then
            swApp.SendMsgToUser("视图无实体")
            Exit Sub
        End If
        ' ReferencedDocument is the model the view shows; assemblies and other kinds are refused,
        ' so later code can assume the edges of a single part.
        Dim refModel As ModelDoc2 = swView.ReferencedDocument
        If refModel.GetType <> swDocumentTypes_e.swDocPART Then
            swApp.SendMsgToUser("目前仅适用于零件")
            Exit Sub
        End If

        ' Every later selection is made with append set to True, and AddDimension2 builds its
        ' dimension from whatever is selected, so anything the user left selected must be dropped
        ' before the pass.
        swModel.ClearSelection2(True)

        BendDimension(swView)
        ' Leaves nothing selected after the pass, including picks left behind by a dimension
        ' attempt that failed.
        swModel.ClearSelection2(True)
    End Sub

    ''' <summary>
    ''' Gathers the visible edges of drView, then pairs and dimensions bend arcs. Returns True when
    ''' the list of visible components was walked to the end, whether or not any bend was found, and
    ''' False when it leaves early.
    ''' </summary>
    Public Function BendDimension(drView As View) As Boolean
        ' Resets the shared line list to a single empty slot so lines from an earlier view do not
        ' carry into this run; the tangent search later walks whatever this array holds.
        ReDim visibleLineEdge(0)
        Dim i As Long, Vt As Long, componentCount As Long
        Dim k As Integer, Z As Integer
        Dim arcEdges() As Edge = Nothing
        Dim bigCircles() As Edge = Nothing
        Dim smallCircles() As Edge = Nothing
        Dim bArcFound As Boolean
        Dim swComp As Component2
        Dim swEdge As Edge
        Dim visibleComps As Object
        Dim visibleEntities As Object
        Dim visibleSilhouettes As Object

        Dim swSEdge As SilhouetteEdge

        Dim swCurve As Curve

        componentCount = drView.GetVisibleComponentCount()

        If componentCount = 0 Then
            Exit Function
        End If
        ' GetVisibleComponents comes back as an Object array of Component2, which is why LBound
        ' and UBound bound the loop.
        visibleComps = drView.GetVisibleComponents
        For i = LBound(visibleComps) To UBound(visibleComps)
            '不清除上一次的亮显，就会累加式全部亮显
            swModel.ClearSelection2(True)
            swComp = visibleComps(i)
            ' Asks only for model edges of this component that are visible in the view, so hidden
            ' edges never take part in pairing or tangent matching.
            visibleEntities = drView.GetVisibleEntities2(swComp, swViewEntityType_e.swViewEntityType_Edge)

            '获取可见边线
            If IsNothing(visibleEntities) Then
                Exit Function
            End If
            ' k counts arcs and Z counts lines. Both arrays grow one slot at a time with ReDim
            ' Preserve, so after the inner loop k and Z equal the number of entries written for
            ' this component.
            k = 0
            Z = 0
            For Vt = 0 To UBound(visibleEntities)
                swEdge = visibleEntities(Vt)
                swCurve = swEdge.GetCurve
                ' Only circles and lines are kept; splines, ellipses and other curve types are
                ' skipped. A circular edge is kept whether it is a full circle or an arc, and
                ' ArcFilter2 later drops the closed ones.
                If swCurve.IsCircle Then
                    ReDim Preserve arcEdges(k)

                    arcEdges(k) = swEdge
                    k = k + 1
                ElseIf swCurve.IsLine Then
                    ReDim Preserve visibleLineEdge(Z)
                    visibleLineEdge(Z) = swEdge
                    Z = Z + 1
                End If

            Next

            '获取可见的轮廓边线
            visibleSilhouettes = drView.GetVisibleEntities2(swComp, swViewEntityType_e.swViewEntityType_SilhouetteEdge)
            ' A component with no silhouette entities moves on to the next component instead of
            ' leaving the function as the missing-edge case above does.
            If IsNothing(visibleSilhouettes) Then
                Continue For
            End If
            For Vt = 0 To UBound(visibleSilhouettes)
                swSEdge = visibleSilhouettes(Vt)
                swCurve = swSEdge.GetCurve
                If swCurve.IsLine Then
                    ReDim Preserve visibleLineEdge(Z)
                    visibleLineEdge(Z) = swEdge
                    Z = Z + 1
                End If
            Next

        Next

        ' arcEdges is still Nothing when no circle was seen, and UBound inside ArcFilter2 would
        ' fail on it.
        If k > 0 Then
            bArcFound = ArcFilter2(arcEdges, bigCircles, smallCircles)
        End If
        ' bArcFound stays False when fewer than two arcs were seen or no concentric pair with
        ' different radii exists, and then no dimension is added.
        If bArcFound Then
            SortArc2(bigCircles, smallCircles, drView)
        End If
        BendDimension = True

    End Function

    ''' <summary>
    ''' Pairs concentric open arcs of unequal radius, the inner and outer faces of one bend. Each
    ''' pair lands at the same index m in bigCircles (larger radius) and smallCircles. Input slots
    ''' are set to Nothing once paired, which changes the caller's array elements and lets each arc
    ''' join at most one pair. Returns True when at least one pair was made; with fewer than two
    ''' arcs the outer loop does not run.
    ''' </summary>
    Function ArcFilter2(swCircleEdges() As Edge, ByRef bigCircles() As Edge, ByRef smallCircles() As Edge) As Boolean
        ArcFilter2 = False
        Dim i As Integer, j As Integer
        Dim m As Integer

        m = 0

        ' i stops one short of the end because every candidate j comes after i, so each unordered
        ' pair is tried once.
        For i = 0 To UBound(swCircleEdges) - 1
            '继续寻找同型号的圆，如有相同圆，与之配对
            If Not swCircleEdges(i) Is Nothing Then
                For j = i + 1 To UBound(swCircleEdges)

                    ' Slot i is rechecked because it is cleared inside this loop once it pairs,
                    ' which makes the remaining j values fall through; only the first matching j
                    ' is used.
                    If Not (swCircleEdges(j) Is Nothing) And Not (swCircleEdges(i) Is Nothing) Then

                        Dim swCurve1 As Curve = swCircleEdges(i).GetCurve
                        Dim swCurve2 As Curve = swCircleEdges(j).GetCurve
                        Dim vCrParam1 As Object, vCrParam2 As Object
                        ' Only elements 0 to 2 (the centre) and element 6 (the radius) of
                        ' CircleParams are read below.
                        vCrParam1 = swCurve1.CircleParams
                        vCrParam2 = swCurve2.CircleParams

                        '圆中心点相同，半径是否相同
                        Dim bSameX As Boolean, bSameY As Boolean, bSameZ As Boolean, bSameRadius As Boolean
                        ' Centres count as equal when every coordinate rounds to the same seven
                        ' decimals, and the radii must differ at that same precision.
                        bSameX = Round(vCrParam1(0), 7) = Round(vCrParam2(0), 7)
                        bSameY = Round(vCrParam1(1), 7) = Round(vCrParam2(1), 7)
                        bSameZ = Round(vCrParam1(2), 7) = Round(vCrParam2(2), 7)
                        bSameRadius = Round(vCrParam1(6), 7) = Round(vCrParam2(6), 7)

                        '起点与终点相同时为整圆
                        Dim Xeval1 As Object, Xeval2 As Object
                        Dim bClosed1 As Boolean, bClosed2 As Boolean
                        ' GetCurveParams2 holds the edge's start point in elements 0 to 2 and its
                        ' end point in 3 to 5. Equal start and end mark a full circle, which has
                        ' no bend ends and is never paired.
                        Xeval1 = swCircleEdges(i).GetCurveParams2
                        Xeval2 = swCircleEdges(j).GetCurveParams2
                        bClosed1 = (Round(Xeval1(0), 7) = Round(Xeval1(3), 7)) And (Round(Xeval1(1), 7) = Round(Xeval1(4), 7)) And (Round(Xeval1(2), 7) = Round(Xeval1(5), 7))
                        bClosed2 = (Round(Xeval2(0), 7) = Round(Xeval2(3), 7)) And (Round(Xeval2(1), 7) = Round(Xeval2(4), 7)) And (Round(Xeval2(2), 7) = Round(Xeval2(5), 7))

                        If bSameX And bSameY And bSameZ And Not bSameRadius And Not bClosed1 And Not bClosed2 Then

                            ReDim Preserve bigCircles(m)
                            ReDim Preserve smallCircles(m)

                            ' Example: radii 0.003 for edge i and 0.002 for edge j put i in
                            ' bigCircles and j in smallCircles; when i has the smaller radius the
                            ' order is swapped, so big and small mean outer and inner at the same
                            ' index.
                            If Round(vCrParam1(6), 7) > Round(vCrParam2(6), 7) Then
                                bigCircles(m) = swCircleEdges(i)
                                smallCircles(m) = swCircleEdges(j)
                            Else
                                bigCircles(m) = swCircleEdges(j)
                                smallCircles(m) = swCircleEdges(i)
                            End If

                            m = m + 1
                            ArcFilter2 = True
                            ' Clearing both slots keeps a paired arc out of every later
                            ' comparison.
                            swCircleEdges(i) = Nothing
                            swCircleEdges(j) = Nothing
                        End If

                    End If

                Next
            End If

        Next

    End Function

    ''' <summary>
    ''' Adds all bend dimensions for the paired arcs in three passes. The first adds one angle
    ''' dimension per non-right bend, the second adds dimensions between every two bends that share
    ''' a tangent line, and the third adds one more dimension for bends that got exactly one
    ''' dimension in the second pass. bigCircles and smallCircles must be dimensioned and of equal
    ''' length. Returns True once it reaches the end, whatever the individual dimension calls
    ''' returned.
    ''' </summary>
    Function SortArc2(bigCircles() As Edge, smallCircles() As Edge, swview As View) As Boolean
        SortArc2 = False
        Dim bResult As Boolean
        Dim swDisplayDim As DisplayDimension
        Dim i As Integer, j As Integer

        Dim Xc As Double, Yc As Double, Zc As Double
        Dim Xm1 As Double, Ym1 As Double, Zm1 As Double
        Dim Xm2 As Double, Ym2 As Double, Zm2 As Double

        '第一个圆弧对的信息
        Dim swcircleVertex() As Vertex
        Dim Xeval() As Double, Yeval() As Double, Zeval() As Double
        Dim bRightAngle As Boolean
        Dim innerStartLines() As Edge, outerStartLines() As Edge, innerEndLines() As Edge, outerEndLines() As Edge
        Dim swSketchPoint As SketchPoint

        '第二个圆弧对的信息
        Dim swcircleVertex2() As Vertex
        Dim Xeval2() As Double, Yeval2() As Double, Zeval2() As Double
        Dim bRightAngle2 As Boolean
        Dim innerStartLines2() As Edge, outerStartLines2() As Edge, innerEndLines2() As Edge, outerEndLines2() As Edge
        Dim swSketchPoint2 As SketchPoint

        ' 1.获取小圆与大圆的顶点与相切边线
        Dim vertexList As Object = New Object(UBound(bigCircles)) {}
        Dim sketchPointList(UBound(bigCircles)) As SketchPoint
        Dim angle90List As Object = New Object(UBound(bigCircles)) {}
        Dim xevalList As Object = New Object(UBound(bigCircles)) {}
        Dim yevalList As Object = New Object(UBound(bigCircles)) {}
        Dim zevalList As Object = New Object(UBound(bigCircles)) {}
        Dim tangentList0 As Object = New Object(UBound(bigCircles)) {}
        Dim tangentList1 As Object = New Object(UBound(bigCircles)) {}
        Dim tangentList2 As Object = New Object(UBound(bigCircles)) {}
        Dim tangentList3 As Object = New Object(UBound(bigCircles)) {}

        For i = 0 To UBound(bigCircles)

            ' Fills the endpoints in the order small start, big start, small end, big end (indices
            ' 0 to 3), the right-angle flag and the tangent lines at each of the four ends. When
            ' the bend is not a right angle and both outer tangent lines were found, it also fills
            ' a hidden sketch point.
            GetVertexDetails3(bigCircles(i), smallCircles(i), swcircleVertex, Xeval, Yeval, Zeval, bRightAngle, innerStartLines, outerStartLines, innerEndLines, outerEndLines, swSketchPoint, swview)
            tangentList0(i) = innerStartLines
            tangentList1(i) = outerStartLines
            tangentList2(i) = innerEndLines
            tangentList3(i) = outerEndLines
            xevalList(i) = Xeval
            yevalList(i) = Yeval
            zevalList(i) = Zeval
            angle90List(i) = bRightAngle
            sketchPointList(i) = swSketchPoint

            vertexList(i) = swcircleVertex

            ' Right-angle bends get no angle dimension here. Other bends need a tangent line at
            ' both ends of the inner arc, and element 0 is Nothing when MatchTangentEdge5 found
            ' none.
            If Not bRightAngle And innerStartLines(0) IsNot Nothing And innerEndLines(0) IsNot Nothing Then

                ' Places the text 0.015 beyond the midpoint of the inner arc's endpoints, on the
                ' side away from the midpoint of the outer arc's endpoints, so the label sits
                ' outside the bend.
                bResult = CaculateDimPos3(Xeval(0), Yeval(0), Zeval(0), Xeval(2), Yeval(2), Zeval(2), _
                                          Xeval(1), Yeval(1), Zeval(1), Xeval(3), Yeval(3), Zeval(3), _
                                          swview, Xc, Yc, Zc, 0.015)
                swModel.ClearSelection2(True)

                ' With the two inner tangent lines selected, AddDimension2 creates the dimension
                ' between them at the chosen point; two lines that are not parallel give an
                ' angular dimension.
                bResult = swview.SelectEntity(innerStartLines(0), True)
                bResult = swview.SelectEntity(innerEndLines(0), True)

                swDisplayDim = swModel.AddDimension2(Xc, Yc, 0)
                ' On failure the selection is cleared so the two lines do not join the next
                ' dimension's selection.
                If swDisplayDim Is Nothing = True Then
                    swModel.ClearSelection2(True)
                End If
            End If

        Next

        ' Per-bend bookkeeping for the final pass. dimCount counts dimensions made in the pair
        ' loop; usedEdges holds the outer tangent lines of the side still free and otherEdges
        ' those of the side already dimensioned. usedEntity (first outer line, right bends) or
        ' usedSketchPoint (other bends) holds what to pick on the free side.
        Dim dimCount As New List(Of Integer)
        Dim usedEdges As New List(Of Edge())
        Dim otherEdges As New List(Of Edge())
        Dim usedEntity As New List(Of Entity)
        Dim usedSketchPoint As New List(Of SketchPoint)
        Dim usedSide As New List(Of List(Of Boolean))
        For n As Integer = 0 To UBound(bigCircles)
            dimCount.Add(0)
            usedEdges.Add(Nothing)
            otherEdges.Add(Nothing)
            usedEntity.Add(Nothing)
            usedSketchPoint.Add(Nothing)
            ' Only elements 1 and 3 are used. Element 1 marks that the big-arc start side's line
            ' or point was picked for a dimension, and element 3 marks the big-arc end side,
            ' matching the endpoint indices.
            usedSide.Add(New List(Of Boolean) From {False, False, False, False})
        Next

        ' Each unordered pair of bends (i, j) with i below j is tried once; the four match groups
        ' below are tested independently, so one pair can receive more than one dimension.
        For i = 0 To UBound(bigCircles) - 1

            If Not bigCircles(i) Is Nothing Then

                swcircleVertex = vertexList(i)
                Xeval = xevalList(i)
                Yeval = yevalList(i)
                Zeval = zevalList(i)
                innerStartLines = tangentList0(i)
                outerStartLines = tangentList1(i)
                innerEndLines = tangentList2(i)
                outerEndLines = tangentList3(i)
                bRightAngle = angle90List(i)
                swSketchPoint = sketchPointList(i)

                If Not bigCircles(i) Is Nothing Then
                    For j = i + 1 To UBound(bigCircles)
                        If Not bigCircles(j) Is Nothing Then
                            swcircleVertex2 = vertexList(j)
                            Xeval2 = xevalList(j)
                            Yeval2 = yevalList(j)
                            Zeval2 = zevalList(j)
                            innerStartLines2 = tangentList0(j)
                            outerStartLines2 = tangentList1(j)
                            innerEndLines2 = tangentList2(j)
                            outerEndLines2 = tangentList3(j)
                            bRightAngle2 = angle90List(j)
                            swSketchPoint2 = sketchPointList(j)

                            If Not bigCircles(j) Is Nothing Then

                                ' The sixteen flags test whether the two bends share a tangent
                                ' line. b1 to b4 compare both start sides, b9 to b12 compare i's
                                ' end with j's start, b5 to b8 compare i's start with j's end, and
                                ' b13 to b16 compare both end sides. In each group two flags are
                                ' same-kind matches (inner with inner, outer with outer) and two
                                ' are crossed (inner of one with outer of the other).
                                Dim b1 As Boolean, b2 As Boolean, b3 As Boolean, b4 As Boolean
                                Dim b5 As Boolean, b6 As Boolean, b7 As Boolean, b8 As Boolean
                                Dim b9 As Boolean, b10 As Boolean, b11 As Boolean, b12 As Boolean
                                Dim b13 As Boolean, b14 As Boolean, b15 As Boolean, b16 As Boolean

                                '条件结构
                                b1 = HaveSameElement(innerStartLines, innerStartLines2)
                                b2 = HaveSameElement(outerStartLines, outerStartLines2)
                                b3 = HaveSameElement(innerStartLines, outerStartLines2)
                                b4 = HaveSameElement(outerStartLines, innerStartLines2)
                                b5 = HaveSameElement(innerStartLines, outerEndLines2)
                                b6 = HaveSameElement(outerStartLines, innerEndLines2)
                                b7 = HaveSameElement(innerStartLines, innerEndLines2)
                                b8 = HaveSameElement(outerStartLines, outerEndLines2)
                                b9 = HaveSameElement(innerEndLines, outerStartLines2)
                                b10 = HaveSameElement(outerEndLines, innerStartLines2)
                                b11 = HaveSameElement(innerEndLines, innerStartLines2)
                                b12 = HaveSameElement(outerEndLines, outerStartLines2)
                                b13 = HaveSameElement(innerEndLines, innerEndLines2)
                                b14 = HaveSameElement(outerEndLines, outerEndLines2)
                                b15 = HaveSameElement(innerEndLines, outerEndLines2)
                                b16 = HaveSameElement(outerEndLines, innerEndLines2)

                                If b1 Or b2 Or (b3 Or b4) Then
                                    '求两个点之间的中点，取较合适的点为标注位置
                                    If b1 Or b2 Then
                                        ' For a same-kind match, inner ends are paired with inner
                                        ' ends (index 0 with 0) and outer with outer (1 with 1).
                                        ' For a crossed match, each inner end is paired with the
                                        ' other bend's outer end (0 with 1, 1 with 0).
                                        bResult = CaculateDimPos(Xeval(0), Yeval(0), Zeval(0), Xeval2(0), Yeval2(0), Zeval2(0), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(1), Yeval(1), Zeval(1), Xeval2(1), Yeval2(1), Zeval2(1), swview, Xm2, Ym2, Zm2)
                                    Else
                                        bResult = CaculateDimPos(Xeval(0), Yeval(0), Zeval(0), Xeval2(1), Yeval2(1), Zeval2(1), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(1), Yeval(1), Zeval(1), Xeval2(0), Yeval2(0), Zeval2(0), swview, Xm2, Ym2, Zm2)
                                    End If

                                    ' Of the two candidate midpoints, CompareDimPos keeps the one
                                    ' with the larger sheet X, or the lower one when both share X;
                                    ' Xc and Yc are overwritten here for AddDimension2.
                                    bResult = CompareDimPos(Xm1, Ym1, Xm2, Ym2, Xc, Yc)

                                    swModel.ClearSelection2(True)

                                    ' Each bend is represented by the outer tangent line on its
                                    ' other side when it is a right angle, and by its hidden
                                    ' sketch point otherwise. Here both shared sides are starts,
                                    ' so the end-side lines are picked.
                                    If bRightAngle And bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerEndLines(0), True)
                                        bResult = swview.SelectEntity(outerEndLines2(0), True)
                                    ElseIf bRightAngle And Not bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerEndLines(0), True)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    ElseIf Not bRightAngle And bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swview.SelectEntity(outerEndLines2(0), True)
                                    ElseIf Not bRightAngle And Not bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    End If

                                    ' Dimension between the two picked entities at the chosen
                                    ' point; nothing is recorded when it fails.
                                    swDisplayDim = swModel.AddDimension2(Xc, Yc, 0)
                                    If swDisplayDim Is Nothing = True Then
                                        swModel.ClearSelection2(True)
                                    Else
                                        ' These counts drive the final pass, which only looks at
                                        ' bends with exactly one pair dimension.
                                        dimCount(i) = dimCount(i) + 1
                                        dimCount(j) = dimCount(j) + 1
                                        ' Marks the end side of bend i as picked. If its start
                                        ' side was already picked by an earlier pair, both sides
                                        ' are taken and the free-side data is cleared; otherwise
                                        ' the start side is recorded as free.
                                        usedSide(i)(3) = True
                                        If usedSide(i)(1) = True Then
                                            usedEdges(i) = Nothing
                                            usedEntity(i) = Nothing
                                            usedSketchPoint(i) = Nothing
                                        Else
                                            usedEdges(i) = outerStartLines
                                            otherEdges(i) = outerEndLines
                                            If bRightAngle = True Then
                                                usedEntity(i) = outerStartLines(0)
                                            Else
                                                usedSketchPoint(i) = swSketchPoint
                                            End If
                                        End If

                                        usedSide(j)(3) = True
                                        If usedSide(j)(1) = True Then
                                            usedEdges(j) = Nothing
                                            usedEntity(j) = Nothing
                                        Else
                                            usedEdges(j) = outerStartLines2
                                            otherEdges(j) = outerEndLines2
                                            If bRightAngle2 = True Then
                                                usedEntity(j) = outerStartLines2(0)
                                            Else
                                                usedSketchPoint(j) = swSketchPoint2
                                            End If
                                        End If
                                    End If
                                End If

                                ' Bend i's end side meets bend j's start side, so i is represented
                                ' from its start side (index 1 flagged) and j from its end side
                                ' (index 3 flagged).
                                If b9 Or b10 Or (b11 Or b12) Then
                                    If b9 Or b10 Then
                                        ' Crossed matches pair i's inner end (2) with j's outer
                                        ' start (1) and i's outer end (3) with j's inner start
                                        ' (0); same-kind matches pair 2 with 0 and 3 with 1.
                                        bResult = CaculateDimPos(Xeval(2), Yeval(2), Zeval(2), Xeval2(1), Yeval2(1), Zeval2(1), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(3), Yeval(3), Zeval(3), Xeval2(0), Yeval2(0), Zeval2(0), swview, Xm2, Ym2, Zm2)
                                    Else
                                        bResult = CaculateDimPos(Xeval(2), Yeval(2), Zeval(2), Xeval2(0), Yeval2(0), Zeval2(0), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(3), Yeval(3), Zeval(3), Xeval2(1), Yeval2(1), Zeval2(1), swview, Xm2, Ym2, Zm2)
                                    End If
                                    bResult = CompareDimPos(Xm1, Ym1, Xm2, Ym2, Xc, Yc)

                                    swModel.ClearSelection2(True)
                                    If bRightAngle And bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerStartLines(0), True)
                                        bResult = swview.SelectEntity(outerEndLines2(0), True)
                                    ElseIf bRightAngle And Not bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerStartLines(0), True)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    ElseIf Not bRightAngle And bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swview.SelectEntity(outerEndLines2(0), True)
                                    ElseIf Not bRightAngle And Not bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    End If
                                    swDisplayDim = swModel.AddDimension2(Xc, Yc, 0)
                                    If swDisplayDim Is Nothing = True Then
                                        swModel.ClearSelection2(True)
                                    Else
                                        dimCount(i) = dimCount(i) + 1
                                        dimCount(j) = dimCount(j) + 1
                                        usedSide(i)(1) = True
                                        If usedSide(i)(3) = True Then
                                            usedEdges(i) = Nothing
                                            usedEntity(i) = Nothing
                                            usedSketchPoint(i) = Nothing
                                        Else
                                            usedEdges(i) = outerEndLines
                                            otherEdges(i) = outerStartLines
                                            If bRightAngle = True Then
                                                usedEntity(i) = outerEndLines(0)
                                            Else
                                                usedSketchPoint(i) = swSketchPoint
                                            End If
                                        End If

                                        usedSide(j)(3) = True
                                        If usedSide(j)(1) = True Then
                                            usedEdges(j) = Nothing
                                            usedEntity(j) = Nothing
                                        Else
                                            usedEdges(j) = outerStartLines2
                                            otherEdges(j) = outerEndLines2
                                            If bRightAngle2 = True Then
                                                usedEntity(j) = outerStartLines2(0)
                                            Else
                                                usedSketchPoint(j) = swSketchPoint2
                                            End If
                                        End If
                                    End If

                                End If

                                ' second circle
                                If b5 Or b6 Or (b7 Or b8) Then
                                    ' Bend i's start side meets bend j's end side, so i is
                                    ' represented from its end side (index 3 flagged) and j from
                                    ' its start side (index 1 flagged).
                                    If b5 Or b6 Then
                                        ' Crossed matches pair i's small start (0) with j's big
                                        ' end (3) and i's big start (1) with j's small end (2);
                                        ' same-kind matches pair 0 with 2 and 1 with 3.
                                        bResult = CaculateDimPos(Xeval(0), Yeval(0), Zeval(0), Xeval2(3), Yeval2(3), Zeval2(3), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(1), Yeval(1), Zeval(1), Xeval2(2), Yeval2(2), Zeval2(2), swview, Xm2, Ym2, Zm2)
                                    Else
                                        bResult = CaculateDimPos(Xeval(0), Yeval(0), Zeval(0), Xeval2(2), Yeval2(2), Zeval2(2), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(1), Yeval(1), Zeval(1), Xeval2(3), Yeval2(3), Zeval2(3), swview, Xm2, Ym2, Zm2)
                                    End If
                                    bResult = CompareDimPos(Xm1, Ym1, Xm2, Ym2, Xc, Yc)
                                    swModel.ClearSelection2(True)
                                    If bRightAngle And bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerEndLines(0), True)
                                        bResult = swview.SelectEntity(outerStartLines2(0), True)
                                    ElseIf bRightAngle And Not bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerEndLines(0), True)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    ElseIf Not bRightAngle And bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swview.SelectEntity(outerStartLines2(0), True)
                                    ElseIf Not bRightAngle And Not bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    End If
                                    swDisplayDim = swModel.AddDimension2(Xc, Yc, 0)
                                    If swDisplayDim Is Nothing = True Then
                                        swModel.ClearSelection2(True)
                                    Else
                                        dimCount(i) = dimCount(i) + 1
                                        dimCount(j) = dimCount(j) + 1
                                        usedSide(i)(3) = True
                                        If usedSide(i)(1) = True Then
                                            usedEdges(i) = Nothing
                                            usedEntity(i) = Nothing
                                            usedSketchPoint(i) = Nothing
                                        Else
                                            usedEdges(i) = outerStartLines
                                            otherEdges(i) = outerEndLines
                                            If bRightAngle = True Then
                                                usedEntity(i) = outerStartLines(0)
                                            Else
                                                usedSketchPoint(i) = swSketchPoint
                                            End If
                                        End If

                                        usedSide(j)(1) = True
                                        If usedSide(j)(3) = True Then
                                            usedEdges(j) = Nothing
                                            usedEntity(j) = Nothing
                                        Else
                                            usedEdges(j) = outerEndLines2
                                            otherEdges(j) = outerStartLines2
                                            If bRightAngle2 = True Then
                                                usedEntity(j) = outerEndLines2(0)
                                            Else
                                                usedSketchPoint(j) = swSketchPoint2
                                            End If
                                        End If

                                    End If
                                End If

                                ' first Circle  C2
                                If b13 Or b14 Or (b15 Or b16) Then
                                    ' Both end sides are shared, so both bends are represented
                                    ' from their start sides and index 1 is flagged on each.
                                    If b13 Or b14 Then
                                        ' Same-kind matches pair end indices 2 with 2 and 3 with
                                        ' 3; crossed matches pair 2 with 3 and 3 with 2.
                                        bResult = CaculateDimPos(Xeval(2), Yeval(2), Zeval(2), Xeval2(2), Yeval2(2), Zeval2(2), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(3), Yeval(3), Zeval(3), Xeval2(3), Yeval2(3), Zeval2(3), swview, Xm2, Ym2, Zm2)
                                    Else
                                        bResult = CaculateDimPos(Xeval(2), Yeval(2), Zeval(2), Xeval2(3), Yeval2(3), Zeval2(3), swview, Xm1, Ym1, Zm1)
                                        bResult = CaculateDimPos(Xeval(3), Yeval(3), Zeval(3), Xeval2(2), Yeval2(2), Zeval2(2), swview, Xm2, Ym2, Zm2)
                                    End If
                                    bResult = CompareDimPos(Xm1, Ym1, Xm2, Ym2, Xc, Yc)
                                    swModel.ClearSelection2(True)
                                    If bRightAngle And bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerStartLines(0), True)
                                        bResult = swview.SelectEntity(outerStartLines2(0), True)
                                    ElseIf bRightAngle And Not bRightAngle2 Then
                                        bResult = swview.SelectEntity(outerStartLines(0), True)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    ElseIf Not bRightAngle And bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swview.SelectEntity(outerStartLines2(0), True)
                                    ElseIf Not bRightAngle And Not bRightAngle2 Then
                                        bResult = swSketchPoint.Select4(True, Nothing)
                                        bResult = swSketchPoint2.Select4(True, Nothing)
                                    End If
                                    swDisplayDim = swModel.AddDimension2(Xc, Yc, 0)
                                    If swDisplayDim Is Nothing = True Then
                                        swModel.ClearSelection2(True)
                                    Else
                                        dimCount(i) = dimCount(i) + 1
                                        dimCount(j) = dimCount(j) + 1

                                        usedSide(i)(1) = True
                                        If usedSide(i)(3) = True Then
                                            usedEdges(i) = Nothing
                                            usedEntity(i) = Nothing
                                            usedSketchPoint(i) = Nothing
                                        Else
                                            usedEdges(i) = outerEndLines
                                            otherEdges(i) = outerStartLines
                                            If bRightAngle = True Then
                                                usedEntity(i) = outerEndLines(0)
                                            Else
                                                usedSketchPoint(i) = swSketchPoint
                                            End If
                                        End If

                                        usedSide(j)(1) = True
                                        If usedSide(j)(3) = True Then
                                            usedEdges(j) = Nothing
                                            usedEntity(j) = Nothing
                                        Else
                                            usedEdges(j) = outerEndLines2
                                            otherEdges(j) = outerStartLines2
                                            If bRightAngle2 = True Then
                                                usedEntity(j) = outerEndLines2(0)
                                            Else
                                                usedSketchPoint(j) = swSketchPoint2
                                            End If
                                        End If

                                    End If

                                End If
                            End If

                        End If
                    Next j
                End If
            End If

        Next i

        ' Clears the picks left by the last pair before the final pass starts selecting again.
        swModel.ClearSelection2(True)

        Dim dimX As Double, dimY As Double, dimZ As Double
        ' Final pass. A bend with exactly one pair dimension still has one free side. The pass
        ' finds the outer tangent line on the dimensioned side that touches the outer arc end,
        ' takes that line's far endpoint, and dimensions from it to the free side's line or sketch
        ' point.
        For k As Integer = 0 To dimCount.Count - 1
            Dim point1 As Object = Nothing, point2 As Object = Nothing
            Dim point3 As Object = Nothing, point4 As Object = Nothing
            Dim Vertex1 As Vertex
            If dimCount(k) = 1 Then
                If Not otherEdges(k) Is Nothing Then
                    ' usedSide(k)(1) False means the end side was picked, so the big-arc end
                    ' vertex is the reference; otherwise the big-arc start vertex is. A bend with
                    ' both flags set has at least two dimensions and never reaches here.
                    If usedSide(k)(1) = False Then
                        Vertex1 = vertexList(k)(3)
                    ElseIf usedSide(k)(3) = False Then
                        Vertex1 = vertexList(k)(1)
                    End If
                    Dim Vertex2 As Vertex = Nothing
                    Dim e1 As Edge
                    'only find out startPoint
                    For Each e1 In otherEdges(k)
                        ' For each outer line on the picked side, the endpoint whose sheet
                        ' position matches the reference vertex is the one touching the arc, and
                        ' the other endpoint becomes Vertex2. If several lines match, the last one
                        ' wins.
                        Dim Vertex3 As Vertex = e1.GetStartVertex
                        Dim Vertex4 As Vertex = e1.GetEndVertex
                        point1 = Vertex3.GetPoint
                        point2 = Vertex4.GetPoint
                        If Not Vertex1 Is Nothing Then
                            point4 = Vertex1.GetPoint
                            'use point as a standard
                            If CompareTwoPoint(point4(0), point4(1), point4(2), point1(0), point1(1), point1(2), swview) = True Then
                                Vertex2 = Vertex4
                                point3 = point2
                            ElseIf CompareTwoPoint(point4(0), point4(1), point4(2), point2(0), point2(1), point2(2), swview) = True Then
                                Vertex2 = Vertex3
                                point3 = point1
                            End If
                        End If

                    Next

                    ' Vertex2 stays Nothing when no line end coincides with the reference vertex
                    ' in the sheet, and then this bend gets no extra dimension.
                    If Not (Vertex2 Is Nothing) And Not (Vertex1 Is Nothing) Then
                        Dim SelDimE1 As Boolean = False
                        Dim SelDimE2 As Boolean = False
                        SelDimE1 = swview.SelectEntity(Vertex2, True)
                        If usedEntity(k) Is Nothing = False Then
                            SelDimE2 = swview.SelectEntity(usedEntity(k), True)
                        ElseIf usedSketchPoint(k) Is Nothing = False Then
                            SelDimE2 = usedSketchPoint(k).Select4(True, Nothing)
                        End If

                        ' The dimension is attempted only when both selections succeeded. Its text
                        ' goes 0.0035 to the side of the midpoint between the arc end and the
                        ' line's far end.
                        If SelDimE1 = True And SelDimE2 = True Then
                            Dim selresult As Boolean = CaculateDimPos(point4(0), point4(1), point4(2), point3(0), point3(1), point3(2), swview, dimX, dimY, dimZ)
                            swDisplayDim = swModel.AddDimension2(dimX, dimY, 0)
                        End If

                        swModel.ClearSelection2(True)
                    End If
                End If
            End If
        Next

        SortArc2 = True
    End Function

    ''' <summary>
    ''' Reports what is still free on one side of a bend. When usedinfo is True it returns nothing.
    ''' Otherwise it returns the tangent lines, plus a selectable entity: the first line for a 90
    ''' degree bend, or pointEntity for any other.
    ''' </summary>
    Private Sub GetUnusedInfo(ByVal usedinfo As Boolean, ByVal angle90 As Boolean, ByRef unUsedEdges() As Edge, _
                                ByRef unUsedSelectEnt As Entity, ByVal tangentEdges() As Edge, ByVal pointEntity As Entity)
        If usedinfo = True Then
            unUsedEdges = Nothing
            unUsedSelectEnt = Nothing
        Else

            unUsedEdges = tangentEdges
            If angle90 = True Then
                ' tangentEdges(0) is read here, so for a right-angle bend the array must have at
                ' least one element.
                unUsedSelectEnt = tangentEdges(0)
            Else
                unUsedSelectEnt = pointEntity
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the four ends of one bend pair. Vertex, Xeval, Yeval and Zeval use index 0 for the
    ''' small-arc start, 1 for the big-arc start, 2 for the small-arc end and 3 for the big-arc end,
    ''' and tangentEdge0 to tangentEdge3 follow the same order. For non-right bends with outer
    ''' tangent lines at both ends, it also creates a hidden sketch point returned in selePointEn.
    ''' Reads the shared visibleLineEdge and returns True.
    ''' </summary>
    Function GetVertexDetails3(BC As Edge, SC As Edge, ByRef Vertex() As Vertex, ByRef Xeval() As Double, ByRef Yeval() As Double, ByRef Zeval() As Double, ByRef Angle90 As Boolean, _
                               ByRef tangentEdge0() As Edge, ByRef tangentEdge1() As Edge, ByRef tangentEdge2() As Edge, ByRef tangentEdge3() As Edge, _
                               ByRef selePointEn As SketchPoint, ByRef swview As View) As Boolean
        selePointEn = Nothing
        Dim DevalX() As Double, DevalY() As Double, DevalZ() As Double
        ' All output arrays are redimensioned to four slots, so whatever the caller passed in is
        ' discarded.
        ReDim Vertex(3), Xeval(3), Yeval(3), Zeval(3), DevalX(3), DevalY(3), DevalZ(3)

        Dim bResult As Boolean

        Vertex(1) = BC.GetStartVertex
        Vertex(3) = BC.GetEndVertex
        Vertex(0) = SC.GetStartVertex
        Vertex(2) = SC.GetEndVertex

        Dim swBC, swSC As Curve
        Dim startParBC, endParBC As Double, startParSC As Double, endParSC As Double
        Dim param1BC As Object, param2BC As Object
        Dim param3SC As Object, param4SC As Object
        Dim bIsClosed As Boolean, bIsPeriodic As Boolean

        swBC = BC.GetCurve
        swSC = SC.GetCurve

        ' Each curve is evaluated at both ends of its parameter range; the code reads elements 0
        ' to 2 of the result as the point and 3 to 5 as the tangent direction.
        swBC.GetEndParams(startParBC, endParBC, bIsClosed, bIsPeriodic)
        param1BC = swBC.Evaluate(startParBC)
        param2BC = swBC.Evaluate(endParBC)
        swSC.GetEndParams(startParSC, endParSC, bIsClosed, bIsPeriodic)
        param3SC = swSC.Evaluate(startParSC)
        param4SC = swSC.Evaluate(endParSC)

        Xeval(1) = param1BC(0)
        Xeval(3) = param2BC(0)
        Xeval(0) = param3SC(0)
        Xeval(2) = param4SC(0)
        Yeval(1) = param1BC(1)
        Yeval(3) = param2BC(1)
        Yeval(0) = param3SC(1)
        Yeval(2) = param4SC(1)
        Zeval(1) = param1BC(2)
        Zeval(3) = param2BC(2)
        Zeval(0) = param3SC(2)
        Zeval(2) = param4SC(2)

        ' The Deval arrays keep the tangent at each end in the same index order; they serve as
        ' line directions in the tangent search below.
        DevalX(1) = param1BC(3)
        DevalX(3) = param2BC(3)
        DevalX(0) = param3SC(3)
        DevalX(2) = param4SC(3)
        DevalY(1) = param1BC(4)
        DevalY(3) = param2BC(4)
        DevalY(0) = param3SC(4)
        DevalY(2) = param4SC(4)
        DevalZ(1) = param1BC(5)
        DevalZ(3) = param2BC(5)
        DevalZ(0) = param3SC(5)
        DevalZ(2) = param4SC(5)

        ' performs a right angle judgement
        Dim swMathUtility As MathUtility
        swMathUtility = swApp.GetMathUtility
        Dim mathVector1 As MathVector, mathVector2 As MathVector
        Dim dataArray1(2) As Double
        dataArray1(0) = param1BC(3)
        dataArray1(1) = param1BC(4)
        dataArray1(2) = param1BC(5)
        mathVector1 = swMathUtility.CreateVector(dataArray1)
        dataArray1(0) = param2BC(3)
        dataArray1(1) = param2BC(4)
        dataArray1(2) = param2BC(5)
        mathVector2 = swMathUtility.CreateVector(dataArray1)
        Dim dblDot As Double
        ' A dot product of the big arc's start and end tangents that rounds to zero at seven
        ' decimals means the tangents are perpendicular, so the bend is taken as 90 degrees.
        ' Example: (1,0,0) and (0,1,0) give 0 and set Angle90.
        dblDot = mathVector1.Dot(mathVector2)
        If Round(dblDot, 7) = 0 Then
            Angle90 = True
        Else
            Angle90 = False
        End If

        'get a modular vector for later compare
        Dim innerStartVector As MathVector
        ' The unit tangents at the small-arc start and at the big-arc start are compared next, to
        ' find which big-arc end matches the small-arc start.
        dataArray1(0) = param3SC(3)
        dataArray1(1) = param3SC(4)
        dataArray1(2) = param3SC(5)
        innerStartVector = swMathUtility.CreateVector(dataArray1)
        Dim innerStartDirection As Object = innerStartVector.Normalise.ArrayData

        Dim outerStartVector As MathVector
        dataArray1(0) = param1BC(3)
        dataArray1(1) = param1BC(4)
        dataArray1(2) = param1BC(5)
        outerStartVector = swMathUtility.CreateVector(dataArray1)
        Dim outerStartDirection As Object = outerStartVector.Normalise.ArrayData

        Dim bStartsAligned As Boolean

        '两个起点方向相同或相反
        bStartsAligned = Round(innerStartDirection(0), 7) = Round(outerStartDirection(0), 7) And _
                         Round(innerStartDirection(1), 7) = Round(outerStartDirection(1), 7) And _
                         Round(innerStartDirection(2), 7) = Round(outerStartDirection(2), 7)

        ' Parallel tangents count as aligned in either sense; (0,1,0) against (0,-1,0) fails the
        ' first test but passes this one.
        bStartsAligned = bStartsAligned Or (Round(innerStartDirection(0), 7) = -Round(outerStartDirection(0), 7) And _
                                            Round(innerStartDirection(1), 7) = -Round(outerStartDirection(1), 7) And _
                                            Round(innerStartDirection(2), 7) = -Round(outerStartDirection(2), 7))

        ' When the tangents are not aligned, the start and end data of the big arc are swapped.
        ' After this, index 1 is the big-arc end whose tangent is parallel to the small-arc start
        ' tangent, and index 3 is the other end.
        If bStartsAligned = False Then
            Dim tempVertex As Vertex
            tempVertex = Vertex(1)
            Vertex(1) = Vertex(3)
            Vertex(3) = tempVertex
            Dim tempValue As Double
            tempValue = Xeval(1)
            Xeval(1) = Xeval(3)
            Xeval(3) = tempValue
            tempValue = Yeval(1)
            Yeval(1) = Yeval(3)
            Yeval(3) = tempValue

            tempValue = Zeval(1)
            Zeval(1) = Zeval(3)
            Zeval(3) = tempValue

            tempValue = DevalX(1)
            DevalX(1) = DevalX(3)
            DevalX(3) = tempValue

            tempValue = DevalY(1)
            DevalY(1) = DevalY(3)
            DevalY(3) = tempValue

            tempValue = DevalZ(1)
            DevalZ(1) = DevalZ(3)
            DevalZ(3) = tempValue
        End If
        Dim isTangent1, isTangent2, isTangent3, isTangent4 As Boolean
        ' Each of the four ends is matched against the visible lines. The matches fill
        ' tangentEdge0 to tangentEdge3 in the 0 to 3 order above, with element 0 left Nothing when
        ' no line fits.
        If Not IsNothing(visibleLineEdge) Then
            isTangent1 = MatchTangentEdge5(visibleLineEdge, DevalX(0), DevalY(0), DevalZ(0), Xeval(0), Yeval(0), Zeval(0), tangentEdge0, swview)
            isTangent2 = MatchTangentEdge5(visibleLineEdge, DevalX(1), DevalY(1), DevalZ(1), Xeval(1), Yeval(1), Zeval(1), tangentEdge1, swview)
            isTangent3 = MatchTangentEdge5(visibleLineEdge, DevalX(2), DevalY(2), DevalZ(2), Xeval(2), Yeval(2), Zeval(2), tangentEdge2, swview)
            isTangent4 = MatchTangentEdge5(visibleLineEdge, DevalX(3), DevalY(3), DevalZ(3), Xeval(3), Yeval(3), Zeval(3), tangentEdge3, swview)
        End If

        If Not (isTangent2 And isTangent3 And isTangent4 And isTangent1) Then
            BC = Nothing
            SC = Nothing
            '更正点
        End If

        ' Right-angle bends need no extra point. For other bends with an outer tangent line found
        ' at both ends, a sketch point is created and constrained onto both lines, which places it
        ' where the two outer lines meet; SortArc2 dimensions to that point.
        If Angle90 = False And tangentEdge1(0) Is Nothing = False And tangentEdge3(0) Is Nothing = False Then
            ' The toggle is switched off here and back on at the end of this block, so the setting
            ' is restored after the point is added.
            swApp.SetUserPreferenceToggle(249, False)

            Dim layerMana As LayerMgr
            layerMana = swModel.GetLayerManager
            Dim LayerName As String, templayerName As String
            Dim newLayer As Layer
            LayerName = "SR20191004"
            templayerName = layerMana.GetCurrentLayer
            ' A layer is added and hidden, then made current so the new point goes on it. The
            ' previous current layer name is kept so it can be restored afterwards.
            layerMana.AddLayer(LayerName, "", 0, 7, 1)
            newLayer = layerMana.GetLayer(LayerName)
            If newLayer Is Nothing = False Then
                newLayer.Visible = False
            End If
            layerMana.SetCurrentLayer(LayerName)
            Dim ptmp As SketchPoint
            ' The point starts at the origin; its final position comes only from the two
            ' coincident constraints below.
            ptmp = swModel.SketchManager.CreatePoint(0, 0, 0)
            ' Each constraint is applied to a fresh selection of one tangent line plus the point.
            ' SetPickMode and ClearSelection2 keep the first line out of the second constraint.
            swModel.SetPickMode()
            swModel.ClearSelection2(True)
            bResult = swview.SelectEntity(tangentEdge1(0), True)
            bResult = ptmp.Select4(True, Nothing)
            swModel.SketchAddConstraints("sgCOINCIDENT")

            swModel.SetPickMode()
            swModel.ClearSelection2(True)
            bResult = swview.SelectEntity(tangentEdge3(0), True)
            bResult = ptmp.Select4(True, Nothing)
            swModel.SketchAddConstraints("sgCOINCIDENT")
            selePointEn = ptmp
            ' Restoring the previous current layer keeps later sketch entities off the hidden
            ' layer.
            layerMana.SetCurrentLayer(templayerName)
            swApp.SetUserPreferenceToggle(249, True)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Collects every straight edge in vVertexEdges that is parallel in the sheet to the tangent
    ''' (X, Y, Z) at point (Xpt, Ypt, Zpt) and passes through that point. Matches go into
    ''' ReturnTangentEdge from index 0. When none fit, the array keeps one Nothing slot and the
    ''' function returns False.
    ''' </summary>
    Function MatchTangentEdge5(vVertexEdges As Object, X As Double, Y As Double, Z As Double, Xpt As Double, Ypt As Double, Zpt As Double, _
                               ByRef ReturnTangentEdge() As Edge, swview As View) As Boolean

        ReDim ReturnTangentEdge(0)
        Dim i As Integer = 0
        MatchTangentEdge5 = False
        Dim valueX As Double, valueY As Double, valueZ As Double
        ' A second point one tangent length along the direction defines the tangent line, so its
        ' sheet slope can be compared with each edge's slope.
        valueX = Xpt + X
        valueY = Ypt + Y
        valueZ = Zpt + Z

        Dim swObj As Object, swEdge As Edge, swCurve As Curve

        Dim matchLine As Boolean
        For Each swObj In vVertexEdges
            swEdge = swObj
            swCurve = swEdge.GetCurve
            'judge curve is line
            If swCurve.IsLine Then
                Dim StartParam As Double, EndParam As Double
                Dim IsClosed As Boolean, IsPeriodic As Boolean
                swCurve.GetEndParams(StartParam, EndParam, IsClosed, IsPeriodic)
                Dim vPointStart As Object = swCurve.Evaluate(StartParam)
                Dim vPointEnd As Object = swCurve.Evaluate(EndParam)

                ' Being parallel is not enough on its own: the edge must also contain the arc end
                ' between its endpoints, which MatchInDrawingLine checks next.
                matchLine = MatchInDrawing2(valueX, valueY, valueZ, Xpt, Ypt, Zpt, swview, vPointEnd(0), vPointEnd(1), vPointEnd(2), _
                                                                            vPointStart(0), vPointStart(1), vPointStart(2))
                Dim bIsInRange As Boolean
                bIsInRange = MatchInDrawingLine(vPointEnd(0), vPointEnd(1), vPointEnd(2), vPointStart(0), _
                                                vPointStart(1), vPointStart(2), swview, _
                                                Xpt, Ypt, Zpt)
                If matchLine = True And bIsInRange = True Then
                    MatchTangentEdge5 = True
                    ReDim Preserve ReturnTangentEdge(i)
                    ReturnTangentEdge(i) = swEdge
                    i = i + 1
                End If
            End If

        Next

    End Function

    ''' <summary>
    ''' Projects a segment and a point into the view and reports whether the point lies on the
    ''' segment in sheet X and Y. Coordinates are compared at seven decimals and slopes at three.
    ''' Returns False when any projected point is Nothing.
    ''' </summary>
    Function MatchInDrawingLine(modelX As Double, modelY As Double, modelZ As Double, _
                                modelX2 As Double, modelY2 As Double, modelZ2 As Double, _
                                swview As View, X As Double, Y As Double, Z As Double) As Boolean
        MatchInDrawingLine = False

        Dim swTransView As MathTransform
        swTransView = swview.ModelToViewTransform

        Dim swMathUtility As MathUtility
        swMathUtility = swApp.GetMathUtility
        Dim swMathPoint As MathPoint
        Dim swMathPoint111 As MathPoint, swMathPoint211 As MathPoint, swMathPoint311 As MathPoint

        Dim arrayData(2) As Double
        arrayData(0) = modelX
        arrayData(1) = modelY
        arrayData(2) = modelZ

        swMathPoint = swMathUtility.CreatePoint(arrayData)
        swMathPoint111 = swMathPoint.MultiplyTransform(swTransView)

        arrayData(0) = modelX2
        arrayData(1) = modelY2
        arrayData(2) = modelZ2

        swMathPoint = swMathUtility.CreatePoint(arrayData)
        swMathPoint211 = swMathPoint.MultiplyTransform(swTransView)

        arrayData(0) = X
        arrayData(1) = Y
        arrayData(2) = Z

        swMathPoint = swMathUtility.CreatePoint(arrayData)
        swMathPoint311 = swMathPoint.MultiplyTransform(swTransView)

        If swMathPoint111 Is Nothing = True Or swMathPoint211 Is Nothing = True Or swMathPoint311 Is Nothing = True Then
            ' do nothing
        Else
            ' Vertical segment: the point must share its X and have a Y between the two endpoint
            ' Ys, ends included.
            If Round(swMathPoint111.ArrayData(0), 7) = Round(swMathPoint211.ArrayData(0), 7) Then
                '竖直线，判断点是否在线上且在两端点之间
                If Round(swMathPoint311.ArrayData(0), 7) = Round(swMathPoint211.ArrayData(0), 7) Then
                    Dim maxY As Double, minY As Double
                    If Round(swMathPoint111.ArrayData(1), 7) > Round(swMathPoint211.ArrayData(1), 7) Then
                        maxY = Round(swMathPoint111.ArrayData(1), 7)
                        minY = Round(swMathPoint211.ArrayData(1), 7)
                    Else
                        maxY = Round(swMathPoint211.ArrayData(1), 7)
                        minY = Round(swMathPoint111.ArrayData(1), 7)
                    End If
                    If Round(swMathPoint311.ArrayData(1), 7) >= minY And Round(swMathPoint311.ArrayData(1), 7) <= maxY Then
                        MatchInDrawingLine = True
                    End If
                End If
            Else
                Dim maxX As Double, minX As Double
                If Round(swMathPoint111.ArrayData(0), 7) > Round(swMathPoint211.ArrayData(0), 7) Then
                    maxX = Round(swMathPoint111.ArrayData(0), 7)
                    minX = Round(swMathPoint211.ArrayData(0), 7)
                Else
                    maxX = Round(swMathPoint211.ArrayData(0), 7)
                    minX = Round(swMathPoint111.ArrayData(0), 7)
                End If
                ' If the point has the first endpoint's X, it counts only when it is that
                ' endpoint; this also keeps the slope below from dividing by zero.
                If Round(swMathPoint311.ArrayData(0), 7) = Round(swMathPoint111.ArrayData(0), 7) Then
                    If Round(swMathPoint311.ArrayData(1), 7) = Round(swMathPoint111.ArrayData(1), 7) Then
                        MatchInDrawingLine = True
                    End If
                Else
                    '斜率相同且在两端点之间
                    Dim slope1 As Double = (swMathPoint211.ArrayData(1) - swMathPoint111.ArrayData(1)) / (swMathPoint211.ArrayData(0) - swMathPoint111.ArrayData(0))
                    Dim slope2 As Double = (swMathPoint311.ArrayData(1) - swMathPoint111.ArrayData(1)) / (swMathPoint311.ArrayData(0) - swMathPoint111.ArrayData(0))
                    ' Example: the segment (0,0) to (0.02,0.01) has slope 0.5. The point
                    ' (0.01,0.005) also gives slope 0.5 from the first endpoint, and its X of 0.01
                    ' lies between 0 and 0.02, so it matches.
                    If Round(slope1, 3) = Round(slope2, 3) Then
                        If Round(swMathPoint311.ArrayData(0), 7) <= maxX And Round(swMathPoint311.ArrayData(0), 7) >= minX Then
                            MatchInDrawingLine = True
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Reports whether two lines are parallel in the view after all four points are projected. Both
    ''' lines must be vertical in sheet space, or both must have equal slopes rounded to three
    ''' decimals. It does not check that the lines touch. A vertical line never matches a sloped
    ''' one, and a failed projection returns False.
    ''' </summary>
    Function MatchInDrawing2(modelX As Double, modelY As Double, modelZ As Double, _
                             modelX2 As Double, modelY2 As Double, modelZ2 As Double, _
                             swview As View, X1 As Double, Y1 As Double, Z1 As Double, _
                             X2 As Double, Y2 As Double, Z2 As Double) As Boolean
        MatchInDrawing2 = False

        Dim swTransView As MathTransform
        swTransView = swview.ModelToViewTransform

        Dim swMathUtility As MathUtility
        swMathUtility = swApp.GetMathUtility
        Dim swMathPoint As MathPoint
        Dim swMathPoint111 As MathPoint, swMathPoint211 As MathPoint
        Dim swMathPoint311 As MathPoint, swMathPoint411 As MathPoint

        Dim arrayData(2) As Double
        arrayData(0) = modelX
        arrayData(1) = modelY
        arrayData(2) = modelZ

        swMathPoint = swMathUtility.CreatePoint(arrayData)
        swMathPoint111 = swMathPoint.MultiplyTransform(swTransView)

        arrayData(0) = modelX2
        arrayData(1) = modelY2
        arrayData(2) = modelZ2

        swMathPoint = swMathUtility.CreatePoint(arrayData)
        swMathPoint211 = swMathPoint.MultiplyTransform(swTransView)

        arrayData(0) = X1
        arrayData(1) = Y1
        arrayData(2) = Z1

        swMathPoint = swMathUtility.CreatePoint(arrayData)
        swMathPoint311 = swMathPoint.MultiplyTransform(swTransView)

        arrayData(0) = X2
        arrayData(1) = Y2
        arrayData(2) = Z2

        swMathPoint = swMathUtility.CreatePoint(arrayData)
        swMathPoint411 = swMathPoint.MultiplyTransform(swTransView)

        If swMathPoint111 Is Nothing = True Or swMathPoint211 Is Nothing = True Or _
           swMathPoint311 Is Nothing = True Or swMathPoint411 Is Nothing = True Then
            ' do nothing
        Else
            Dim slope1 As Double, slope2 As Double
            Dim bVertical1 As Boolean, bVertical2 As Boolean
            ' A line counts as vertical when its projected endpoints share X at seven decimals;
            ' slopes are computed only when neither line is vertical, which avoids division by
            ' zero.
            bVertical1 = Round(swMathPoint111.ArrayData(0), 7) = Round(swMathPoint211.ArrayData(0), 7)
            bVertical2 = Round(swMathPoint311.ArrayData(0), 7) = Round(swMathPoint411.ArrayData(0), 7)
            If bVertical1 And bVertical2 Then
                MatchInDrawing2 = True
            ElseIf Not bVertical1 And Not bVertical2 Then
                '两条线斜率相同
                slope1 = (swMathPoint211.ArrayData(1) - swMathPoint111.ArrayData(1)) / (swMathPoint211.ArrayData(0) - swMathPoint111.ArrayData(0))
                slope2 = (swMathPoint411.ArrayData(1) - swMathPoint311.ArrayData(1)) / (swMathPoint411.ArrayData(0) - swMathPoint311.ArrayData(0))
                ' Example: slopes 0.4999 and 0.5001 both round to 0.5 and match, while 0.5 and
                ' 0.502 do not.
                If Round(slope1, 3) = Round(slope2, 3) Then
                    MatchInDrawing2 = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' True when any element of A is the same object as any element of B, compared by reference
    ''' with Is. Both arrays must be dimensioned. Empty slots are not shared elements, so two
    ''' arrays holding only Nothing do not count as sharing.
    ''' </summary>
    Function HaveSameElement(A() As Edge, B() As Edge) As Boolean
        HaveSameElement = False
        Dim i As Integer, j As Integer
        For i = 0 To UBound(A)
            For j = 0 To UBound(B)
                If A(i) Is B(j) And Not A(i) Is Nothing Then
                    HaveSameElement = True
                    Exit Function
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Chooses between two sheet points for dimension text. When the X values are exactly equal it
    ''' keeps the lower point; otherwise it keeps the one further right. Example: (0.01,0.02) and
    ''' (0.01,0.015) give (0.01,0.015), and (0.03,0) and (0.02,0.05) give (0.03,0). Compares raw
    ''' doubles without rounding and returns True.
    ''' </summary>
    Function CompareDimPos(X As Double, Y As Double, X2 As Double, Y2 As Double, ByRef rX As Double, ByRef rY As Double) As Boolean
        CompareDimPos = False
        If X = X2 Then
            If Y < Y2 Then
                rX = X
                rY = Y
            Else
                rX = X2
                rY = Y2
            End If
        Else
            If X > X2 Then
                rX = X
                rY = Y
            Else
                rX = X2
                rY = Y2
            End If
        End If
        CompareDimPos = True

    End Function

    ''' <summary>
    ''' True when two model points land on the same sheet X and Y after projection, at seven
    ''' decimals. Depth along the view direction is ignored, so points lying one behind the other
    ''' also match. False when either projection is Nothing.
    ''' </summary>
    Function CompareTwoPoint(modelX As Double, modelY As Double, modelZ As Double, _
                           modelX2 As Double, modelY2 As Double, modelZ2 As Double, _
                           swview As View) As Boolean

        Dim swTransView As MathTransform
        swTransView = swview.ModelToViewTransform

        Dim swMathUtility As MathUtility
        swMathUtility = swApp.GetMathUtility
        Dim swMathPoint11 As MathPoint, swMathPoint21 As MathPoint
        Dim swMathPoint111 As MathPoint, swMathPoint211 As MathPoint

        Dim arrayData(2) As Double
        arrayData(0) = modelX
        arrayData(1) = modelY
        arrayData(2) = modelZ

        swMathPoint11 = swMathUtility.CreatePoint(arrayData)
        swMathPoint111 = swMathPoint11.MultiplyTransform(swTransView)

        arrayData(0) = modelX2
        arrayData(1) = modelY2
        arrayData(2) = modelZ2

        swMathPoint21 = swMathUtility.CreatePoint(arrayData)
        swMathPoint211 = swMathPoint21.MultiplyTransform(swTransView)

        If swMathPoint111 Is Nothing = True Or swMathPoint211 Is Nothing = True Then
            CompareTwoPoint = False
        Else
            If (Math.Round(swMathPoint111.ArrayData(0), 7) = Math.Round(swMathPoint211.ArrayData(0), 7)) And _
               (Math.Round(swMathPoint111.ArrayData(1), 7) = Math.Round(swMathPoint211.ArrayData(1), 7)) Then
                CompareTwoPoint = True
            End If
        End If
    End Function

#Region "get a good point for dimension"
    ''' <summary>
    ''' Returns a sheet point 0.0035 away from the projected midpoint of two model points, used as
    ''' the position for dimension text. Returns True only when both projections exist; Xc and Yc
    ''' keep their previous values otherwise.
    ''' </summary>
    Function CaculateDimPos(modelX As Double, modelY As Double, modelZ As Double, _
                            modelX2 As Double, modelY2 As Double, modelZ2 As Double, swview As View, _
                            ByRef Xc As Double, ByRef Yc As Double, ByRef Zc As Double) As Boolean

        Dim swTransView As MathTransform
        swTransView = swview.ModelToViewTransform

        Dim swMathUtility As MathUtility
        swMathUtility = swApp.GetMathUtility
        Dim swMathPoint11 As MathPoint, swMathPoint21 As MathPoint
        Dim swMathPoint111 As MathPoint, swMathPoint211 As MathPoint

        Dim arrayData(2) As Double
        arrayData(0) = modelX
        arrayData(1) = modelY
        arrayData(2) = modelZ

        swMathPoint11 = swMathUtility.CreatePoint(arrayData)
        swMathPoint111 = swMathPoint11.MultiplyTransform(swTransView)

        arrayData(0) = modelX2
        arrayData(1) = modelY2
        arrayData(2) = modelZ2

        swMathPoint21 = swMathUtility.CreatePoint(arrayData)
        swMathPoint211 = swMathPoint21.MultiplyTransform(swTransView)


        If swMathPoint111 Is Nothing = True Or swMathPoint211 Is Nothing = True Then
            ' do nothing
        Else
            Dim CX, CY As Double
            Dim m As Double
            Dim Xc2 As Double
            Dim offset As Double
            offset = 0.0035
            CX = (swMathPoint111.ArrayData(0) + swMathPoint211.ArrayData(0)) * 0.5
            CY = (swMathPoint111.ArrayData(1) + swMathPoint211.ArrayData(1)) * 0.5

            ' Horizontal pair: the point goes 0.0035 below the midpoint. Vertical pair: 0.0035 to
            ' the right.
            If Math.Round(swMathPoint111.ArrayData(1), 7) = Math.Round(swMathPoint211.ArrayData(1), 7) Then
                Xc = CX
                Yc = CY - offset

            ElseIf (Math.Round(swMathPoint111.ArrayData(0), 7) = Math.Round(swMathPoint211.ArrayData(0), 7)) Then
                Xc = CX + offset
                Yc = CY
            Else
                ' Otherwise the point moves along the perpendicular: m becomes the perpendicular
                ' slope, and the X step offset/sqrt(1+m^2) makes the total move exactly offset,
                ' always toward larger X. Example: (0,0) and (0.01,0.01) give midpoint
                ' (0.005,0.005), m = -1, step 0.002475, result (0.007475,0.002525).
                m = (swMathPoint111.ArrayData(1) - swMathPoint211.ArrayData(1)) / (swMathPoint111.ArrayData(0) - swMathPoint211.ArrayData(0))
                m = -1 / m
                Xc2 = Sqrt(1 / (1 + m ^ 2)) * offset
                Xc = Xc2 + CX
                Yc = Xc2 * m + CY
            End If
            CaculateDimPos = True
        End If
    End Function

    ''' <summary>
    ''' Same placement as CaculateDimPos, with the offset passed in as h instead of fixed at 0.0035.
    ''' </summary>
    Function CaculateDimPos2(modelX As Double, modelY As Double, modelZ As Double, _
                         modelX2 As Double, modelY2 As Double, modelZ2 As Double, swview As View, _
                         ByRef Xc As Double, ByRef Yc As Double, ByRef Zc As Double, ByVal h As Double) As Boolean

        Dim swTransView As MathTransform
        swTransView = swview.ModelToViewTransform

        Dim swMathUtility As MathUtility
        swMathUtility = swApp.GetMathUtility
        Dim swMathPoint11 As MathPoint, swMathPoint21 As MathPoint
        Dim swMathPoint111 As MathPoint, swMathPoint211 As MathPoint

        Dim arrayData(2) As Double
        arrayData(0) = modelX
        arrayData(1) = modelY
        arrayData(2) = modelZ

        swMathPoint11 = swMathUtility.CreatePoint(arrayData)
        swMathPoint111 = swMathPoint11.MultiplyTransform(swTransView)

        arrayData(0) = modelX2
        arrayData(1) = modelY2
        arrayData(2) = modelZ2

        swMathPoint21 = swMathUtility.CreatePoint(arrayData)
        swMathPoint211 = swMathPoint21.MultiplyTransform(swTransView)


        If swMathPoint111 Is Nothing = True Or swMathPoint211 Is Nothing = True Then
            ' do nothing
        Else
            Dim CX, CY As Double
            Dim m As Double
            Dim Xc2 As Double
            CX = (swMathPoint111.ArrayData(0) + swMathPoint211.ArrayData(0)) * 0.5
            CY = (swMathPoint111.ArrayData(1) + swMathPoint211.ArrayData(1)) * 0.5

            If Math.Round(swMathPoint111.ArrayData(1), 7) = Math.Round(swMathPoint211.ArrayData(1), 7) Then
                Xc = CX
                Yc = CY - h

            ElseIf (Math.Round(swMathPoint111.ArrayData(0), 7) = Math.Round(swMathPoint211.ArrayData(0), 7)) Then
                Xc = CX + h
                Yc = CY
            Else
                m = (swMathPoint111.ArrayData(1) - swMathPoint211.ArrayData(1)) / (swMathPoint111.ArrayData(0) - swMathPoint211.ArrayData(0))
                m = -1 / m
                Xc2 = Sqrt(1 / (1 + m ^ 2)) * h
                Xc = Xc2 + CX
                Yc = Xc2 * m + CY
            End If
            CaculateDimPos2 = True
        End If
    End Function

    ''' <summary>
    ''' Offsets the midpoint of the first two points by h in the sheet, on the side away from the
    ''' midpoint of the second two points. SortArc2 passes the inner arc's ends first and the outer
    ''' arc's ends second, with h set to 0.015, to place the angle text.
    ''' </summary>
    Function CaculateDimPos3(modelX As Double, modelY As Double, modelZ As Double, _
                        modelX2 As Double, modelY2 As Double, modelZ2 As Double, _
                        bigX1 As Double, bigY1 As Double, bigZ1 As Double, _
                         bigX3 As Double, bigY3 As Double, bigZ3 As Double, _
                         swview As IView, ByRef Xc As Double, ByRef Yc As Double, ByRef Zc As Double, _
                         ByVal h As Double) As Boolean

        Dim swTransView As MathTransform = swview.ModelToViewTransform

        Dim swMathUtility As MathUtility
        swMathUtility = swApp.GetMathUtility
        Dim swMathPoint11, swMathPoint21, swMathPointMe1, swMathPointMe2, swMathPointBigCircle11, swMathPointBigCircle22 As MathPoint
        Dim swMathPoint111, swMathPoint211 As MathPoint

        Dim arrayData(2) As Double
        arrayData(0) = modelX
        arrayData(1) = modelY
        arrayData(2) = modelZ

        swMathPoint11 = swMathUtility.CreatePoint(arrayData)
        swMathPoint111 = swMathPoint11.MultiplyTransform(swTransView)

        arrayData(0) = modelX2
        arrayData(1) = modelY2
        arrayData(2) = modelZ2

        swMathPoint21 = swMathUtility.CreatePoint(arrayData)
        swMathPoint211 = swMathPoint21.MultiplyTransform(swTransView)

        arrayData(0) = bigX1
        arrayData(1) = bigY1
        arrayData(2) = bigZ1

        swMathPointBigCircle11 = swMathUtility.CreatePoint(arrayData)
        swMathPointMe1 = swMathPointBigCircle11.MultiplyTransform(swTransView)

        arrayData(0) = bigX3
        arrayData(1) = bigY3
        arrayData(2) = bigZ3

        swMathPointBigCircle22 = swMathUtility.CreatePoint(arrayData)
        swMathPointMe2 = swMathPointBigCircle22.MultiplyTransform(swTransView)


        If swMathPoint111 Is Nothing = True Or swMathPoint211 Is Nothing = True _
            Or swMathPointMe1 Is Nothing = True Or swMathPointMe2 Is Nothing = True Then
            ' do nothing
        Else
            Dim CX, CY As Double
            Dim m As Double
            Dim Xc2 As Double

            Dim X4, Y4 As Double
            CX = (swMathPoint111.ArrayData(0) + swMathPoint211.ArrayData(0)) * 0.5
            CY = (swMathPoint111.ArrayData(1) + swMathPoint211.ArrayData(1)) * 0.5


            ' X4, Y4 is the midpoint of the outer arc's endpoints and is used only to choose the
            ' side.
            X4 = (swMathPointMe1.ArrayData(0) + swMathPointMe2.ArrayData(0)) * 0.5
            Y4 = (swMathPointMe1.ArrayData(1) + swMathPointMe2.ArrayData(1)) * 0.5

            ' Midpoints that share X move the text straight up or down, and midpoints that share Y
            ' move it left or right; in each case the text moves away from X4, Y4.
            If (Round(CX, 7) = Round(X4, 7)) Then
                If Round(CY, 7) < Round(Y4, 7) Then
                    Xc = CX
                    Yc = CY - h
                Else
                    Xc = CX
                    Yc = CY + h
                End If
            ElseIf (Round(CY, 7) = Round(Y4, 7)) Then

                If Round(CX, 7) > Round(X4, 7) Then
                    Xc = CX + h
                    Yc = CY
                Else
                    Xc = CX - h
                    Yc = CY
                End If
            Else
                ' In the general case the step follows the perpendicular to the first chord, and
                ' the sign of the X step depends on whether CX is right of X4. Example with h
                ' 0.015 and chord slope 1: m = -1 and the step is 0.0106, so the point becomes
                ' (CX+0.0106, CY-0.0106) when CX > X4.
                m = (swMathPoint111.ArrayData(1) - swMathPoint211.ArrayData(1)) / (swMathPoint111.ArrayData(0) - swMathPoint211.ArrayData(0))
                m = -1 / m
                If (Round(CX, 7)) > (Round(X4, 7)) Then
                    Xc2 = Sqrt(1 / (1 + m ^ 2)) * h
                Else
                    Xc2 = -Sqrt(1 / (1 + m ^ 2)) * h
                End If

                Xc = Xc2 + CX
                Yc = Xc2 * m + CY
            End If
            CaculateDimPos3 = True
        End If
    End Function
#End Region

End Class
