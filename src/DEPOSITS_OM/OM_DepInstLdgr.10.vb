' Handles the confirm, draft, reject and fetch requests for a record whose header sits in the
' DEP_tInstLdgrHdr table, exchanging XML with the client. FnAsgnXMLToStrVar must run first: it
' parses the request and fills the shared class fields (IDs, dates, strOperation, strUniqueID)
' that every other method reads. strUniqueID is the key under which objTxn holds the connection
' and transaction, so each database method opens, uses and closes the connection through that same
' key. Most methods return a three-element string array where element 0 is "-1" on success and "0"
' on failure, and element 1 carries the response XML built from dsDep and the accumulated
' StrErrMsg.
Imports System.Xml
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region " Data Members, Collections and Managers "

#End Region

#Region "Change Billing Account "


    ''' <summary>
    ''' Parses strXML into DS and Coln, stamps the control row's TxnSrc as "M" and writes the
    ''' re-serialized XML back through the ByRef strXML, so the caller continues with the stamped
    ''' version. It then copies the environment values and the first header row's keys into class
    ''' fields. Every other method in the class depends on these fields, so this must be called
    ''' before them. Any missing table or row throws and is rethrown unchanged.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Try

            DS = New DataSet
            dsHdrDet = New DataSet

            Call objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)

            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrID")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evDateTime")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyID")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
            End With

            strTName = DS.Tables("DEP_tInstLdgrHdr").TableName

            ' The same menu, user and log time always give the same key, and objTxn uses this key
            ' to find the connection that each later call opens.
            strUniqueID = strMnuId & strUserID & strLogDt

            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0)("BOXML")

            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"

            ' The screen value joins the header keys with "|" in the order given by strScrKeyVal;
            ' for example, OprID "7", BrID "001", PrdID "SB" and AcctID "123" give "7|001|SB|123|"
            ' followed by the business date. FnSetDraft stores a new draft under this value.
            strScrMnVal = DS.Tables(strTName).Rows(0)("OprID") + "|" + DS.Tables(strTName).Rows(0)("BrID") + "|" + DS.Tables(strTName).Rows(0)("PrdID") + "|" + DS.Tables(strTName).Rows(0)("AcctID") + "|" + strBusnDt

            intInsGrp = DS.Tables(strTName).Rows(0)("InsGrpID")
            stroprID = DS.Tables(strTName).Rows(0)("OprID")
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' Account key without the operation ID or the date; for the example above it is
            ' "001|SB|123".
            strMnVal = DS.Tables(strTName).Rows(0)("BrID") + "|" + DS.Tables(strTName).Rows(0)("PrdID") + "|" + DS.Tables(strTName).Rows(0)("AcctID")

        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Routes a confirmed request by strOperation: "NC" or "GC" insert, "MC" update, "A" approve
    ''' and "R" reject. For any other operation the returned array keeps its three elements as
    ''' Nothing.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim strDBrID, strIFSC, strBnkNM, strBrNm, strAcctId As String
            Dim strMnuId As String
            Dim SuccessArr() As String = New String(2) {}
            Dim ErrorArr(2) As String
            Dim RtnArr(2) As String

            Dim str As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
            Dim ds As New DataSet


            Dim strXmlMessage As String
            'Get necessary control values
            RtnArr(0) = "-1"

            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' RtnArr(0) is seeded with "-1" just above, so the operation dispatch is the branch
            ' taken.
            If (RtnArr(0) <> "0") Then
                If (strOperation = "NC" Or strOperation = "GC") Then

                    SuccessArr = FnInsertTransDet(XMLStr, AllowOverride)
                    ' For menu DM410, a successful insert is followed by an update of the bank
                    ' name, branch name and IFSC from the request header. This opens its own
                    ' connection under strUniqueID and reparses XMLStr into a local dataset, so it
                    ' does not disturb dsDep.
                    If strMnuId = "DM410" Then
                        If SuccessArr(0) = "-1" Then
                            strConn = objBConfg.GetCnStr
                            objTxn.FuncCreateConnection(strUniqueID, strConn)
                            Call objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, XMLSchema)
                            strBnkNM = ds.Tables("DEP_tInstLdgrHdr").Rows(0)("BankName")
                            strBrNm = ds.Tables("DEP_tInstLdgrHdr").Rows(0)("BranchName")
                            strIFSC = ds.Tables("DEP_tInstLdgrHdr").Rows(0)("IFSC")
                            strAcctId = ds.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")

                            ' The result of this update is kept in ErrorArr and does not change
                            ' SuccessArr, so the caller still sees the insert's result.
                            ErrorArr = objDal.FunUpdIfsc(strUniqueID, strIFSC, strAcctId, strBnkNM, strBrNm)
                        End If
                    End If
                ElseIf strOperation = "MC" Then

                    SuccessArr = FnUpdateTransDet(XMLStr, AllowOverride)


                ElseIf strOperation = "A" Then

                    SuccessArr = FnApproveTransDet(XMLStr, AllowOverride)

                ElseIf strOperation = "R" Then
                    SuccessArr = FnReject(XMLStr, AllowOverride)
                End If
            Else
                SuccessArr(0) = "0"
                SuccessArr(1) = XMLStr

            End If

            FnConfirm = SuccessArr

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the current screen data as a draft inside a serializable transaction. An empty
    ''' HDU_PK_ID creates a new draft keyed by strScrMnVal, and any other value updates the existing
    ''' draft with that ID. A draft result of "0" rolls back and adds message P026; any other result
    ''' commits and adds P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim RtnArr(2) As String
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            ' strTxnFlg records that a transaction is open. It is reset to "N" right after each
            ' commit or rollback, so the Catch block rolls back only a transaction that is still
            ' pending.
            strTxnFlg = "Y"

            With objDraft
                If dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                    RtnArr = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                Else
                    RtnArr = .FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                End If
            End With
            If RtnArr(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"), "")
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
            End If

            ' Element 1 of the draft result is replaced by the response XML, so the caller
            ' receives the screen data and messages, not the draft call's own payload.
            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            FnSetDraft = RtnArr
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            ' Runs on both success and failure, so the connection opened under strUniqueID is
            ' released even when the exception is rethrown.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Rejects the transaction in three chained steps inside one serializable transaction: the
    ''' approval layer rejects it, the DAL rejects the ledger rows, and a history row is written.
    ''' Each step runs only if the one before returned "-1". The whole chain is committed together
    ''' with message P004 or rolled back together with Err006.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim RtnArr(2) As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            strTxnFlg = "Y"

            ' FnRtnXMLForApprvl builds its XML from stroprID, strOprBrID, intInsGrp and strBusnDt,
            ' so these fields must already be set by FnAsgnXMLToStrVar.
            RtnArr = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl)
            If RtnArr(0) = "-1" Then
                RtnArr = objDal.Func_DEP_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If RtnArr(0) = "-1" Then
                    RtnArr = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                End If
            End If
            If RtnArr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
            End If
            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            FnReject = RtnArr
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

#End Region

#Region " Select Function "


    ''' <summary>
    ''' Reparses the request into dsDep and routes by operation: "V", "M" and "H" read the live
    ''' record, while "G" (draft) and "U" (unauthorised record) read the pending copy. Any other
    ''' operation returns an empty array.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()

        Try

            Dim RtnArr(2) As String

            Call objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Select Case strOperation

                Case "V", "M", "H"
                    RtnArr = FnFetchForEdit()

                Case "G", "U"
                    RtnArr = FnFetchForHDU(strXML)

            End Select

            ' Record status is requested for every operation except draft fetch. For "V", "M" and
            ' "H", FnFetchForEdit has already made this call once, so it runs a second time for
            ' those operations.
            If strOperation <> "G" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)
            End If

            FnSelect = RtnArr

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads a pending record into dsDep. For "U" it reads the unauthorised record and its approval
    ''' entry identified by strPKID, then fills in the keys, the header count, the customer ID and
    ''' the detail XML. For "G" it reads the stored draft and copies its tags into the header. It
    ''' adds V017 when the final status is not "-1".
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()

        Try

            Dim RtnArr(2) As String
            Dim clsArr(2) As String

            Dim strAmountCols As String
            Dim strCusID, strHoldValue As String

            Dim strQntMsg As String
            Dim intHdrCnt As Integer
            Dim strAllBrchs As String

            Dim UnAuthDS, ds, QntDs As DataSet
            Dim strUnAuthXML As String

            dsApproval = New DataSet
            ' dsDep is rebuilt from strXml here, so any values FnSelect set on it earlier are
            ' discarded.
            dsDep = New DataSet

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Select Case strOperation

                Case "U"

                    RtnArr = objDal.Func_DEP_sSelUNAuthorisedRec(strUniqueID, strPKID)

                    If RtnArr(0) = "-1" Then

                        dsApproval = objTdll.FnXMLToDS(RtnArr(1), "")

                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then
                                ' The header takes its InsGrpID and OprID from the first
                                ' unauthorised row. They are then read again from the approval
                                ' entry below, and those values drive the remaining lookups.
                                dsDep.Tables(strTName).Rows(0)("InsGrpID") = .Tables(0).Rows(0)("InsGrpID")
                                dsDep.Tables(strTName).Rows(0)("OprID") = .Tables(0).Rows(0)("OprID")
                            End If
                        End With

                        With objApprval
                            RtnArr = .FnGETUnAuthTXN(strUniqueID, strPKID)
                        End With

                        If RtnArr(0) = "-1" Then
                            dsApproval = New DataSet
                            dsApproval = objTdll.FnXMLToDS(RtnArr(1), "")

                            With dsApproval

                                If .Tables(0).Rows.Count <> 0 Then
                                    strOprBrID = strOprBrID
                                    stroprID = .Tables(0).Rows(0)("OprtnID")
                                    intInsGrp = .Tables(0).Rows(0)("InsGrpID")
                                    ' strBusnDt is reformatted as dd-MM-yyyy before the header
                                    ' count query, so the query and every later use of this field
                                    ' see that form.
                                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")

                                    RtnArr = objDal.Func_DEP_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)


                                    ' When no count is returned, intHdrCnt keeps its default of 0
                                    ' and that value is written to HdrCnt.
                                    If RtnArr(1) <> "" Then
                                        intHdrCnt = CInt(RtnArr(1))
                                    End If

                                    Dim rs As New DataSet
                                    Dim strSetDT As String

                                    ' The key records are looked up with the business date stored
                                    ' on the approval entry, not with the reformatted request
                                    ' date.
                                    strSetDT = dsApproval.Tables(0).Rows(0)("BusnDt")
                                    RtnArr = objDal.FnGetKeyRecs(strUniqueID, stroprID, strOprBrID, intInsGrp, strSetDT)
                                    If RtnArr(0) = "-1" Then
                                        rs = objTdll.FnXMLToDS(RtnArr(1), "")
                                        dsDep.Tables(strTName).Rows(0)("BrID") = rs.Tables(0).Rows(0)("BrId")
                                        dsDep.Tables(strTName).Rows(0)("PrdID") = rs.Tables(0).Rows(0)("PrdID")
                                        dsDep.Tables(strTName).Rows(0)("AcctID") = rs.Tables(0).Rows(0)("AcctID")
                                        dsDep.Tables(strTName).Rows(0)("CyID") = strCyID
                                        dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = intHdrCnt
                                        strAllBrchs = FnGetTxnDetForEdit()

                                        ' The customer ID is filled only for screens whose control
                                        ' table carries a CusID column. A lookup that returns no
                                        ' tables leaves an empty string, while a lookup that fails
                                        ' entirely leaves the field as it was.
                                        If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") Then
                                            clsArr = objDal.FnGetCusID(strUniqueID, dsDep.Tables(strTName).Rows(0)("BrID"), dsDep.Tables(strTName).Rows(0)("PrdID"), dsDep.Tables(strTName).Rows(0)("AcctID"))
                                            If clsArr(0) = "-1" Then
                                                dsCus = objTdll.FnXMLToDS(clsArr(1), "")
                                                If dsCus.Tables.Count > 0 Then
                                                    dsDep.Tables("TBLCONTROL").Rows(0)("CusID") = dsCus.Tables(0).Rows(0)("CusID")
                                                Else
                                                    dsDep.Tables("TBLCONTROL").Rows(0)("CusID") = ""
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' A failed key-record lookup, or a return of "0", "2" or "3" from
                                    ' FnGetTxnDetForEdit, means no detail XML, so the fetch is reported as failed.
                                    If RtnArr(0) = "-1" AndAlso strAllBrchs <> "0" AndAlso strAllBrchs <> "2" AndAlso strAllBrchs <> "3" Then
                                        dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strAllBrchs
                                        RtnArr(0) = "-1"
                                    Else
                                        RtnArr(0) = "0"
                                    End If
                                End If
                            End With
                        End If
                    End If

                Case "G"
                    RtnArr = objDraft.FnGetDraft(strUniqueID, strPKID)
                    ' Drafts come back entity-escaped. Single escapes are replaced first, then
                    ' double escapes, so "&lt;BOXML&gt;" becomes "<BOXML>" and "&amp;lt;" becomes
                    ' "<" before the tags are parsed.
                    RtnArr(1) = RtnArr(1).Replace("&lt;", Convert.ToString("<"))
                    RtnArr(1) = RtnArr(1).Replace("&gt;", Convert.ToString(">"))
                    RtnArr(1) = RtnArr(1).Replace("&amp;gt;", Convert.ToString(">"))
                    RtnArr(1) = RtnArr(1).Replace("&amp;lt;", Convert.ToString("<"))
                    ' GetTagValue returns the first matching element in document order, so the
                    ' draft's header values are taken from the first occurrence of each tag.
                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(RtnArr(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(RtnArr(1), "HdrCnt")
                    dsDep.Tables(strTName).Rows(0)("OprID") = GetTagValue(RtnArr(1), "OprID")
                    dsDep.Tables(strTName).Rows(0)("BrID") = GetTagValue(RtnArr(1), "BrID")
                    dsDep.Tables(strTName).Rows(0)("DBrID") = GetTagValue(RtnArr(1), "DBrID")
                    dsDep.Tables(strTName).Rows(0)("PrdID") = GetTagValue(RtnArr(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0)("AcctID") = GetTagValue(RtnArr(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0)("DAcctID") = GetTagValue(RtnArr(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0)("InsGrpID") = GetTagValue(RtnArr(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0)("CyID") = strCyID
                    dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") Then
                        dsDep.Tables("TBLCONTROL").Rows(0)("CusID") = GetTagValue(RtnArr(1), "CusID")
                    End If
            End Select

            If RtnArr(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"), "")
            End If

            ' The operation is echoed into the control row so the response tells the client which
            ' mode the data was loaded for.
            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            FnFetchForHDU = RtnArr

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads the live record for view ("V"), modify ("M") or "H". FnGetTxnDetForEdit returns either
    ''' a status code or the detail XML. Code "2" adds V038, "0" adds V002 with the InsGrpID caption
    ''' inserted into the message text, "3" adds P019, and each of these sets the status to "0". Any
    ''' other return value is treated as detail XML and placed into BOXML with status "-1".
    ''' </summary>
    Private Function FnFetchForEdit() As String()

        Try

            Dim intHdrCnt As Integer
            Dim RtnArr(2) As String
            Dim strAllBrchs As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then

                strAllBrchs = FnGetTxnDetForEdit()
                If strAllBrchs = "2" Then
                    RtnArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")

                ElseIf strAllBrchs = "0" Then
                    RtnArr(0) = "0"

                    Dim strCapt As String
                    strCapt = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strCapt, "")
                ElseIf strAllBrchs = "3" Then
                    RtnArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                Else

                    ' The header count query runs before strBusnDt is reformatted, so it receives
                    ' the date as it stood. The approval XML built later for the status call
                    ' carries the dd-MM-yyyy form.
                    RtnArr = objDal.Func_DEP_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt)
                    If RtnArr(1) <> "" Then
                        intHdrCnt = CInt(RtnArr(1))
                    End If
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID") = stroprID
                    dsDep.Tables("TBLCONTROL").Rows(0)("HdrCnt") = intHdrCnt
                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")

                    ' In this branch strAllBrchs is detail XML rather than a code, so the checks
                    ' below end with RtnArr(0) set to "-1".
                    dsDep.Tables("TBLCONTROL").Rows(0)("BOXML") = strAllBrchs

                    If strAllBrchs = "0" Then
                        RtnArr(0) = "0"
                    ElseIf strAllBrchs = "2" Then
                        RtnArr(0) = "-1"
                    Else
                        RtnArr(0) = "-1"
                    End If
                End If
            End If

            dsDep.Tables("TBLCONTROL").Rows(0)("Oprtn") = strOperation
            objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)

            RtnArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            FnFetchForEdit = RtnArr
        Catch
            Throw
        End Try

    End Function

#End Region

#Region " Helper Functions "

    ''' <summary>
    ''' Builds the one-row XML that the approval and record-status calls use to identify this
    ''' transaction. The row holds the screen (taken from strMnuId), operation, branch, group,
    ''' business date and creator, with TxnSrc fixed to "DEPOSITS" and blank settlement and UI map
    ''' IDs. The result depends entirely on the shared fields, so different field values give
    ''' different approval keys.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String

        Try
            Dim strEnqXML As String
            Dim ScrCol, OpCol, SetCol, BrCol, UIMCol As DataColumnCollection
            Dim drEnqRow As DataRow
            Dim RtnArr(2) As String

            dsApproval = New DataSet

            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                ScrCol = .Tables(0).Columns
                ' The auto-named first table is renamed to HeaderDetail, so the serialized row
                ' elements carry that name.
                .Tables(0).TableName = "HeaderDetail"

            End With

            With ScrCol
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                ' InsGrpID is the only typed numeric column, so a non-integer intInsGrp fails when
                ' it is assigned below rather than being stored as text.
                .Add("InsGrpID", Type.GetType("System.Int32"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With

            drEnqRow = dsApproval.Tables(0).NewRow()

            dsApproval.Tables(0).Rows.Add(drEnqRow)
            ' The dataset name is set a second time here, and "NewDataSet" is the name in effect
            ' when the dataset is serialized.
            dsApproval.DataSetName = "NewDataSet"

            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId
                .Item("OprtnID") = stroprID
                .Item("SetlmntID") = ""
                .Item("BrID") = strOprBrID
                .Item("UIMapID") = ""
                .Item("InsGrpID") = intInsGrp
                .Item("BusnDt") = strBusnDt
                .Item("TxnSrc") = "DEPOSITS"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUserID

            End With

            strEnqXML = objTdll.FnDSToXML(dsApproval)
            FnRtnXMLForApprvl = strEnqXML

        Catch
            Throw
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Returns the InnerXml of the first element named TagName anywhere in Str, or "" when the tag
    ''' is absent. Because InnerXml keeps child markup, a tag that holds nested XML, such as BOXML,
    ''' comes back as that markup intact; for example,
    ''' "&lt;R&gt;&lt;BrID&gt;001&lt;/BrID&gt;&lt;/R&gt;" with "BrID" gives "001". Malformed XML
    ''' raises an XmlException, which propagates to the caller.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim xmlDoc As New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the draft text are not
            ' fetched while it is parsed.
            xmlDoc.XmlResolver = Nothing

            xmlDoc.LoadXml(Str)
            Dim nodelist As XmlNodeList = xmlDoc.GetElementsByTagName(TagName)
            If nodelist.Count > 0 Then
                GetTagValue = nodelist(0).InnerXml
            Else
                GetTagValue = ""
            End If

        Catch
            Throw

        End Try


    End Function
End Class
End Namespace
