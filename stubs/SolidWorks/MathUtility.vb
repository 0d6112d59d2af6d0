' Stand-in for the CAD host's math objects: points, vectors and transforms, computed for real.
Namespace SolidWorks.Interop.sldworks
    Public Class MathUtility
        ''' <summary>The coordinates are copied, so the caller may reuse its array.</summary>
        Public Function CreatePoint(arrayData As Object) As MathPoint
            Return New MathPoint(CType(arrayData, Double()))
        End Function

        Public Function CreateVector(arrayData As Object) As MathVector
            Return New MathVector(CType(arrayData, Double()))
        End Function
    End Class

    Public Class MathPoint
        Public ReadOnly Property ArrayData As Double()

        Public Sub New(data As Double())
            ArrayData = {data(0), data(1), data(2)}
        End Sub

        Public Function MultiplyTransform(transform As MathTransform) As MathPoint
            Return New MathPoint(transform.Apply(ArrayData))
        End Function
    End Class

    Public Class MathVector
        Public ReadOnly Property ArrayData As Double()

        Public Sub New(data As Double())
            ArrayData = {data(0), data(1), data(2)}
        End Sub

        Public Function Dot(other As MathVector) As Double
            Return ArrayData(0) * other.ArrayData(0) + ArrayData(1) * other.ArrayData(1) + ArrayData(2) * other.ArrayData(2)
        End Function

        Public Function Normalise() As MathVector
            Dim length As Double = Math.Sqrt(Dot(Me))
            Return New MathVector({ArrayData(0) / length, ArrayData(1) / length, ArrayData(2) / length})
        End Function
    End Class

    ''' <summary>p' = Scale * (Rotation * p) + Translation, with Rotation given row by row.</summary>
    Public Class MathTransform
        Private ReadOnly rotation As Double()
        Private ReadOnly translation As Double()
        Private ReadOnly scale As Double

        ''' <summary>
        ''' This stub builds a transform directly from rotation, translation and scale, whereas
        ''' SolidWorks makes transforms through MathUtility.CreateTransform from a 16-value array.
        ''' </summary>
        Public Sub New(rotation As Double(), translation As Double(), scale As Double)
            Me.rotation = rotation
            Me.translation = translation
            Me.scale = scale
        End Sub

        ''' <summary>This transform followed by a turn of angle radians about the z axis through its translation.</summary>
        Friend Function Turned(angle As Double) As MathTransform
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            Dim turnedRotation(8) As Double
            For column As Integer = 0 To 2
                turnedRotation(column) = c * rotation(column) - s * rotation(3 + column)
                turnedRotation(3 + column) = s * rotation(column) + c * rotation(3 + column)
                turnedRotation(6 + column) = rotation(6 + column)
            Next
            Return New MathTransform(turnedRotation, translation, scale)
        End Function

        Friend Function Apply(p As Double()) As Double()
            Dim result(2) As Double
            For row As Integer = 0 To 2
                result(row) = scale * (rotation(3 * row) * p(0) + rotation(3 * row + 1) * p(1) + rotation(3 * row + 2) * p(2)) + translation(row)
            Next
            Return result
        End Function
    End Class
End Namespace
