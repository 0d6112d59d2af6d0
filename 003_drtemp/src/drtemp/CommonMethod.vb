' Helpers that work on parts and drawings through the sldworks interop. EnableFlattern walks a
' part's feature tree to read a thickness and to decide, from feature error codes, whether
' flattening should be enabled. AutoDimensionOutlineFromInternet and the chain DimensionView →
' DimBoundary → swGetvertex → swTransM_to_Dr → MarkPoint each add one horizontal and one vertical
' dimension to a drawing view, using its extreme edges or vertices. Every feature type name,
' member name and user message comes from GetText by integer id, and many API members are reached
' late-bound through CallByName with those names. The vertex chain passes its data through ByRef
' and in-place arrays, while DimensionView also stores the active document in the swModel and
' swDrawing fields.
Imports System.Reflection
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace drtemp
Public Class CommonMethod
    Dim swPart As PartDoc
    Dim swApp As SldWorks
    Dim swDrawing As DrawingDoc
    ''' <summary>
    ''' Set by DimensionView to the active document, together with swDrawing, and used for its
    ''' ClearSelection2 calls around DimBoundary.
    ''' </summary>
    Dim swModel As ModelDoc2
    Dim errors As Integer
    Dim warnings As Integer
    Dim retval As Long
    Dim lDoNotModel As Boolean
    Dim ActiveConfiguration As String
    Dim rootDisplay As String
    Dim LngSuppressErrors As Long
    Dim intSaveType As Integer = 0
    Dim val1 As Integer = 0
    Dim lReturnStatus As Integer = 0
    Dim swModelDoc As ModelDocExtension
    Dim swConfig As Configuration
    Dim swCustPropMgr As CustomPropertyManager
    Dim firstPass As Boolean
    Dim vVBfeatureArray As System.Array = Nothing
    Dim vUseConfiguration As System.Array = Nothing
    Dim vSavePartNo As System.Array = Nothing
    Dim iFeatureArraysize As Integer
    Dim strVBDir As String
    Dim vbCopy As Object
    Dim Outlinelenth As Double = 0
    Dim OutlineHeight As Double = 0

    ''' <summary>
    ''' Makes one pass over the top-level features of swPart and reports the result through the
    ''' ByRef arguments. Done is set and True is returned on every path, so callers must read
    ''' swEnable to learn the outcome.
    ''' </summary>
    Public Shared Function EnableFlattern(swPart As PartDoc,
                    ByRef Done As Boolean, ByRef swEnable As Boolean, ByRef Finalthickness As Double) As Boolean
        Dim swFeature As Feature
        Dim swSheetMetalData As SheetMetalFeatureData
        Dim boolstatus As Boolean
        Dim retval As Long
        Dim flatpatterncreated As Boolean
        Dim bFeatureOK As Boolean
        Dim bFlatpattern As Boolean
        Dim typeName As String
        Dim swSubFeat As Feature
        Dim bSelected As Boolean

        ' Reset first, so a part with no feature of type GetText(36) reports a thickness of 0.
        Finalthickness = 0
        bFlatpattern = False
        swFeature = swPart.FirstFeature()
        'this loop is to find if the part is already Flattened

        While Not swFeature Is Nothing
            typeName = swFeature.GetTypeName()
            If typeName = GetText(36) Then
                swSheetMetalData = swFeature.GetDefinition()
                If Not swSheetMetalData Is Nothing Then
                    Finalthickness = swSheetMetalData.Thickness
                    ' Rounded to 6 decimals, so 0.0015000000004 becomes 0.0015. When several
                    ' features match, the last one in tree order wins.
                    Finalthickness = System.Math.Round(Finalthickness, 6)
                End If
            ElseIf typeName = GetText(60) Then
                bFlatpattern = True
                ' Only an error code of zero counts as a created pattern. If several such features
                ' exist, the last one decides.
                retval = swFeature.GetErrorCode2(boolstatus)
                If retval <> 0 Then
                    flatpatterncreated = False
                Else
                    flatpatterncreated = True
                End If
            ElseIf typeName = GetText(88) Then
                swSubFeat = swFeature.GetFirstSubFeature()
                While Not swSubFeat Is Nothing
                    If swSubFeat.IsSuppressed() Then
                        ' For each suppressed subfeature, member GetText(114) is called on the
                        ' part with True. Subfeatures of type GetText(148) also pass their name,
                        ' with GetText(212) as the type argument, through the nested late-bound
                        ' pair GetText(164)/GetText(186).
                        CallByName(swPart, GetText(114), CallType.Method, True)
                        If swSubFeat.GetTypeName2() = GetText(148) Then
                            bSelected = CallByName(CallByName(swPart, GetText(164), CallType.Get), GetText(186), CallType.Get, swSubFeat.Name, GetText(212), 0, 0, 0, False, 0, Nothing, 0)
                        End If
                        bSelected = CallByName(swPart, GetText(238), CallType.Get)
                    End If
                    swSubFeat = swSubFeat.GetNextSubFeature()
                End While

                ' When the parent feature is suppressed, the same name lookup runs twice, with
                ' member GetText(238) called between the two and GetText(272) called after them.
                If swFeature.IsSuppressed() Then
                    bSelected = CallByName(CallByName(swPart, GetText(164), CallType.Get), GetText(186), CallType.Get, swFeature.Name, GetText(212), 0, 0, 0, False, 0, Nothing, 0)
                    CallByName(swPart, GetText(238), CallType.Method)
                    bSelected = CallByName(CallByName(swPart, GetText(164), CallType.Get), GetText(186), CallType.Get, swFeature.Name, GetText(212), 0, 0, 0, False, 0, Nothing, 0)
                    CallByName(swPart, GetText(272), CallType.Method)
                End If

                ' Read after the calls above, so the code reflects the feature's state after them.
                ' The last feature of this type decides bFeatureOK.
                retval = swFeature.GetErrorCode2(boolstatus)
                If retval <> 0 Then
                    bFeatureOK = False
                Else
                    bFeatureOK = True
                End If
            End If

            swFeature = swFeature.GetNextFeature()
        End While

        ' A part with no feature of type GetText(60) is treated as if the pattern existed, so
        ' bFeatureOK alone decides.
        If Not bFlatpattern Then
            flatpatterncreated = True
        End If

        ' bFeatureOK starts False and is set only by features of type GetText(88), so a part
        ' without one always gets swEnable = False.
        If bFeatureOK And flatpatterncreated Then
            swEnable = True
        Else
            swEnable = False
        End If

        Done = True
        Return True
    End Function

    ''' <summary>
    ''' For each drawing view after the first whose orientation name does not match the pattern,
    ''' finds the outermost vertical and horizontal edges in sheet coordinates. It then dimensions
    ''' each pair against the view outline.
    ''' </summary>
    Public Shared Sub AutoDimensionOutlineFromInternet(swApp As SldWorks)
        Dim swModel As ModelDoc2
        Dim swDraw As DrawingDoc
        Dim swView As View
        Dim vOutline() As Double
        Dim swMathUtil As MathUtility
        Dim swXform As MathTransform
        Dim vEdges As Object
        Dim vEdgeArr() As Object
        Dim vItem As Object
        Dim vEdge As Object
        Dim swCurve As Curve
        Dim nIndex As Integer
        Dim dMaxX As Double
        Dim dMinX As Double
        Dim dMaxY As Double
        Dim dMinY As Double
        Dim nMaxX As Integer
        Dim nMinX As Integer
        Dim nMaxY As Integer
        Dim nMinY As Integer
        Dim swMaxYEdge As Entity
        Dim swMinXEdge As Entity
        Dim swMaxXEdge As Entity
        Dim swMinYEdge As Entity
        Dim swVertex As Vertex
        Dim vPt1 As Object
        Dim vPt2 As Object
        Dim swMathPt As MathPoint
        Dim i As Integer
        Dim bRet As Boolean
        Dim swDispDim As DisplayDimension

        swModel = swApp.ActiveDoc
        ' Any active document other than a drawing, including none, shows message GetText(302) and
        ' stops.
        swDraw = TryCast(swModel, DrawingDoc)
        If swDraw Is Nothing Then
            MsgBox(GetText(302), MsgBoxStyle.OkOnly)
            Exit Sub
        End If

        swView = swDraw.GetFirstView()
        ' The first view returned by GetFirstView is the sheet itself, so the loop starts at the
        ' second.
        swView = swView.GetNextView()
        While Not swView Is Nothing
            ' Uses a VB Like pattern match; views whose orientation name matches GetText(322) are
            ' skipped.
            If Not (swView.GetOrientationName() Like GetText(322)) Then
                vOutline = swView.GetOutline()
                swMathUtil = swApp.GetMathUtility()
                swXform = swView.ModelToViewTransform
                vEdges = swView.GetVisibleEntities2(Nothing, swViewEntityType_e.swViewEntityType_Edge)
                ' Copies the variant array of visible edges into a zero-based Object array of the
                ' same upper bound.
                ReDim vEdgeArr(UBound(vEdges))
                nIndex = 0
                For Each vItem In vEdges
                    vEdge = vItem
                    swCurve = CallByName(vEdge, GetText(334), CallType.Get)
                    vEdgeArr(nIndex) = vEdge
                    nIndex = nIndex + 1
                Next

                ' Reset for each view so that extremes from one view never carry into the next.
                dMaxX = 0
                dMinX = 0
                dMaxY = 0
                dMinY = 0
                nMaxX = 0
                nMinX = 0
                nMaxY = 0
                nMinY = 0
                swMaxYEdge = Nothing
                swMinYEdge = Nothing
                swMaxXEdge = Nothing
                swMinXEdge = Nothing

                For i = 0 To UBound(vEdgeArr)
                    vEdge = vEdgeArr(i)
                    ' The two endpoint vertices come from members GetText(354) and GetText(386).
                    ' Both are mapped through ModelToViewTransform so that comparisons happen in
                    ' sheet space, like the outline.
                    swVertex = CallByName(vEdge, GetText(354), CallType.Get)
                    If Not swVertex Is Nothing Then
                        vPt1 = swVertex.GetPoint()
                        swMathPt = swMathUtil.CreatePoint(vPt1)
                        swMathPt = swMathPt.MultiplyTransform(swXform)
                        vPt1 = swMathPt.ArrayData
                        swVertex = CallByName(vEdge, GetText(386), CallType.Get)
                        vPt2 = swVertex.GetPoint()
                        swMathPt = swMathUtil.CreatePoint(vPt2)
                        swMathPt = swMathPt.MultiplyTransform(swXform)
                        vPt2 = swMathPt.ArrayData

                        ' An edge is vertical when both ends have equal x after InvokeMath with 6
                        ' digits, and horizontal when their y values match. An edge matching on x
                        ' only takes this first branch. The nMaxX/nMinX flags seed the extremes
                        ' from the first vertical edge, so a 0 start cannot bias them. Example:
                        ' edges at x=-0.05 and x=-0.02 give MaxX=-0.02 and MinX=-0.05.
                        If InvokeMath(vPt1(0), 6) = InvokeMath(vPt2(0), 6) Then
                            If nMaxX = 0 Then
                                nMaxX = 1
                                dMaxX = InvokeMath(vPt1(0), 6)
                                swMaxXEdge = vEdge
                            End If
                            If InvokeMath(vPt1(0), 6) > dMaxX Then
                                dMaxX = InvokeMath(vPt1(0), 6)
                                swMaxXEdge = vEdge
                            End If
                            If nMinX = 0 Then
                                nMinX = 1
                                dMinX = InvokeMath(vPt1(0), 6)
                                swMinXEdge = vEdge
                            End If
                            If InvokeMath(vPt1(0), 6) < dMinX Then
                                dMinX = InvokeMath(vPt1(0), 6)
                                swMinXEdge = vEdge
                            End If
                        ElseIf InvokeMath(vPt1(1), 6) = InvokeMath(vPt2(1), 6) Then
                            If nMaxY = 0 Then
                                nMaxY = 1
                                dMaxY = InvokeMath(vPt1(1), 6)
                                swMaxYEdge = vEdge
                            End If
                            If InvokeMath(vPt1(1), 6) > dMaxY Then
                                dMaxY = InvokeMath(vPt1(1), 6)
                                swMaxYEdge = vEdge
                            End If
                            If nMinY = 0 Then
                                nMinY = 1
                                dMinY = InvokeMath(vPt1(1), 6)
                                swMinYEdge = vEdge
                            End If
                            If InvokeMath(vPt1(1), 6) < dMinY Then
                                dMinY = InvokeMath(vPt1(1), 6)
                                swMinYEdge = vEdge
                            End If
                        End If
                    End If
                Next

                ' A missing pair aborts the whole sub, so views after this one get no dimensions.
                If swMaxYEdge Is Nothing Or swMinYEdge Is Nothing Then
                    MsgBox(GetText(428), MsgBoxStyle.OkOnly)
                    Exit Sub
                End If
                If swMaxXEdge Is Nothing Or swMinXEdge Is Nothing Then
                    MsgBox(GetText(444), MsgBoxStyle.OkOnly)
                    Exit Sub
                End If

                ' Passing False first replaces the selection and True then appends, so exactly the
                ' two edges are selected when the dimension is added.
                bRet = swView.SelectEntity(swMaxYEdge, False)
                bRet = swView.SelectEntity(swMinYEdge, True)
                ' vOutline is xmin, ymin, xmax, ymax. For an outline of (0.1, 0.2, 0.3, 0.4), the
                ' vertical dimension text goes at (0.1, 0.3), the left edge halfway up.
                swDispDim = swModel.AddVerticalDimension2(vOutline(0), (vOutline(1) + vOutline(3)) / 2, 0)
                ' Clearing here keeps the vertical pair out of the next selection.
                swModel.ClearSelection2(True)

                bRet = swView.SelectEntity(swMaxXEdge, False)
                bRet = swView.SelectEntity(swMinXEdge, True)
                ' With the same outline, the horizontal text goes at (0.2, 0.4), the middle of the
                ' top edge.
                swDispDim = swModel.AddHorizontalDimension2((vOutline(0) + vOutline(2)) / 2, vOutline(3), 0)
                swModel.ClearSelection2(True)
            End If
            swView = swView.GetNextView()
        End While
    End Sub

    ''' <summary>
    ''' Runs the vertex chain only when at least one visible component has 3 or more vertices. Flag
    ''' is never reset once set.
    ''' </summary>
    Public Sub DimBoundary(swApp As SldWorks, swDrawing As DrawingDoc, myview As View)
        Dim vVisibleCompArr As Object
        Dim vSWComponent As Object
        Dim i As Integer
        Dim Vertexdata() As Double
        Dim VertexObj() As Vertex
        Dim MathUtil As MathUtility
        Dim Flag As Boolean

        Flag = False
        vVisibleCompArr = myview.GetVisibleComponents()
        For i = LBound(vVisibleCompArr) To UBound(vVisibleCompArr)
            vSWComponent = vVisibleCompArr(i)
            ' One component with 3 or more vertices is enough to dimension the view.
            If myview.GetVisibleEntityCount2(vSWComponent, swViewEntityType_e.swViewEntityType_Vertex) >= 3 Then
                Flag = True
            End If
        Next

        If Flag Then
            MathUtil = swApp.GetMathUtility()
            ' Fills Vertexdata and VertexObj, maps the points in place into sheet space, then
            ' picks the extremes and dimensions them. The order matters because MarkPoint compares
            ' against sheet-space outline values.
            swGetvertex(swDrawing, myview, Vertexdata, VertexObj)
            swTransM_to_Dr(myview, Vertexdata, MathUtil)
            MarkPoint(Vertexdata, myview, swDrawing, VertexObj)
        End If
    End Sub

    ''' <summary>
    ''' Returns vertex positions as flat x,y,z triples in model space, with VertexObj holding the
    ''' matching vertex objects at the same index.
    ''' </summary>
    Public Sub swGetvertex(swDrawing As DrawingDoc, myview As View, ByRef vertexPt() As Double, ByRef VertexObj() As Vertex)
        Dim pcCnt As Long    'Number of components in view
        Dim sCount As Long    'vertex Counter in current component
        Dim sVcnt As Integer    'Number of vertices in component
        Dim i As Long
        Dim swComp As Component2
        Dim swCompArr As Object
        Dim swVertexArr As Object
        Dim vPoint As Object

        pcCnt = myview.GetVisibleComponentCount()
        swCompArr = myview.GetVisibleComponents()
        For i = LBound(swCompArr) To UBound(swCompArr)
            swComp = swCompArr(i)
            swVertexArr = myview.GetVisibleEntities2(swComp, swViewEntityType_e.swViewEntityType_Vertex)
            If Not IsNothing(swVertexArr) Then
                sVcnt = UBound(swVertexArr) + 1
                ' Both arrays are re-created for each component that has vertices, so after the
                ' loop they hold only the last such component. Example: 4 vertices give indices 0
                ' to 11, with vertex 2 at 6, 7 and 8.
                ReDim vertexPt(3 * sVcnt - 1)
                ReDim VertexObj(sVcnt)
                For sCount = 0 To sVcnt - 1
                    VertexObj(sCount) = swVertexArr(sCount)
                    ' A Nothing entry leaves its triple at 0.
                    If Not VertexObj(sCount) Is Nothing Then
                        vPoint = VertexObj(sCount).GetPoint()
                        vertexPt(3 * sCount) = vPoint(0)
                        vertexPt(3 * sCount + 1) = vPoint(1)
                        vertexPt(3 * sCount + 2) = vPoint(2)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces each model-space triple in Data with its sheet-space position under the view's
    ''' ModelToViewTransform.
    ''' </summary>
    Public Sub swTransM_to_Dr(myview As View, Data() As Double, swMathUtil As MathUtility)
        Dim swPt As MathPoint
        Dim swOutPt As MathPoint
        Dim swModelView As MathTransform
        Dim x_vec(2) As Double
        Dim i As Integer

        'Get the view transform
        swModelView = myview.ModelToViewTransform

        'Loop to find the new coordinates of each model point in the array and set the 
        'values back into Data
        For i = 0 To (UBound(Data) + 1) / 3 - 1
            ' The point count is (UBound+1)/3, so a 12-element array gives 4 points and i runs
            ' from 0 to 3.
            x_vec(0) = Data(3 * i)
            x_vec(1) = Data(3 * i + 1)
            x_vec(2) = Data(3 * i + 2)
            swPt = swMathUtil.CreatePoint(x_vec)
            swOutPt = swPt.MultiplyTransform(swModelView)

            Data(3 * i) = swOutPt.ArrayData(0)
            Data(3 * i + 1) = swOutPt.ArrayData(1)
            Data(3 * i + 2) = swOutPt.ArrayData(2)
        Next

    End Sub

    ''' <summary>
    ''' Finds the indexes of the topmost, bottommost, leftmost and rightmost points within a 1e-8
    ''' tolerance. It then selects their vertex objects in pairs and adds one dimension per pair.
    ''' </summary>
    Public Sub MarkPoint(Data() As Double, myview As View, swDrawing As DrawingDoc, VertexObj() As Vertex)
        Dim dTolerance As Double
        Dim swSelMgr As SelectionMgr
        Dim TopVertex() As Double
        Dim BottomVertex() As Double
        Dim LeftVertex() As Double
        Dim rightVertex() As Double
        Dim topIndex As Long
        Dim bottomIndex As Long
        Dim rightIndex As Long
        Dim leftIndex As Long
        Dim i As Integer
        Dim viewOutline As Object
        Dim valX As Double
        Dim valY As Double
        Dim bothpointX As Double
        Dim bothpointY As Double
        Dim blRetVal As Boolean
        Dim swDimension As Object
        Dim swFD As DisplayDimension

        dTolerance = 0.00000001
        swSelMgr = CallByName(swDrawing, GetText(460), CallType.Get)
        ReDim TopVertex(2)
        ReDim BottomVertex(2)
        ReDim LeftVertex(2)
        ReDim rightVertex(2)

        ' All four extremes are seeded from point 0, so with a single point every index stays 0.
        TopVertex(0) = Data(0)
        TopVertex(1) = Data(1)
        TopVertex(2) = Data(2)
        BottomVertex(0) = Data(0)
        BottomVertex(1) = Data(1)
        BottomVertex(2) = Data(2)
        LeftVertex(0) = Data(0)
        LeftVertex(1) = Data(1)
        LeftVertex(2) = Data(2)
        rightVertex(0) = Data(0)
        rightVertex(1) = Data(1)
        rightVertex(2) = Data(2)

        leftIndex = 0
        rightIndex = 0
        topIndex = 0
        bottomIndex = 0

        For i = 0 To (UBound(Data) + 1) / 3 - 1
            ' VB And binds tighter than Or. Top takes a strictly higher y, or on an equal y a
            ' smaller x. Example: seeds (0,1) then (-1,1) makes (-1,1) the top. Bottom uses the
            ' same tie-break on lowest y.
            If Data(3 * i + 1) - TopVertex(1) > dTolerance Or Math.Abs(Data(3 * i + 1) - TopVertex(1)) < dTolerance And TopVertex(0) - Data(3 * i) > dTolerance Then
                TopVertex(0) = Data(3 * i)
                TopVertex(1) = Data(3 * i + 1)
                TopVertex(2) = Data(3 * i + 2)
                topIndex = i
            End If
            If Data(3 * i + 1) - BottomVertex(1) < -dTolerance Or Math.Abs(Data(3 * i + 1) - BottomVertex(1)) < dTolerance And BottomVertex(0) - Data(3 * i) > dTolerance Then
                BottomVertex(0) = Data(3 * i)
                BottomVertex(1) = Data(3 * i + 1)
                BottomVertex(2) = Data(3 * i + 2)
                bottomIndex = i
            End If
            ' Left takes a smaller x, or on an equal x a larger y. Right takes a larger x, with
            ' the same larger-y tie-break.
            If Data(3 * i) - LeftVertex(0) < -dTolerance Or Math.Abs(Data(3 * i) - LeftVertex(0)) < dTolerance And LeftVertex(1) - Data(3 * i + 1) < -dTolerance Then
                LeftVertex(0) = Data(3 * i)
                LeftVertex(1) = Data(3 * i + 1)
                LeftVertex(2) = Data(3 * i + 2)
                leftIndex = i
            End If
            If Data(3 * i) - rightVertex(0) > dTolerance Or Math.Abs(Data(3 * i) - rightVertex(0)) < dTolerance And rightVertex(1) - Data(3 * i + 1) < -dTolerance Then
                rightVertex(0) = Data(3 * i)
                rightVertex(1) = Data(3 * i + 1)
                rightVertex(2) = Data(3 * i + 2)
                rightIndex = i
            End If
        Next

        ' Placement comes from the sheet-space outline: the middle of the top edge for the first
        ' dimension, and the middle of the left edge for the second.
        viewOutline = myview.GetOutline()
        valX = (viewOutline(2) + viewOutline(0)) / 2
        valY = viewOutline(3)
        bothpointX = viewOutline(0)
        bothpointY = (viewOutline(3) + viewOutline(1)) / 2

        ' Left and right vertices are passed through member GetText(496) with (True, Nothing).
        ' Member GetText(514) is then called at (valX, valY), and GetText(114) is called with True
        ' before the next pair.
        blRetVal = CallByName(VertexObj(leftIndex), GetText(496), CallType.Get, True, Nothing)
        blRetVal = CallByName(VertexObj(rightIndex), GetText(496), CallType.Get, True, Nothing)
        swDimension = CallByName(swDrawing, GetText(514), CallType.Get, valX, valY, 0)
        swFD = swDimension
        CallByName(swDrawing, GetText(114), CallType.Method, True)

        ' The top and bottom pair follows the same steps, but uses member GetText(564) placed at
        ' (bothpointX, bothpointY).
        blRetVal = CallByName(VertexObj(topIndex), GetText(496), CallType.Get, True, Nothing)
        blRetVal = CallByName(VertexObj(bottomIndex), GetText(496), CallType.Get, True, Nothing)
        swDimension = CallByName(swDrawing, GetText(564), CallType.Get, bothpointX, bothpointY, 0)
        swFD = swDimension
        CallByName(swDrawing, GetText(114), CallType.Method, True)
    End Sub

    Public Sub DimensionView(swApp As SldWorks)
        Dim myModelView As View
        Dim aRefModel As ModelDoc2
        Dim myComponents As Object
        Dim Comp As Object
        Dim i As Integer

        ' Dimension the current view of the drawing
        swModel = swApp.ActiveDoc
        ' An empty or non-drawing active document both produce the same message, GetText(610).
        If swModel Is Nothing Then
            swApp.SendMsgToUser(GetText(610))
            Exit Sub
        End If
        If Not (swModel.GetType() = swDocumentTypes_e.swDocDRAWING) Then
            swApp.SendMsgToUser(GetText(610))
            Exit Sub
        End If

        swDrawing = swModel
        myModelView = swDrawing.ActiveDrawingView
        If myModelView Is Nothing Then
            swApp.SendMsgToUser(GetText(626))
            Exit Sub
        End If
        ' Views without visible components are rejected before any vertex work is done.
        If myModelView.GetVisibleComponentCount() = 0 Then
            swApp.SendMsgToUser(GetText(644))
            Exit Sub
        End If

        aRefModel = myModelView.ReferencedDocument
        ' Only views whose referenced document is a part are dimensioned.
        If Not (aRefModel.GetType() = swDocumentTypes_e.swDocPART) Then
            swApp.SendMsgToUser(GetText(658))
            Exit Sub
        End If

        myComponents = myModelView.GetVisibleComponents()
        For i = LBound(myComponents) To UBound(myComponents)
            Comp = myComponents(i)
            ' Each component needs at least 2 vertices here, while DimBoundary acts only when some
            ' component has 3 or more. A view passing this check can therefore still get no
            ' dimensions.
            If myModelView.GetVisibleEntityCount2(Comp, swViewEntityType_e.swViewEntityType_Vertex) < 2 Then
                swApp.SendMsgToUser(GetText(678))
                Exit Sub
            End If
        Next

        ' Clearing before and after keeps leftover selections out of the dimension calls and keeps
        ' the chain's selections from lingering afterwards.
        swModel.ClearSelection2(True)
        DimBoundary(swApp, swDrawing, myModelView)
        swModel.ClearSelection2(True)
    End Sub

    ''' <summary>
    ''' Every type name, member name and message in this class comes from this integer lookup, so
    ''' changing an id changes which string is used.
    ''' </summary>
    Friend Shared Function GetText(id As Integer) As String
        Return CStr(Global.Resources.IntBoxer.GetValue(id))
    End Function

    ''' <summary>
    ''' Calls, through reflection, the public static System.Math member named by GetText(414) with
    ''' the value and the digit count. The result is an Object, so the comparisons that use it are
    ''' late-bound.
    ''' </summary>
    Private Shared Function InvokeMath(value As Object, digits As Integer) As Object
        Return GetType(Math).InvokeMember(GetText(414), BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing, New Object() {value, digits})
    End Function

End Class
End Namespace
