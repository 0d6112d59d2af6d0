Namespace Resources
    ''' <summary>
    ''' The table behind the code's hidden strings. Their text is not decoded here: GetValue hands
    ''' back the id it is given, boxed.
    ''' </summary>
    Friend Class IntBoxer
        Friend Shared Function GetValue(id As Integer) As Object
            Return id
        End Function
    End Class
End Namespace
