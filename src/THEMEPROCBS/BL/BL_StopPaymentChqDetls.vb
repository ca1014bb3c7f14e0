Namespace THEMEPROCBS.BRS_BL
''' <summary>
''' Rules of the stop-payment screen: the key check of the issue screen (ChqKeyCheck). Whether
''' the cheques may be stopped is checked when the request is written (DAL, V800).
''' </summary>
Public Class BL_StopPaymentChqDetls

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Public Function FnKeyFiledValdtion(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return ChqKeyCheck.FnKeyValdtn(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption)
    End Function

End Class
End Namespace
