Namespace THEMEPROCBS.BRS_DAL
''' <summary>
''' Issued cheques of an account (SAM_tIssueChqDetls, InstrKind "I"; see ChqInstr).
''' </summary>
Public Class DAL_IssuePaymentChqDetls

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' Every method delegates to this one instance, and "I" fixes InstrKind so that only
    ''' issued-cheque rows are read or written.
    ''' </summary>
    Private objInstr As New ChqInstr("I")

    ''' <summary>
    ''' The cheque-leaf amount of the product (SAM_tProductMst.ChqLeafAmt); "" when none is set.
    ''' </summary>
    Public Function Fn_DEP_GETCHQAMT(ByVal UnqID As String, ByVal PrId As String) As String
        Dim Amt As Object = DAComCon.FnScalar(UnqID, "SELECT ChqLeafAmt FROM SAM_tProductMst WHERE PrdID = @id", "@id", PrId)
        ' When no product row matches, FnScalar gives Nothing, which is returned as "".
        Return If(Amt Is Nothing, "", CStr(Amt))
    End Function

    Public Function FnIssuePaymentChq_Ins(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' The screen XML passes through unchanged, and ChqInstr inserts the cheque rows from it.
        Return objInstr.FnIns(UnqID, XMLStr)
    End Function

    Public Function FnIssuePaymentChq_UPD(ByVal UnqID As String, ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' As with the insert, ChqInstr applies the XML's cheque rows.
        Return objInstr.FnUpd(UnqID, XMLStr)
    End Function

    Public Function FnSELChqDetl(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String()
        ' BrId, PrId, AcctId and InstruId identify one cheque row, passed in this order to every
        ' ChqInstr call.
        Return objInstr.FnSel(UnqID, BrId, PrId, AcctId, InstruId)
    End Function

    Public Function FNIssueChqRecdStatus(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String()
        Return objInstr.FnRecdStatus(UnqID, BrId, PrId, AcctId, InstruId)
    End Function

    Public Function FnAcctEntApprvdChk(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String
        ' The column name decides which flag ChqInstr tests, so this check and the SendToEdit
        ' check share one query path.
        Return objInstr.FnFlagChk(UnqID, "Approve", BrId, PrId, AcctId, InstruId)
    End Function

    Public Function FnAcctEntSendToEditChk(ByVal UnqID As String, ByVal BrId As String, ByVal PrId As String, ByVal AcctId As String, ByVal InstruId As String) As String
        Return objInstr.FnFlagChk(UnqID, "SendToEdit", BrId, PrId, AcctId, InstruId)
    End Function

    ''' <summary>
    ''' Named only by the history branch of the screen, which never reaches it: nothing found.
    ''' </summary>
    Public Function Func_BRS_sBRSRecdStat(ByVal UnqID As String, ByVal BrID As String, ByVal BRDID As String) As String()
        ' The reply is fixed: "0" with the empty message block and no data.
        Return {"0", THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.EmptyMsg, Nothing}
    End Function

End Class
End Namespace
