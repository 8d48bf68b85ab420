' Stand-in for Windows pipe access control (System.IO.Pipes.PipeSecurity and PipeAccessRule), compiled
' into the service logic off Windows only. Its rules name Windows accounts that this system does not
' have, and Mono's pipe server takes no access control: the rules are not applied, and the pipe keeps
' this system's default access.
Public Class PipeSecurity

    Public Sub AddAccessRule(ByVal Rule As PipeAccessRule)
    End Sub

    ''' <summary>
    ''' The pipe server is handed no access control.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal Security As PipeSecurity) As System.IO.Pipes.PipeSecurity
        Return Nothing
    End Operator

End Class

Public Class PipeAccessRule

    Public Sub New(ByVal Identity As String, ByVal Rights As System.IO.Pipes.PipeAccessRights, ByVal Type As System.Security.AccessControl.AccessControlType)
    End Sub

End Class
