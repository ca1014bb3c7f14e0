Namespace THEMEPROCBS
''' <summary>
''' Applies a renewal as approved at once: a change saved on a menu without a checker.
''' </summary>
Public Class clsAutoRenewal

    ''' <summary>
    ''' Writes the renewal of the XML (stamped approved) as DAL_RenewalDetails.FnAutoRenewalApp does:
    ''' its earlier version into history, and an old account still open closed into it. (0) status,
    ''' (1) the XML's messages, (2) "Y" (approved).
    ''' </summary>
    Public Function FnAutoRenewal(ByVal UnqID As String, ByVal XMLStr As String, ByVal Approve As String, ByVal InTxn As Boolean) As String()
        Dim RetArr() As String = New DEPOSITS_DAL.DAL_RenewalDetails().FnAutoRenewalApp(UnqID, XMLStr, Approve, InTxn)
        RetArr(2) = "Y"
        Return RetArr
    End Function

End Class
End Namespace
