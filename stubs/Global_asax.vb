' Stand-in for the web host's application class (Global_asax), which is not part of this product:
' MachineName is this machine's name.
Namespace THEMEPROCBS
Public Class Global_asax

    Public Shared ReadOnly Property MachineName() As String
        Get
            Return Environment.MachineName
        End Get
    End Property

End Class
End Namespace
