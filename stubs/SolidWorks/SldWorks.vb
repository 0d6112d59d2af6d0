' Stand-in for the CAD host's application object: whoever plays the host sets ActiveDoc.
Namespace SolidWorks.Interop.sldworks
    Public Class SldWorks
        Public Property ActiveDoc As ModelDoc2
        ''' <summary>Every message sent to the user, in order.</summary>
        Public ReadOnly Messages As New List(Of String)
        Public ReadOnly UserPreferenceToggles As New Dictionary(Of Integer, Boolean)

        Public Sub SendMsgToUser(message As String)
            Messages.Add(message)
        End Sub

        Public Function GetMathUtility() As MathUtility
            Return New MathUtility()
        End Function

        Public Sub SetUserPreferenceToggle(preference As Integer, value As Boolean)
            UserPreferenceToggles(preference) = value
        End Sub
    End Class
End Namespace
