Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS
''' <summary>
''' Rules of deposit account opening. The key and record checks return "-1" with the request
''' unchanged, or "0" with the whole reply (V002 not found, V710 taken, V711 required); the id
''' checks of the screen's events return "-1" or "0" with a message block.
''' </summary>
Public Class BL_FDAcctCreation

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    Private objXMLMsg As New TTXMLMessage.clsXMLMessage
    Private objStr As New TTDeveloper.StrManip

    ''' <summary>
    ''' A new key: the branch and the approved product exist, and an AcctID entered is free.
    ''' </summary>
    Public Function FnKeyvaldtn1(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        ' The checks run in order (branch, approved product, then AcctID) and the ElseIf chain
        ' stops at the first failure, so a request gets at most one message from this method.
        If DAComCon.FnScalar(UnqID, "SELECT 1 FROM SAM_tBranchMst WHERE BrID = @br", "@br", Mst("BrID")) Is Nothing Then
            strMsg = FnMsg(strMsg, "V002", "BrID")
        ElseIf DAComCon.FnScalar(UnqID, "SELECT 1 FROM SAM_tProductMst WHERE PrdID = @prd AND Approve = 'Y'", "@prd", Mst("PrdID")) Is Nothing Then
            strMsg = FnMsg(strMsg, "V002", "PrdID")
        ElseIf Mst.Table.Columns.Contains("AcctID") AndAlso Mst("AcctID").ToString() <> "" AndAlso FnExists(UnqID, Mst) Then
            strMsg = FnMsg(strMsg, "V710", "AcctID")
        End If
        ' FnResult decides pass or refusal from the message text alone, so the messages appended
        ' above are the only signal of failure.
        Return FnResult(ColnEntVar, ds, strMsg, XMLStr)
    End Function

    ''' <summary>
    ''' An existing key: the account is stored or waits in the approval queue. A new account (evOprtnTag
    ''' N, whose key FnKeyvaldtn1 checked) passes.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        ' Only a new account (evOprtnTag N) skips the lookup below. Any other tag must find the
        ' key, stored or pending.
        Dim blnNew As Boolean = New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N"
        ' A key is refused only when it is neither in DEP_tDepAcctMst nor queued in FRW_tUnAuth.
        ' The queue is searched by BrID, PrdID and AcctID joined with "|", so branch 01, product
        ' FD1, account 123 is looked up as "01|FD1|123".
        If Not blnNew AndAlso Not FnExists(UnqID, Mst) AndAlso DAComCon.FnScalar(UnqID, "SELECT 1 FROM FRW_tUnAuth WHERE ScrMVal = @key",
                                                             "@key", Mst("BrID") & "|" & Mst("PrdID") & "|" & Mst("AcctID")) Is Nothing Then
            strMsg = FnMsg(strMsg, "V002", "AcctID")
        End If
        Return FnResult(ColnEntVar, ds, strMsg, XMLStr)
    End Function

    ''' <summary>
    ''' The record: account branch, customer and holding type given; FD a deposit amount and a
    ''' period, RD an installment and months.
    ''' </summary>
    Public Function FnRecordValidation(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Mst As DataRow = ds.Tables("DEP_tDepAcctMst").Rows(0)
        ' The screen's group sets the extra required fields. When no group row exists, CStr gives
        ' "", so neither the FD nor the RD fields are added.
        Dim strGroup As Object = DAComCon.FnScalar(UnqID, "SELECT GroupID FROM SAM_tScrGroup WHERE ScrID = @scr", "@scr",
                                                   New THEMEPROCBSGEN.clsTHEMEPROCBSGEN().FnRtnEntColValue(ColnEntVar, "evScrId"))
        Dim Required As New List(Of String) From {"AcctBrID", "CusID", "AccType"}
        If CStr(strGroup) = "FD" Then Required.Add("DepAmt")
        If CStr(strGroup) = "RD" Then Required.AddRange({"InstallAmt", "PerdMnth"})
        For Each strCol As String In Required
            ' AndAlso binds tighter than OrElse, so the value-above-zero test applies only to the
            ' amount columns and PerdMnth. DepAmt "0" fails, but CusID "0" passes. Each failing
            ' column adds its own V711, so several messages can stack.
            If Not Mst.Table.Columns.Contains(strCol) OrElse Mst(strCol).ToString().Trim() = "" OrElse
               (strCol.EndsWith("Amt") OrElse strCol = "PerdMnth") AndAlso Val(Mst(strCol).ToString()) <= 0 Then strMsg = FnMsg(strMsg, "V711", strCol)
        Next
        ' An FD needs either months or days above zero. PerdMnth 0 with PerdDays 90 passes, while
        ' 0 and 0 gives V711 on PerdMnth.
        If CStr(strGroup) = "FD" AndAlso Val(Mst("PerdMnth").ToString()) <= 0 AndAlso Val(Mst("PerdDays").ToString()) <= 0 Then strMsg = FnMsg(strMsg, "V711", "PerdMnth")
        Return FnResult(ColnEntVar, ds, strMsg, XMLStr)
    End Function

    Public Function FnCusIDValdn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        ' The customer entered as CusID must be active at the branch given in AcctBrID.
        Return FnIDValdn(UnqID, XMLStr, "DEP_tDepAcctMst", "AcctBrID", "CusID")
    End Function

    Public Function FnGuardIDValdn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        ' The guardian is checked the same way, using the guardian link table's branch and id
        ' columns.
        Return FnIDValdn(UnqID, XMLStr, "DEP_tAcctGuardLnk", "GuardBrID", "GuardID_DEP_tAcctGuardLnk")
    End Function

    ''' <summary>
    ''' The nominee id names a stored nominee.
    ''' </summary>
    Public Function FnNomineeIDValdn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim NominID As Object = ds.Tables("DEP_tApplntNomneeDetl").Rows(0)("NominID")
        ' The nominee is matched on NominID alone, with no branch or account in the lookup.
        Dim blnOK As Boolean = DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tApplntNomneeDetl WHERE NominID = @nom", "@nom", NominID) IsNot Nothing
        Return FnIDResult(blnOK, "DEP_tApplntNomneeDetl", "NominID")
    End Function

    ''' <summary>
    ''' The customer of IDCol in Table exists at the branch of BrCol and is active.
    ''' </summary>
    Private Function FnIDValdn(ByVal UnqID As String, ByVal XMLStr As String, ByVal strTable As String, ByVal BrCol As String, ByVal IDCol As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables(strTable).Rows(0)
        ' Only a customer row with Status 'A' at that branch counts as found.
        Dim blnOK As Boolean = DAComCon.FnScalar(UnqID, "SELECT 1 FROM CUS_tCusMst WHERE CusID = @cus AND BrID = @br AND Status = 'A'",
                                                 "@cus", Row(IDCol), "@br", Row(BrCol)) IsNot Nothing
        Return FnIDResult(blnOK, strTable, IDCol)
    End Function

    ''' <summary>
    ''' On a pass, (1) is an empty message block. On a refusal, (1) holds only the new V002 message,
    ''' not the screen XML returned by the key and record checks.
    ''' </summary>
    Private Function FnIDResult(ByVal blnOK As Boolean, ByVal strTable As String, ByVal strCol As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(blnOK, "-1", "0")
        RetArr(1) = If(blnOK, TTXMLMessage.clsXMLMessage.EmptyMsg, FnMsg("", "V002", strCol, strTable))
        Return RetArr
    End Function

    Private Function FnExists(ByVal UnqID As String, ByVal Mst As DataRow) As Boolean
        Return DAComCon.FnScalar(UnqID, "SELECT 1 FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct",
                                 "@br", Mst("BrID"), "@prd", Mst("PrdID"), "@acct", Mst("AcctID")) IsNot Nothing
    End Function

    ''' <summary>
    ''' The message text is always read for en-US, whatever the user's language. The field's caption
    ''' is then filled into the text's placeholder.
    ''' </summary>
    Private Function FnMsg(ByVal strMsg As String, ByVal MsgID As String, ByVal strCol As String, Optional ByVal strTable As String = "DEP_tDepAcctMst") As String
        Dim strText As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTable, strCol),
                                                                          objStr.FNReadResource(MsgID, "en-US", "MSG"))
        Return objXMLMsg.FuncAppendMessage(strMsg, MsgID, "VALIDATION", strText)
    End Function

    Private Function FnResult(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strMsg As String, ByVal XMLStr As String) As String()
        Dim RetArr(2) As String
        ' Any message whose id begins with V refuses the request, including one that the parse
        ' above put into strMsg. On a pass, the request XML is returned unchanged.
        Dim blnOK As Boolean = Not strMsg.Contains("<MSGID>V")
        RetArr(0) = If(blnOK, "-1", "0")
        RetArr(1) = If(blnOK, XMLStr, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strMsg))
        Return RetArr
    End Function

End Class
End Namespace
