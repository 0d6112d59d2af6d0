' Public fields shared program-wide, with no initial values or logic of their own.
Namespace drtemp
Partial Public Module PermissionRight
    ''' <summary>
    ''' Until assigned, the strings stay Nothing, the Boolean False and the Integer zero.
    ''' </summary>
    Public copyRight As String
    Public DevicePath As String
    Public bProtectKeydog As Boolean
    Public ProtectionKey As String

    Public Version As String
    Public copyRightAgency As Integer
End Module
End Namespace
