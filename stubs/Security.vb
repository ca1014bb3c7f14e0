' Stand-in for the Windows sign-in service (ClsSecurity: logon and impersonation of a service
' account), which is not part of this product: nothing impersonates, so files are written as the
' user the program runs as.
Namespace THEMEPROCBS.SAM
Public Class ClsSecurity

    Public Function IsImpersonation(ByVal UserName As String) As Boolean
        Return False
    End Function

    Public Function Logon(ByVal MachineName As String) As Boolean
        Return True
    End Function

    Public Sub Logoff()
    End Sub

End Class
End Namespace
