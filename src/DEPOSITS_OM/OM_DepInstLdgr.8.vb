' Saves and approves deposit instalment ledger entries inside one database connection and
' transaction keyed by strUniqueID. FnUpdateTransDet parses the screen XML into dsDep and checks
' the DDC number, approval state, business rules and rule validation. It then rewrites the
' business rows in BOXML and posts them through ObjILP, recording unauthorized or history rows as
' the results allow. FnApproveTransDet checks the parent and approval state, approves through
' objApprval, posts the approved ledger and moves it to history. Both share class state such as
' strBsnsXML, strTxnFlg, intInsGrp and StrErrMsg, commit only when slot 0 is "-1", and close the
' connection in Finally.
Imports Microsoft.VisualBasic.DateAndTime
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBS.BRValidation
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace DEPOSITS_OM

Partial Public Class OM_DepInstLdgr

    '------ strUniqueID will hold the userid plus the session id of that user

#Region "Update End Of Day"

#Region "Update Transaction’s Detail"
    ''' <summary>
    ''' To Insert/Update the Data
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim strErrLst As String()
        Dim _RetFldLst As String()
        Dim _IDHTbInfo As String()
        Dim _AcctInfo() As String
        Dim j As Integer

        Dim strPurpose As String
        Dim _InsGlRes() As String
        Dim strAuthFlg As String = "N"
        Try

            ' DsVald is reset so validation rows left by an earlier call on this instance are not
            ' reused.
            DsVald = New DataSet
            Dim dsAc As New DataSet
            ' These arrays are sized to hold indexes 0 to 2, or 0 to 4 for _InsGlRes, but most are
            ' replaced wholesale by the arrays that callees return.
            ReDim _AcctInfo(2)
            ReDim _RetFldLst(2)
            ReDim _InsGlRes(4)
            ReDim strErrLst(2)
            ReDim _IDHTbInfo(2)

            strConn = objBConfg.GetCnStr()
            ' Every later DAL, approval and ledger call passes the same strUniqueID, so they all
            ' run on this connection and on the transaction begun below.
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            ' dsDep is the working copy of the screen data, and it is serialized back with
            ' FuncSetXMLString to form the returned XML.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Dim strXMLTemp(2) As String

            ' For operation "MC", a nonempty DDCID is checked through FunDDCNoChk unless strPrdID
            ' is one of the listed values. A "0" result returns V002 with code "0" before any
            ' transaction is begun, and Finally still closes the connection.
            If strOperation = "MC" Then
                If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") = True Then
                    Dim DDCNo As String
                    DDCNo = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("DDCID")
                    strBrID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                    If DDCNo <> "" Then
                        If Not strPrdID = "102" And Not strPrdID = "203" And Not strPrdID = "204" And Not strPrdID = "205" And Not strPrdID = "206" And Not strPrdID = "207" And Not strPrdID = "208" And Not strPrdID = "209" And Not strPrdID = "210" And Not strPrdID = "211" And Not strPrdID = "212" And Not strPrdID = "213" Then
                            strXMLTemp = objDal.FunDDCNoChk(strUniqueID, strBrID, DDCNo)

                            If strXMLTemp(0) = "0" Then
                                Dim Xpath As String = "DEP_tInstLdgrHdr"
                                Dim Xele As String = "DDCID"
                                Dim fldCaptn As String = clsXMLMessage.FnReadCaption(ScrXmlCaption, Xpath, Xele)
                                Dim strmsgParam As String = objTdll.FNReadResource("V002", strLang, "MSG")
                                Dim strMsgVal As String = clsXMLMessage.FnAssgnMsgParam(fldCaptn, strmsgParam)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgVal, "")
                                _RetFldLst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                                _RetFldLst(0) = "0"

                                Return _RetFldLst

                            End If
                        End If

                    End If

                End If
            End If

            ' With empty business XML nothing is validated or posted; slot 0 then matches neither
            ' "-1" nor "0", so the final Else rolls back.
            If strBsnsXML <> "" Then
                ' A "0" from the approval check sets strAppTag to "Y", which later decides whether
                ' the posted group is copied to history.
                _RetFldLst = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If _RetFldLst(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If

                ' Business validation is skipped for "MC"; forcing "-1" lets that path continue to
                ' rule validation.
                If strOperation <> "MC" Then
                    _AcctInfo = objDALCom.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                Else
                    _AcctInfo(0) = "-1"
                End If

                If _AcctInfo(0) = "-1" Then
                    Dim strXMLBR As String
                    ' Escaped angle brackets are restored, and the text is wrapped in a MAINTAG
                    ' root so FnBrValidation receives a single rooted XML document.
                    strXMLBR = strXML.Replace("&lt;", "<")
                    strXMLBR = strXMLBR.Replace("&gt;", ">")
                    strXMLBR = strXMLBR.Replace("&amp;gt;", ">")
                    strXMLBR = strXMLBR.Replace("&amp;lt;", "<")
                    strXMLBR = "<MAINTAG>" & strXMLBR & "</MAINTAG>"
                    _AcctInfo = objBRVld.FnBrValidation(strMnuId, strXMLBR, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID, "", "")

                    ' A "0" from rule validation is a failure. Its message replaces StrErrMsg, a
                    ' zero InsGrpID is set to 1, and the call returns early; no transaction has
                    ' been begun at this point.
                    If _AcctInfo(0) = "0" Then
                        StrErrMsg = _AcctInfo(1)

                        If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                            dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                        End If

                        _AcctInfo(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUniqueID)
                        objTxn.FuncCloseConnection(strUniqueID)

                        Return _AcctInfo

                    End If

                    Dim dsTemp As New DataSet
                    dsTemp = objTdll.FnXMLToDS(strBsnsXML, "")

                    ' Each "Auto" row takes AutoCr from the row after it and is marked "I". For
                    ' example, if row 0 is "Auto" and row 1 has AutoCr 500, row 0 ends with AutoCr
                    ' 500 and status "I".
                    For j = 0 To dsTemp.Tables(0).Rows.Count - 1
                        If dsTemp.Tables(0).Rows(j)("Purpose") = "Auto" Then
                            dsTemp.Tables(0).Rows(j)("AutoCr") = dsTemp.Tables(0).Rows(j + 1)("AutoCr")
                            dsTemp.Tables(0).Rows(j)("GrdRecStatus") = "I"
                        End If
                    Next

                    ' The transaction is begun only after every validation has passed. strTxnFlg
                    ' "Y" tells the Catch block that a rollback is needed.
                    objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.Serializable)

                    strTxnFlg = "Y"

                    ' The Purpose of the first row. "Auto" switches to the delete-and-reinsert path.
                    strPurpose = dsTemp.Tables(0).Rows(0)("Purpose")

                    If strPurpose = "Auto" Then

                        ' The first row's InsGrpSlNo looks up the account in IDH. On "-1", row 0's
                        ' TxnProduct and TxnACNo are overwritten, and then the group's existing
                        ' entries are deleted so they can be inserted again.
                        _IDHTbInfo = objBnkSys.FnSAM_sGetAcctFrmIDH(strUniqueID, strOprBrID, intInsGrp, strBusnDt, dsTemp.Tables(0).Rows(0)("InsGrpSlNo"))

                        If _IDHTbInfo(0) = "-1" Then
                            dsAc = objTdll.FnXMLToDS(_IDHTbInfo(1), "")

                            dsTemp.Tables(0).Rows(0)("TxnProduct") = dsAc.Tables(0).Rows(0)("TxnPrdID")
                            dsTemp.Tables(0).Rows(0)("TxnACNo") = dsAc.Tables(0).Rows(0)("TxnAcctNo")

                        End If

                        ' This result replaces _AcctInfo, so on the "Auto" path the
                        ' unauthorized-table gate below depends on the delete rather than on
                        ' validation.
                        _AcctInfo = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "DEP", "N")


                    End If

                    ' The rewritten rows go back into TBLCONTROL.BOXML, and strXML is rebuilt from
                    ' dsDep so that ObjILP posts the modified rows, not the caller's original XML.
                    strBsnsXML = objTdll.FnDSToXML(dsTemp)

                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML

                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    ' Rows are inserted when they came from IDH or were just deleted on the "Auto"
                    ' path; otherwise the existing entries are updated.
                    If (strIDHFetch = "Y") Or (strPurpose = "Auto") Then
                        _InsGlRes = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)
                    Else
                        _InsGlRes = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)
                    End If

                    ' On "-1" the ledger call returns the group number in slot 1 and its message
                    ' in slot 4, and intInsGrp keeps that group for the history copy.
                    If _InsGlRes(0) = "-1" Then
                        StrErrMsg = _InsGlRes(4)
                        intInsGrp = CInt(_InsGlRes(1))
                        _RetFldLst(0) = "-1"

                        ' When _AcctInfo is not "0", the unauthorized record is updated. If that
                        ' also is not "0", the history copy and the IDH unauthorized insert
                        ' follow; otherwise the result falls back to "0" and the transaction rolls
                        ' back with E001.
                        If _AcctInfo(0) <> "0" Then
                            _AcctInfo = objDal.FnUpdateUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If

                        If _AcctInfo(0) <> "0" Then

                            ' Added condition to insert data from unauth table to DEP_IDH table

                            If strAppTag = "Y" Then
                                _RetFldLst = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

                            End If

                            ' The unauthorized insert runs only for IDH-fetched data and only when
                            ' slot 0 is still "-1". When strAppTag is "N", slot 0 keeps the "-1"
                            ' set above.
                            If strIDHFetch = "Y" And _RetFldLst(0) = "-1" Then _RetFldLst = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        Else
                            _RetFldLst(0) = "0"
                        End If
                    ElseIf _InsGlRes(0) = "0" And _InsGlRes(1) = "0" Then
                        _RetFldLst(0) = "0"
                    ElseIf _InsGlRes(0) = "0" Then
                        StrErrMsg = _InsGlRes(1)
                        strAuthFlg = "Y"
                        _RetFldLst(0) = _InsGlRes(0)
                    End If

                Else
                    ' Failed business validation: each error row becomes a message built from its
                    ' ERRORNO and CTRL caption, followed by its VALUE. strAuthFlg "Y" then sends
                    ' the result to the silent rollback branch.
                    DsVald = objTdll.FnXMLToDS(_AcctInfo(1), "")

                    Dim strMsg As String
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti)("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti)("CTRL"), "Dep_tInstLdgrHdr", ScrXmlCaption)
                        strMsg = strMsg + " " + DsVald.Tables(0).Rows(inti)("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti)("ERRORNO"), "VALIDATION", strMsg, "")
                    Next

                    strErrLst(0) = "0"
                    _RetFldLst(0) = "0"
                    strErrLst(1) = StrErrMsg
                    strAuthFlg = "Y"
                End If
            End If

            ' "-1" commits and adds P001; "0" without strAuthFlg rolls back and adds E001; any
            ' other outcome rolls back without adding a message.
            If _RetFldLst(0) = "-1" Then

                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")

            ElseIf _RetFldLst(0) = "0" And strAuthFlg = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)

                strTxnFlg = "N"

                ' A zero InsGrpID is returned as 1, the same as on every failure path in this
                ' class.
                If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")

            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If

            _RetFldLst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return _RetFldLst
        Catch ex As Exception
            ' The rollback happens only while a transaction is open. The exception is rethrown,
            ' and Finally closes the connection in every case.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#Region "Approve Transaction’s Detail"
    ''' <summary>
    ''' To Approve the Record
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Dim dsTmp, dsTemp As New DataSet
        Dim blnShowMode As Boolean = True
        Dim _RetFldLst(2) As String
        Dim _InsGlRes(4) As String
        Try
            DsVald = New DataSet
            ' strMsgID is cleared so that only a message chosen during this call is appended at
            ' the end.
            strMsgID = ""
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            ' Unlike the update path, the transaction is begun before any check, so every refusal
            ' below ends in a rollback.
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.Serializable)

            strTxnFlg = "Y"

            ' The parent details must return "-1" to continue. Otherwise their slot 1 becomes the
            ' error message and the code becomes "0".
            _RetFldLst = FnGetParentDetls()

            If _RetFldLst(0) = "-1" Then

                ' Here the approval check must return "-1" to go on, whereas FnUpdateTransDet
                ' treats a "0" from the same call as its approved tag.
                _RetFldLst = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())

                'Below if is extra validation for apprval as in Queue only Apprval button is appearing and for approval
                'approver has to check the records.

                If _RetFldLst(0) = "-1" Then


                    ' Approval codes: "1" posts the ledger. "2" gives P014, "3" P007, "4" V040 and
                    ' "5" P008: refusals, rolled back below.
                    _RetFldLst = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl())

                    If _RetFldLst(0) = "1" Then

                        Dim dsBR As New DataSet

                        dsBR = objTdll.FnXMLToDS(strBsnsXML, "")

                        ' The same AutoCr copy as in FnUpdateTransDet, from the following row, but
                        ' the GrdRecStatus is not changed.
                        For i As Integer = 0 To dsBR.Tables(0).Rows.Count - 1
                            If dsBR.Tables(0).Rows(i)("Purpose") = "Auto" Then
                                dsBR.Tables(0).Rows(i)("AutoCr") = dsBR.Tables(0).Rows(i + 1)("AutoCr")
                            End If
                        Next
                        strBsnsXML = objTdll.FnDSToXML(dsBR)

                        dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strBsnsXML
                        strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

                        If _RetFldLst(0) <> "0" Then
                            ObjILP.ScrXmlCaption = ScrCaptnSchema
                            ' On "-1" the approved group is copied to history, and only if that
                            ' copy succeeds is the unauthorized record deleted.
                            _InsGlRes = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "DEP", "", AllowOverride, 0)

                            If _InsGlRes(0) = "-1" Then
                                intInsGrp = CInt(_InsGlRes(1))
                                _RetFldLst = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                                If _RetFldLst(0) = "-1" Then _RetFldLst = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl())
                            End If

                        End If

                        ' Failures from the ledger call override the history and unauthorized
                        ' results. A message in slot 1 is kept, and both cases end as "0".
                        If _InsGlRes(0) = "0" And _InsGlRes(1) = "0" Then
                            _RetFldLst(0) = "0"
                            strMsgID = ""
                        ElseIf _InsGlRes(0) = "0" Then
                            StrErrMsg = _InsGlRes(1)
                            _RetFldLst(0) = _InsGlRes(0)

                        End If

                        ' Any code other than "0" counts as success: P003 is reported, and the
                        ' code is set to "-1" so the transaction commits.
                        If _RetFldLst(0) <> "0" Then
                            strMsgs = ""
                            ' A nonzero slot 2 from the ledger is shown to the user. Menus
                            ' DM401_ABB and DM410_ABB get it as plain prefixed text; other menus
                            ' get it through the P042 resource.
                            If _InsGlRes(2) <> "0" Then

                                If strMnuId = "DM401_ABB" Or strMnuId = "DM410_ABB" Then
                                    strMsgs = "ABB. No :" & _InsGlRes(2).ToString
                                Else
                                    strMsgs = clsXMLMessage.FnAssgnMsgParam(_InsGlRes(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                                End If

                            End If

                            strMsgID = "P003"
                            _RetFldLst(0) = "-1"

                            ' For screen DS130 with a parent menu id set, the parent record is
                            ' also removed from the unauthorized table.
                            If strScrID = "DS130" And Not _ParentMnuId = "" Then
                                FnDelParentFrmUnAuth()
                            End If

                        End If



                        ''changes based on expiry 
                    ElseIf _RetFldLst(0) = "2" Then
                        ' Code "2" is reported as P014 and set to "0". Codes "3" to "5" keep their
                        ' values, which are not "-1", so they also roll back.
                        strMsgID = "P014"
                        _RetFldLst(0) = "0"

                    ElseIf _RetFldLst(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf _RetFldLst(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf _RetFldLst(0) = "5" Then
                        strMsgID = "P008"
                    End If
                End If
            Else
                StrErrMsg = _RetFldLst(1)
                _RetFldLst(0) = "0"
            End If

            ' Only "-1" is committed. Any other code answers "0" and rolls back, after a zero
            ' InsGrpID is reset to 1.
            If _RetFldLst(0) = "-1" Then
                _RetFldLst(0) = "-1"
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else

                _RetFldLst(0) = "0"
                strTxnFlg = "N"
                If dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID") = 1
                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            ' The chosen message is appended with its resource text. strMsgs, filled on the
            ' success path, is appended as a second P042 entry.
            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
            End If
            ' Slot 1 carries the screen XML with all appended messages, and slot 0 is either "-1"
            ' or "0".
            _RetFldLst(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            Return _RetFldLst

        Catch ex As Exception
            ' The rollback happens only while the transaction is still marked open. The exception
            ' is rethrown, and Finally closes the connection.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
#End Region

#End Region

End Class

End Namespace
