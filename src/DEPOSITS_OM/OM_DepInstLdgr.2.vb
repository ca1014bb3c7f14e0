' Handles screen events for the deposit installment ledger and resolves its parent screen.
' FnCallFrmUIEvent loads the posted XML into dsDep. When the account ID control fires with a
' value, it checks the account against its operation type, fills descriptive and control fields,
' and returns the updated XML with any messages. FnGetParentDetls reads the same dsDep header row,
' so dsDep must already be loaded. It builds the parent key, loads the parent's unauthorised
' record, retargets its control row and runs branch validation on it. Throughout, "-1" in the
' first array element is treated as success.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region "Fetch Parent Screens Details "
    ''' <summary>
    ''' Returns the status array from the last step reached. When the menu is not flagged as a
    ''' child, it only fills the parent key fields and reports "-1" without any lookup.
    ''' </summary>
    Private Function FnGetParentDetls() As String()
        Dim DtChildDtls As New DataTable
        Dim XmlParent, strData(2) As String
        Dim DSSecMnl As DataSet
        Dim strParentDtls(2) As String

        Try
            ' A second element of "Y" marks strMnuId as a child screen; any other value takes the
            ' Else branch.
            strData = objDalTxn.Fn_Lon_sChkChild(strUniqueID, strMnuId)
            If strData(1) = "Y" Then

                StrPrntBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                StrPrntPrdId = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
                StrPrntAcctID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
                ' Key format example: BrID 001, PrdID 10 and AcctID 55 give "001|10|55". The same
                ' string is the lookup key for the unauthorised record and is written into the
                ' parent's ScrMVal.
                strPrntScrMVal = StrPrntBrID & "|" & StrPrntPrdId & "|" & StrPrntAcctID
                strParentDtls = objDalTxn.Fn_SAM_sGetParentMnuID(strUniqueID, StrPrntPrdId)


                If strParentDtls(0) = "-1" Then

                    ' The parent menu ID is kept in both fields; the fetch and validation below
                    ' use strParentMnuId.
                    strParentMnuId = strParentDtls(1)
                    ParentMnuId = strParentDtls(1)


                    strParentDtls = objApprval.FnFetchFrmUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)
                    If strParentDtls(0) = "-1" Then

                        DSSecMnl = New DataSet
                        ' The fetched payload wraps one XML document inside another. The first
                        ' cell of the first row holds the parent screen XML, so it is parsed
                        ' twice.
                        DSSecMnl = objTdll.FnXMLToDS(strParentDtls(1), "")
                        XmlParent = DSSecMnl.Tables(0).Rows(0).Item(0)
                        DSSecMnl = objTdll.FnXMLToDS(XmlParent, "")
                        ' Points the control row at the parent menu and key and blanks the nominee
                        ' grid XML, so the parent screen is what gets validated.
                        DSSecMnl.Tables("TBLCONTROL").Rows(0).Item("MnuID") = strParentMnuId
                        DSSecMnl.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strPrntScrMVal
                        DSSecMnl.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") = ""

                        ' GetXml escapes markup stored inside cell values. The replacements turn
                        ' single- and double-escaped angle brackets and double-escaped quotes back
                        ' into characters, so embedded XML reaches FnBrValidation as markup.
                        XmlParent = DSSecMnl.GetXml
                        XmlParent = XmlParent.Replace("&amp;quot;", """")
                        XmlParent = XmlParent.Replace("&lt;", "<")
                        XmlParent = XmlParent.Replace("&gt;", ">")
                        XmlParent = XmlParent.Replace("&amp;gt;", ">")
                        ParentXML = XmlParent.Replace("&amp;lt;", "<")
                        ' The branch validation result becomes the returned array.
                        strParentDtls = objBRVld.FnBrValidation(strParentMnuId, ParentXML, strOperation, strUniqueID, strLang, False, "", "", "", "", "")
                    End If
                End If

            Else
                StrPrntBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                StrPrntPrdId = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
                StrPrntAcctID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
                strPrntScrMVal = StrPrntBrID & "|" & StrPrntPrdId & "|" & StrPrntAcctID
                ' Non-child screens report success with only the key fields set.
                strParentDtls(0) = "-1"
            End If
            Return strParentDtls
        Catch Ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Element 0 of the result is "-1" when the account checks pass and "0" when a validation
    ''' message was added. On both normal return paths, element 1 holds dsDep serialised together
    ''' with StrErrMsg.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strAppr(2), strAppr1(2), strAppr2(2) As String
            Dim DSInstLdgr As DataSet
            DSInstLdgr = New DataSet
            ' Fresh datasets on each call keep nothing from an earlier event. strAppr(0) starts at
            ' "-1", so events that skip the lookups report success.
            dsCus = New DataSet
            dsDep = New DataSet
            strAppr(0) = "-1"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            strAcctID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
            strBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
            strPrdID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
            ' Only a non-empty account ID on TXTAcctID triggers database work. Other events just
            ' run FnTaskGroup with False and echo the XML back.
            If CtrlID = "TXTAcctID" And strAcctID <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                If strMnuId = "DM401_ABB" Or strMnuId = "DM410_ABB" Then
                    ' ABB menus reject an account whose branch equals the operator's branch. The
                    ' connection is closed before this early return because the common close
                    ' further down is skipped.
                    If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") = dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID") Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", "Same Branch ID does not allow for ABB", "")
                        strAppr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        strAppr(0) = "0"
                        objTxn.FuncCloseConnection(strUniqueID)
                        Return strAppr
                    End If
                End If

                ' The operation type picks the validator. The three closure variants, compared
                ' case-insensitively, use the closure status check; every other type uses the
                ' general deposit status check.
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"))
                If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                    strAppr = objDALCom.Fn_SAM_sValdnAcctStatus_Clsr(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt"), strMnuId, strOprBrID)

                Else
                    strAppr = objDal.Fn_Dep_sValdAcctStat(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                End If
                ' On failure, element 1 holds XML error rows instead, which the Else branch turns
                ' into messages.
                If strAppr(0) = "-1" Then
                    ' CusID is filled only when the control row has that column. An empty lookup
                    ' result clears it, and a failed lookup leaves it unchanged.
                    If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") Then
                        strAppr2 = objDal.FnGetCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                        If strAppr2(0) = "-1" Then
                            dsCus = objTdll.FnXMLToDS(strAppr2(1), "")
                            If dsCus.Tables.Count > 0 Then
                                dsDep.Tables("TBLCONTROL").Rows(0)("CusID") = dsCus.Tables(0).Rows(0)("CusID")
                            Else
                                dsDep.Tables("TBLCONTROL").Rows(0)("CusID") = ""
                            End If
                        End If
                    End If
                    strAppr1 = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                    If strAppr1(0) = "-1" Then
                        DSInstLdgr = objTdll.FnXMLToDS(strAppr1(1), "")
                        If DSInstLdgr.Tables.Count > 0 Then
                            ' Branch and account display names come from the description lookup.
                            ' HasLien is copied only for the closure operation types.
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DBrID") = DSInstLdgr.Tables(0).Rows(0)("BrName")
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DAcctID") = DSInstLdgr.Tables(0).Rows(0)("AccountName")
                            If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                                dsDep.Tables("TBLCONTROL").Rows(0)("HasLien") = DSInstLdgr.Tables(0).Rows(0)("HasLien")
                            End If
                        End If
                    End If
                    If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then
                        Dim arrStrMsg() As String
                        Dim colDtls As DataColumnCollection
                        Dim DSDDCReq_Dtls As DataSet
                        Dim drDDCReqCtrl As DataRow

                        arrStrMsg = New String(2) {}

                        DSDDCReq_Dtls = New DataSet

                        arrStrMsg = objDal.Fn_SAM_sSelIsDDCReq(strUniqueID, strPrdID)

                        If arrStrMsg(0) = "-1" Then
                            ' Remove needs TBLOMTASK to already be in dsDep. Dropping and
                            ' re-adding it leaves a table with one row whose task columns start
                            ' null before FnTaskGroup runs.
                            dsDep.Tables.Remove("TBLOMTASK")
                            dsDep.Tables.Add("TBLOMTASK")
                            drDDCReqCtrl = dsDep.Tables("TBLOMTASK").NewRow
                            dsDep.Tables("TBLOMTASK").Rows.Add(drDDCReqCtrl)
                            colDtls = dsDep.Tables("TBLOMTASK").Columns
                            With colDtls
                                .Add("CTLID", Type.GetType("System.String"))
                                .Add("ENABLE", Type.GetType("System.String"))
                                .Add("VISIBLE", Type.GetType("System.String"))
                                .Add("READONLY", Type.GetType("System.String"))
                                .Add("ROWHIDE", Type.GetType("System.String"))
                                .Add("CLEARCTL", Type.GetType("System.String"))
                                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                            End With

                            DSDDCReq_Dtls = objTdll.FnXMLToDS(arrStrMsg(1), "")
                            ' IsDDCReq "Y" and any other value select two opposite flag sets for
                            ' TXTDDCID.
                            If DSDDCReq_Dtls.Tables(0).Rows(0)("IsDDCReq") = "Y" Then
                                Me.FnTaskGroup(dsDep, "TXTDDCID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            Else
                                Me.FnTaskGroup(dsDep, "TXTDDCID", "n"c, "n"c, "n"c, "y"c, "y"c, Nothing, True)
                            End If
                        End If
                    End If
                    ' For opening and receipts, element 1 of a successful check carries a deposit
                    ' amount. An empty value hides the amount field and a non-empty one shows it.
                    ' Key fields are hidden in both cases, and the value is copied into DepAmt.
                    If UCase(strOprtnType) = "OPENING" Or UCase(strOprtnType) = "RECEIPTS" Then
                        If strAppr(1) = "" Then
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideDepAmt|HideKeyFlds")
                        Else
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ShowDepAmt|HideKeyFlds")
                        End If
                        dsDep.Tables("TBLCONTROL").Rows(0)("DepAmt") = strAppr(1)
                    End If
                    ' Any code from FnFetchAppropDet other than "-1" is used as the resource key
                    ' for the message and turns the result into "0".
                    strAppr(0) = FnFetchAppropDet()
                    If strAppr(0) <> "-1" Then
                        Me.FnTaskGroup(dsDep, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y"c, "TXTAcctID", True)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strAppr(0), "VALIDATION", objTdll.FNReadResource(strAppr(0), strLang, "MSG"), "")
                        strAppr(0) = "0"
                    Else
                        Me.FnTaskGroup(dsDep, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID", True)
                    End If
                Else
                    strAppr(0) = "0"
                    Me.FnTaskGroup(dsDep, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, "Y"c, "TXTAcctID", False)
                    DsVald = New DataSet
                    DsVald = objTdll.FnXMLToDS(strAppr(1), "")
                    ' Each error row yields a message from its ERRORNO and CTRL with its VALUE
                    ' appended, and every row is added to StrErrMsg.
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        Dim strMsg As String
                        strMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "DEP_tInstLdgrHdr", ScrXmlCaption)
                        strMsg = strMsg + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strMsg, "")
                    Next
                End If
                objTxn.FuncCloseConnection(strUniqueID)
            Else
                Me.FnTaskGroup(dsDep, "TXTAcctID", Nothing, Nothing, Nothing, Nothing, Nothing, "TXTAcctID", False)
            End If
            strAppr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strAppr
        Catch ex As Exception
            ' The connection is closed on any exception before rethrowing, so the caller still
            ' sees the original error.
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try
    End Function
End Class
End Namespace
