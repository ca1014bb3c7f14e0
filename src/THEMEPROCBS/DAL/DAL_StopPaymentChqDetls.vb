Namespace THEMEPROCBS.BRS_DAL
''' <summary>
''' Stop-payment requests of an account (SAM_tIssueChqDetls, InstrKind "S"; see ChqInstr).
''' </summary>
Public Class DAL_StopPaymentChqDetls

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' One ChqInstr built with kind "S" serves every method below, so each call reaches it as a
    ''' stop-payment request; the class keeps no other state of its own.
    ''' </summary>
    Private objInstr As New ChqInstr("S")

    ''' <summary>
    ''' Only UnqID and the XML are passed on, and the array ChqInstr returns goes back to the caller
    ''' as it is.
    ''' </summary>
    Public Function FnStopPaymentChq_Ins(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Return objInstr.FnIns(UnqID, XMLStr)
    End Function

    Public Function FnStopPaymentChq_UPD(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Return objInstr.FnUpd(UnqID, XMLStr)
    End Function

    ''' <summary>
    ''' Selecting a request and reading its record status both name it by the same four parts: BrId,
    ''' PrId, AcctId and InstruId.
    ''' </summary>
    Public Function FnSELChqDetl(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String()
        Return objInstr.FnSel(UnqID, BrId, PrId, AcctId, InstruId)
    End Function

    Public Function FNStopChqRecdStatus(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String()
        Return objInstr.FnRecdStatus(UnqID, BrId, PrId, AcctId, InstruId)
    End Function

    ''' <summary>
    ''' The Approve and SendToEdit checks share FnFlagChk and differ only in the column name passed
    ''' ahead of the four key parts.
    ''' </summary>
    Public Function FnAcctEntApprvdChk(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String
        Return objInstr.FnFlagChk(UnqID, "Approve", BrId, PrId, AcctId, InstruId)
    End Function

    Public Function FnAcctEntSendToEditChk(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String
        Return objInstr.FnFlagChk(UnqID, "SendToEdit", BrId, PrId, AcctId, InstruId)
    End Function

    ''' <summary>
    ''' Named only by the history branch of the screen, which never reaches it: nothing found.
    ''' </summary>
    Public Function Func_BRS_sBRSRecdStat(ByVal UnqID As String, ByVal BrID As String, ByVal BRDID As String) As String()
        ' Keeps the shape of the other results without any database call: (0) "0" for nothing
        ' found, (1) the shared EmptyMsg block, (2) Nothing.
        Return {"0", THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.EmptyMsg, Nothing}
    End Function

End Class
End Namespace
