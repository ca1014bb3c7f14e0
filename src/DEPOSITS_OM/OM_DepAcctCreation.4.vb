' Saves an account from a screen XML message in one database transaction, either creating it (NC,
' GC) or changing it (MC). The message is parsed into dsOM, and dsOld keeps the untouched copy.
' For groups other than SB and NOSB the maturity amount is computed through objIRC.FnCalcMatAmt;
' the account is then written through objDAL, its interest parameters through objparam and its
' addresses through objAdds. Two datasets travel side by side: dsAuth carries approval stamps and
' no nominee addresses and goes to the tables, while dsOM keeps the screen form and is queued or
' returned. objUnAuth.FnChkApprv chooses between approving at once through FnTxnApproval and
' leaving the record for a checker through FnSetUnAuthorize, and only a final status of "-1"
' commits.
Imports OM_DEPOSITS.DAL_DEPOSITS
Imports OM_DEPOSITS.BL_DEPOSITS
Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports THEMEPROCBS.FRW.TTDSManipulation.clsDSManipulation
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
Imports OM_Reports.OMReports
Imports DAL_LOANS.ClsDALOSFactory
Imports OM_DEPOSITS.DEPOSITS_OM.OM_DepAcctCreation

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

#Region "FnInsUpdDepMst"
    ''' <summary>
    ''' Returns a string array whose element 0 is "-1" when the transaction was committed and "0"
    ''' otherwise, and whose element 1 is the message XML from FuncSetXMLString. After the
    ''' transaction starts, a failure returns dsOld and a success returns dsOM, which by then holds
    ''' the generated IDs, the maturity amount and the rate. The method reads class state it does
    ''' not set itself, such as strOPRTN, strMnuID, strUsrID, strDatetime, strLogDt and strLang.
    ''' Maturity validation failures return early, before the transaction begins.
    ''' </summary>
    Private Function FnInsUpdDepMst(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim arrChgID As String()
        Dim strFn As String
        Dim i As Integer
        Dim dsGrInstal As New DataSet
        Dim dsGrdInstal1 As DataSet
        Dim dsGrdInstal2 As New DataSet
        Dim dsGrdInstal3 As New DataSet
        Dim dsGrdAdd As New DataSet
        Dim dsAdd As DataSet
        Dim dsTbp As DataRow
        Dim strArrChg As String
        Dim arrTBA(), arrFRW() As String
        Dim dsIntCAD As DataSet
        Dim dsinst As DataSet
        Dim dsInst1 As DataSet
        Dim intloop1 As Integer
        Dim dtAddACL As DataTable
        Dim dsTemp As DataSet
        Dim dsinst2 As DataSet
        Dim dsAuth As New DataSet
        Dim strArrAcctID As String
        Dim strPrdSplRateID As String
        Dim strAcctID As String
        Dim strCus As String
        Dim arrTemp, arrAdd As String()
        Dim strMatAmt As String
        Dim strAcctCy As String
        Dim strMatDt As String
        Dim strAcctBrID As String
        Dim strIntdev As String
        Dim strPerdDays As String
        Dim strPerdMnths As String
        Dim strIntDevPerc As String
        Dim arrGrdAdd As String()
        Dim strDvalue As String
        Dim strScrXML As String
        Dim strenv As String
        Dim strEffDt As String
        Dim strDepAmt As String
        Dim strInstAmt As String
        Dim strTotMatInt As String
        Dim strGrdAdd As String
        Dim strReadMsg As String
        Dim strautogenVal As String
        Dim dsAppAdds As DataSet
        Dim strGoodsAdd As String
        Dim strAcctIDAddrParam As String
        Dim strScrAct As String
        Dim strTBAXml As String
        Dim arrTxnApprv As String()
        Dim arrGTint As DataSet
        Dim arrGInt As DataSet
        Dim dtParam As DataTable
        Dim strIntparam As String
        Dim strxml As String
        Try
            Dim dsOld As New DataSet
            dsTemp = New DataSet
            dsIntCAD = New DataSet
            dsinst = New DataSet
            dsinst2 = New DataSet
            dtAddACL = New DataTable
            dsInst1 = New DataSet
            dsAdd = New DataSet
            ' Each array gets three slots (indexes 0 to 2). arrGrdAdd is the array finally
            ' returned. arrTemp is reassigned by most of the calls below, so its element 0 holds
            ' the status of whichever step assigned it last.
            ReDim arrGrdAdd(2)
            ReDim arrTemp(2)
            ReDim arrTBA(2)
            ' Fills ColnEntVar with the message's entity values and dsOM with its tables. Every
            ' read below assumes that DEP_tDepAcctMst, TBLCONTROL and TBLCONTROLDEF each have a
            ' row 0. A missing table or row throws and goes to the Catch block.
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, strErrMsg, XMLSchema)
            ' Copy is a deep copy, so dsOld keeps the values as received while dsOM is changed
            ' below. After the transaction starts, failure paths return dsOld, so the screen gets
            ' its input back rather than half-applied changes.
            dsOld = dsOM.Copy()
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Product, account, branch and currency come from the screen's account row. strAcctID
            ' is read again after FnSetID because the ID may have been generated. strCus is stored
            ' with the unauthorised entry.
            strprid = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID"))
            strAcctID = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("Acctid"))
            strAcctBrID = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID"))
            strAcctCy = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctCyID"))
            strIntdev = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("IntDev"))
            strIntDevPerc = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("IntDevPerc"))
            strPrdSplRateID = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdSplRateID"))
            strCus = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("ApplntLName"))
            ' stroprbrid, taken from the entity values, is the branch recorded with the
            ' unauthorised entry. It is separate from the account's own BrID held in strAcctBrID.
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsgroup = New DataSet
            ' FnGetGroupID reports success with "-1" in element 0 and the group row as XML in
            ' element 1. The group ID then selects every branch below: SB and NOSB skip the
            ' maturity calculation, and FD and RD read different fields and pass different rate
            ' arguments.
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            If (strgroup(0)) = "-1" Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = CStr(dsgroup.Tables(0).Rows(0)("GroupID"))
            End If
            ' SB and NOSB take their effective date from DepDt, while FD and RD take it from
            ' DepEffDt. strMatDt first receives PerdMnth for FD and RD, but inside the maturity
            ' block it is replaced by MatDt.
            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                strEffDt = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepDt"))
            End If
            If (strgroupID = "FD") Then
                strMatDt = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PerdMnth"))
                strPerdDays = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PerdDays"))
            End If
            If (strgroupID = "RD") Then
                strMatDt = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PerdMnth"))
            End If
            If (strgroupID = "FD" Or strgroupID = "RD") Then
                strDvalue = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt"))
                strEffDt = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepEffDt"))
            End If
            ' HDU_PK_ID is the key of the draft that a GC save deletes further down.
            strKeyID = CStr(dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            ' First approval check. A result of "0" is treated below as needing no checker, so
            ' rows are stamped as approved by Auto. Any other value leaves them unapproved with
            ' SENDTOEDIT Y. The check is repeated before each later approval decision.
            arrTBA = objUnAuth.FnChkApprv(strUnqID, strMnuID)

            'If Condition to calculate interest for the account if repayment frequency is ONE
            If strgroupID <> "SB" And strgroupID <> "NOSB" Then
                ' dsInst1 becomes the calculator's input: a copy of dsOM reduced to the account
                ' table and the control row. Tables.Remove and Columns.Remove throw
                ' ArgumentException for a name that is absent, so the incoming message must carry
                ' every table and column removed here.
                dsInst1 = dsOM.Copy
                strDepAmt = CStr(dsOM.Tables(0).Rows(0)("DepAmt"))
                dsInst1.Tables.Remove("CUS_tCusMst")
                dsInst1.Tables.Remove("DEP_tApplntNomneeDetl")
                dsInst1.Tables.Remove("DEP_tAcctNominLnk")
                dsInst1.Tables.Remove("Dep_tAcctCharges")
                dsInst1.Tables.Remove("TBLCONTROLDEF")
                dsInst1.Tables.Remove("TBLOMTASK")
                dsInst1.Tables.Remove("DEP_tAcctGuardLnk")
                dsInst1.Tables.Remove("DEP_tNominGuardnLnk")
                ' Renaming Tables(0) to ACCTINST assumes the account table comes first in the
                ' parsed dataset. The reads of dsOM.Tables(0) for DepAmt, MatAmt and AcctLvlAddr
                ' rest on the same assumption.
                dsInst1.Tables(0).TableName = "ACCTINST"
                dsInst1.Tables("TBLCONTROL").Columns.Remove("ApplnAddr")
                dsInst1.Tables("TBLCONTROL").Columns.Remove("NominDtls_GrdXml")
                dsInst1.Tables("TBLCONTROL").Columns.Remove("NominDtls_TotXml")
                dsInst1.Tables("TBLCONTROL").Columns.Remove("NominDtls_DelRows")
                dsInst1.Tables("TBLCONTROL").Columns.Remove("NominDtls_GridRecCnt")
                dsInst1.Tables("TBLCONTROL").Columns.Remove("IfExists")
                dsInst1.Tables("TBLCONTROL").Columns.Remove("NomAddrs")
                ' The param column holds the interest parameter XML. It is parsed into dsTemp,
                ' whose first row supplies IntRepayFreq for FD, and rewritten in attribute format.
                ' The value GetTagValue returns for the NewDataSet tag is then stored in a new
                ' NewDataSet column, which replaces param.
                strMatAmt = CStr(dsInst1.Tables("TBLCONTROL").Rows(0)("param"))

                dsTemp = objTTDepr.FnXMLToDS(strMatAmt, "")
                strMatAmt = objTTDepr.FnXMLInAttrFrmt(dsTemp)
                dsinst2 = objTTDepr.FnXMLToDS(strMatAmt, "")
                strDvalue = TTXMLMessage.clsXMLMessage.GetTagValue(strMatAmt, "NewDataSet")
                dsInst1.Tables("TBLCONTROL").Columns.Remove("param")
                dsInst1.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                dsInst1.Tables("TBLCONTROL").Rows(0)("NewDataSet") = strDvalue
                dsInst1.Tables("TBLCONTROL").TableName = "INTPARAMS"
                ' From here strMatDt holds the account row's MatDt, which is passed to
                ' FnCalcMatAmt.
                strMatDt = CStr(dsInst1.Tables(0).Rows(0)("MatDt"))
                'Following code is to validate interest calculation
                If strgroupID = "FD" Then
                    strFn = objTTDepr.FnDSToXML(dsInst1)
                    ' FnDSToXML escapes the parameter XML held in the NewDataSet column.
                    ' Unescaping &lt; and &gt; turns it back into nested elements for the
                    ' calculator. Other entities such as &amp; stay escaped.
                    strFn = Replace(strFn, "&lt;", "<")
                    strFn = Replace(strFn, "&gt;", ">")
                    ' Only an interest repayment frequency of ONE gets a computed maturity amount.
                    ' An FD with any other frequency matures at its principal.
                    If dsTemp.Tables(0).Rows(0)("IntRepayFreq") = "ONE" Then
                        dsInst = objIRC.FnCalcMatAmt(strUnqID, strFn, strMatDt, strLogDt, strLogDt, strUsrID, "ONSCR")
                        ' The calculator signals success by returning an INTEREST column.
                        ' Otherwise row 0, column 0 holds a message code, which is looked up in
                        ' the resources for strLang. Example: DepAmt 10000 and INTEREST 750 give
                        ' MatAmt 10750, added as Double.
                        If dsInst.Tables(0).Columns.Contains("INTEREST") Then
                            strTotMatInt = CStr(dsInst.Tables(0).Rows(0).Item("INTEREST"))
                            dsOM.Tables(0).Rows(0).Item("MatAmt") = CDbl(strTotMatInt) + CDbl(strDepAmt)
                        Else
                            ' This return comes before FuncBeginTransaction, so nothing has been
                            ' written yet, and the Finally block still closes the connection.
                            ' Element 0 is "0", and element 1 is built from dsOM with the
                            ' calculator's message.
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, CStr(dsInst.Tables(0).Rows(0).Item(0)), "Validation", objTTDepr.FNReadResource(CStr(dsInst.Tables(0).Rows(0).Item(0)), strLang, "MSG"), "")
                            arrTemp(1) = strErrMsg
                            arrTemp(0) = "0"
                            arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                            FnInsUpdDepMst = arrTemp
                            Return FnInsUpdDepMst
                        End If
                    Else
                        ' MatAmt takes the DepAmt value unchanged.
                        strDepAmt = CStr(dsOM.Tables(0).Rows(0).Item("DepAmt"))
                        dsOM.Tables(0).Rows(0)("MatAmt") = ""
                        dsOM.Tables(0).Rows(0)("MatAmt") = strDepAmt
                    End If
                ElseIf strgroupID = "RD" Then
                    ' For RD the calculator receives the single instalment as DepAmt, while the
                    ' amount paid in is instalment times PerdMnth. Example: InstallAmt 500 over
                    ' PerdMnth 12 gives strDepAmt 6000. With INTEREST 210, MatAmt becomes 6210 and
                    ' DepAmt in dsOM is replaced by 6000.
                    strInstAmt = CStr(dsInst1.Tables(0).Rows(0)("InstallAmt"))
                    dsInst1.Tables(0).Rows(0)("DepAmt") = strInstAmt
                    strDepAmt = CStr(dsInst1.Tables(0).Rows(0)("InstallAmt") * dsInst1.Tables(0).Rows(0)("PerdMnth"))
                    strFn = objTTDepr.FnDSToXML(dsInst1)
                    strFn = Replace(strFn, "&lt;", "<")
                    strFn = Replace(strFn, "&gt;", ">")
                    ' RD runs the calculator whatever its repayment frequency. Its failure path
                    ' returns early in the same way as for FD.
                    dsInst = objIRC.FnCalcMatAmt(strUnqID, strFn, strMatDt, strLogDt, strLogDt, strUsrID, "ONSCR")
                    If dsInst.Tables(0).Columns.Contains("INTEREST") Then
                        strTotMatInt = CStr(dsInst.Tables(0).Rows(0).Item("INTEREST"))
                        dsOM.Tables(0).Rows(0).Item("MatAmt") = ""
                        dsOM.Tables(0).Rows(0).Item("MatAmt") = (CDbl(strTotMatInt) + CDbl(strDepAmt))
                        dsOM.Tables(0).Rows(0)("DepAmt") = strDepAmt
                        ' arrGrdAdd(0) is also passed to FnTxnApproval below, and the final commit
                        ' or rollback rewrites it before it is returned.
                        arrGrdAdd(0) = "-1"
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, CStr(dsInst.Tables(0).Rows(0).Item(0)), "Validation", objTTDepr.FNReadResource(CStr(dsInst.Tables(0).Rows(0).Item(0)), strLang, "MSG"), "")
                        arrTemp(1) = strErrMsg
                        arrTemp(0) = "0"
                        arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
                        FnInsUpdDepMst = arrTemp
                        Return FnInsUpdDepMst
                    End If
                End If 'If strgroupID = "FD" Then
            End If 'If strgroupID <> "SB" And strgroupID <> "NOSB" Then
            ' Everything from here runs in one transaction. Setting strTxnFlg to Y tells the Catch
            ' block that a rollback is due if an exception follows.
            objTxn.FuncBeginTransaction(strUnqID, UdtTransactionLevel.PDONOLOCK)
            strTxnFlg = "Y"

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' For new accounts FnSetID may return a generated account ID in place of the one
                ' typed on the screen. If it differs, the new ID is written into dsOM before
                ' dsAuth is copied from it. Message P010 then reports the new ID, with the AcctID
                ' caption filling both parameters of the resource text.
                strAcctID = FnSetID(strUnqID, strAcctID, strprid, strAcctBrID) 'To get autogenerated account ID if required
                If Not (dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = strAcctID) Then
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = strAcctID
                    strArrAcctID = TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "AcctID")
                    strArrAcctID = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strArrAcctID & "|" & strArrAcctID, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "PROCESS", strArrAcctID & " : " & strAcctID, "")
                End If
            End If

            ' strScrMVal is the record key used for the unauthorised queue, for FuncSetToDBDEP and
            ' for the account address. It joins branch, product and account with pipes, for
            ' example 01|P1|1001. It is built after the account ID may have changed, so it carries
            ' any generated ID.
            strScrMVal = strAcctBrID & "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID") + "|"
            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
            strAcctID = CStr(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID"))
            ' dsAuth is what the table writes receive: it is stamped with approval columns,
            ' stripped of nominee addresses and given a rebuilt charge table. dsOM stays in screen
            ' form. Changes made to dsOM after this line, such as the ApplnAddr statuses, do not
            ' reach dsAuth.
            dsAuth = dsOM.Copy
            ' When the nominee grid is present, two copies are kept that must match row for row:
            ' dsGrdAdd for the tables and dsGrdInstal2 for the screen. The loops below assign a
            ' NominID in one copy and copy it into the other at the same index.
            If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                dsGrdInstal1 = New DataSet
                dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                If dsGrdInstal1.Tables.Count > 0 Then
                    dsGrInstal = objTTDepr.FnXMLToDS(CStr(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml")), "")
                    strGrdAdd = CStr(dsAuth.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"))

                    dsGrdAdd = objTTDepr.FnXMLToDS(strGrdAdd, "")

                    dsGrdInstal2 = dsGrdAdd.Copy
                End If
            End If

            ' Nominee rows the user deleted arrive as separate XML. Their address column is
            ' dropped, and they are attached to dsAuth only in the MC paths.
            strdelGrdDtls = dsAuth.Tables("TBLCONTROL").Rows(0)("NominDtls_DelRows")
            If Not strdelGrdDtls = "" Then
                dsdelGrdDtls = objTTDepr.FnXMLToDS(strdelGrdDtls, "")
                If dsdelGrdDtls.Tables(0).Columns.Contains("NomAddr") Then
                    dsdelGrdDtls.Tables(0).Columns.Remove("NomAddr")
                End If
            End If
            If strOPRTN = "NC" Or strOPRTN = "GC" Then


                ' With auto-approval, the account and guardian-link rows are stamped as approved
                ' by Auto at the creation time. Otherwise they stay unapproved with SENDTOEDIT Y.
                ' In both cases CRTDBY and CRTDDT record the user and the time, and FnAssignToDS
                ' applies the same stamps to the nominee table copy.
                If arrTBA(0) = "0" Then
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "LSTAPPRVDBY", "Auto")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "LSTAPPRVDDT", strDatetime)
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "CRTDDT", strDatetime)
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "LSTAPPRVDBY", "Auto")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "LSTAPPRVDDT", strDatetime)
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "APPROVE", "Y")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "REJECT", "N")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "SENDTOEDIT", "N")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "CRTDBY", strUsrID)
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "CRTDDT", strDatetime)
                    If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                        dsGrdInstal1 = New DataSet
                        dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        If dsGrdInstal1.Tables.Count > 0 Then
                            FnAssignToDS(dsGrdAdd, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(dsGrdAdd, "LSTAPPRVDDT", strDatetime)
                            FnAssignToDS(dsGrdAdd, "APPROVE", "Y")
                            FnAssignToDS(dsGrdAdd, "REJECT", "N")
                            FnAssignToDS(dsGrdAdd, "SENDTOEDIT", "N")
                            FnAssignToDS(dsGrdAdd, "CRTDBY", strUsrID)
                            FnAssignToDS(dsGrdAdd, "CRTDDT", strDatetime)
                        End If   'If dsGrdInstal1.Tables.Count > 0 Then
                    End If  'If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = ""
                Else
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "LSTAPPRVDBY", "")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "LSTAPPRVDDT", "")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "APPROVE", "N")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "SENDTOEDIT", "Y")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "CRTDDT", strDatetime)
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "LSTAPPRVDBY", "")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "LSTAPPRVDDT", "")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "APPROVE", "N")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "REJECT", "N")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "SENDTOEDIT", "Y")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "CRTDBY", strUsrID)
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "CRTDDT", strDatetime)
                    If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                        dsGrdInstal1 = New DataSet
                        dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        If dsGrdInstal1.Tables.Count > 0 Then
                            FnAssignToDS(dsGrdAdd, "LSTAPPRVDBY", "")
                            FnAssignToDS(dsGrdAdd, "LSTAPPRVDDT", "")
                            FnAssignToDS(dsGrdAdd, "APPROVE", "N")
                            FnAssignToDS(dsGrdAdd, "REJECT", "N")
                            FnAssignToDS(dsGrdAdd, "SENDTOEDIT", "Y")
                            FnAssignToDS(dsGrdAdd, "CRTDBY", strUsrID)
                            FnAssignToDS(dsGrdAdd, "CRTDDT", strDatetime)
                        End If   'If dsGrdInstal1.Tables.Count > 0 Then
                    End If   'If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = ""
                End If 'If arrTBA(0) = "0" Then

                ' dsGrdInstal1 was parsed from the grid XML in one of the branches above, so its
                ' table count shows whether there are nominee rows to process.
                If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                    If dsGrdInstal1.Tables.Count > 0 Then
                        dsGrdInstal1 = New DataSet
                        dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        ' Only rows with IfExists N are new nominees. Each gets a NominID from
                        ' FnSetAutoNum for NOM, which is announced as a PROCESS message and copied
                        ' into the screen copy at the same index.
                        For intloop1 = 0 To dsGrdAdd.Tables(0).Rows.Count - 1
                            If dsGrdAdd.Tables(0).Rows(intloop1)("IfExists") = "N" Then
                                dsGrdAdd.Tables(0).Rows(intloop1)("NominID") = FnSetAutoNum(strUnqID, "NOM", "")
                                strautogenVal = dsGrdAdd.Tables(0).Rows(intloop1)("NominID")
                                strReadMsg = TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tApplntNomneeDetl", "NominID")
                                strReadMsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strReadMsg, "| is : " & strautogenVal)
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "PROCESS", strReadMsg, "")
                                dsGrdInstal2.Tables(0).Rows(intloop1)("NominID") = dsGrdAdd.Tables(0).Rows(intloop1)("NominID")
                            End If
                        Next
                        ' Once IDs are assigned, every screen row is marked GrdRecStatus U and
                        ' IfExists Y, so the grid that is returned and queued describes nominees
                        ' that now exist.
                        For intloop1 = 0 To dsGrdInstal2.Tables(0).Rows.Count - 1
                            dsGrdInstal2.Tables(0).Rows(intloop1)("GrdRecStatus") = "U"
                        Next

                        'Set IfExists to Y in the db_memory dataset.
                        For intloop1 = 0 To dsGrdInstal2.Tables(0).Rows.Count - 1
                            If dsGrdInstal2.Tables(0).Rows(intloop1)("IfExists") = "N" Then
                                dsGrdInstal2.Tables(0).Rows(intloop1)("IfExists") = "Y"
                            End If
                        Next

                        ' The screen copy goes back into dsOM in attribute format. It still holds
                        ' the NomAddr column, which the next block rewrites.
                        dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdInstal2)

                        '***************************code for nomination address grid******************************
                        dsGrInstal = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        For intloop1 = 0 To dsGrInstal.Tables(0).Rows.Count - 1
                            If dsGrInstal.Tables(0).Columns.Contains("NomAddr") Then
                                strXmladd = dsGrInstal.Tables(0).Rows(intloop1).Item("NomAddr")
                                dsAdd = objTTDepr.FnXMLToDS(strXmladd, "")
                                For i = 0 To dsAdd.Tables(0).Rows.Count - 1
                                    If dsAdd.Tables(0).Rows(i)("STATUS") = "I" Then
                                        dsAdd.Tables(0).Rows(i)("STATUS") = "U"
                                    End If
                                Next i
                                strXmladd = objTTDepr.FnXMLInAttrFrmt(dsAdd)
                                dsGrInstal.Tables(0).Rows(intloop1)("NomAddr") = strXmladd
                            End If
                        Next intloop1
                        dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnDSToXML(dsGrInstal)
                        '*********************************************************************************************
                        dsGrdInstal3 = dsGrdAdd.Copy()
                        'This code is to remove the 'Address' column in the 
                        ' 'Nomination Details Grid' from db_memory dataset only.
                        If dsGrdInstal3.Tables(0).Columns.Contains("NomAddr") Then
                            dsGrdInstal3.Tables(0).Columns.Remove("NomAddr")
                        End If

                        ' dsAuth's grid now holds the stamped table copy with the new NominIDs and
                        ' without addresses.
                        dsAuth.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdInstal3)
                    End If
                End If  'If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = ""

                dsAppAdds = New DataSet
                strGoodsAdd = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr"))
                dsAppAdds = objTTDepr.FnXMLToDS(strGoodsAdd, "")
                dsAppAdds.Tables(0).TableName = "ITEMDET"
                If dsOM.Tables(0).Rows(0)("AcctLvlAddr") = "Y" Then
                    For i = 0 To dsAppAdds.Tables("ITEMDET").Rows.Count - 1
                        dsAppAdds.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                    Next
                Else
                    For i = 0 To dsAppAdds.Tables("ITEMDET").Rows.Count - 1
                        dsAppAdds.Tables("ITEMDET").Rows(i)("STATUS") = "I"
                    Next
                End If
                strGoodsAdd = objTTDepr.FnXMLInAttrFrmt(dsAppAdds)
                dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr") = strGoodsAdd

                'New account charges parameters
                strArrChg = CStr(dsOM.Tables("Dep_tAcctCharges").Rows(0)("ChargeID"))
                ' An empty ChargeID leaves dsAuth's own Dep_tAcctCharges table in place. Otherwise
                ' each piece of the pipe-separated list becomes one row, stamped like the account
                ' row: C1|C2 gives two rows, and C1||C2 gives three, one of them with an empty
                ' ChargeID.
                If Not strArrChg = "" Then
                    ' Splitting the 'ChargeID' string into an array
                    arrChgID = Split(strArrChg, "|")
                    '---- The 'Dep_tAcctCharges' node is deleted from the dataset before adding the same table in the 'Dep_tAcctCharges' dataset
                    dsAuth.Tables.Remove("Dep_tAcctCharges")

                    With dtAddACL.Columns
                        .Add("ChargeID", Type.GetType("System.String"))
                        .Add("LSTAPPRVDBY", Type.GetType("System.String"))
                        .Add("LSTAPPRVDDT", Type.GetType("System.String"))
                        .Add("APPROVE", Type.GetType("System.String"))
                        .Add("REJECT", Type.GetType("System.String"))
                        .Add("SENDTOEDIT", Type.GetType("System.String"))
                        .Add("CRTDBY", Type.GetType("System.String"))
                        .Add("CRTDDT", Type.GetType("System.String"))
                    End With

                    ' dtAddACL starts empty, so the row just added sits at index i, which is where
                    ' Rows(i) finds it.
                    For i = 0 To arrChgID.Length - 1
                        dsTbp = dtAddACL.NewRow()
                        dtAddACL.Rows.Add(dsTbp)
                        With dtAddACL.Rows(i)
                            .Item("ChargeID") = arrChgID(i)
                            If arrTBA(0) = "0" Then
                                .Item("LSTAPPRVDBY") = "Auto"
                                .Item("LSTAPPRVDDT") = strDatetime
                                .Item("APPROVE") = "Y"
                                .Item("REJECT") = "N"
                                .Item("SENDTOEDIT") = "N"
                                .Item("CRTDBY") = strUsrID
                                .Item("CRTDDT") = strDatetime
                            Else
                                .Item("LSTAPPRVDBY") = ""
                                .Item("LSTAPPRVDDT") = ""
                                .Item("APPROVE") = "N"
                                .Item("REJECT") = "N"
                                .Item("SENDTOEDIT") = "Y"
                                .Item("CRTDBY") = strUsrID
                                .Item("CRTDDT") = strDatetime
                            End If
                        End With
                    Next
                    dtAddACL.TableName = "Dep_tAcctCharges"
                    dsAuth.Tables.Add(dtAddACL)
                End If 'If Not strArrChg = "" Then

                ' FnsDEPInsAcctMst returns a status, the message XML in element 1, and in element
                ' 2 a parameter string that the address writes below pass to FuncSetToDB.
                objDAL.ScrXmlCaption = _XMLSchema
                arrTemp = objDAL.FnsDEPInsAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAuth, strErrMsg), CStr(AllowOverride))
                strErrMsg = arrTemp(1)
                strAcctIDAddrParam = arrTemp(2)
                ' A "0" adds V890 and returns at once, with dsOld in the message. The return
                ' passes through Finally, which closes the connection.
                If arrTemp(0) = "0" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V890", "ERROR", objTTDepr.FNReadResource("V890", strLang, "MSG"), "")
                    arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOld, strErrMsg)
                    strTxnFlg = "Y"
                    FnInsUpdDepMst = arrTemp
                    Return FnInsUpdDepMst
                End If
                ' On success the account's interest parameters are saved. TBLCONTROL is copied
                ' into dsparam so its param XML can be read. That XML then replaces dsparam, is
                ' stamped with the same approval state as the account (using mixed-case column
                ' names) and is converted to element format.
                If arrTemp(0) = "-1" Then
                    dt = dsOM.Tables("TBLCONTROL").Copy()
                    dsparam.Tables.Add(dt)
                    strparam = CStr(dsparam.Tables("TBLCONTROL").Rows(0)("param"))
                    dsparam = objTTDepr.FnXMLToDS(strparam, "")
                    If arrTBA(0) = "0" Then
                        FnAssignToDS(dsparam, "LstApprvdBy", "Auto")
                        FnAssignToDS(dsparam, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsparam, "Approve", "Y")
                        FnAssignToDS(dsparam, "Reject", "N")
                        FnAssignToDS(dsparam, "SendToEdit", "N")
                        FnAssignToDS(dsparam, "CrtdDt", strDatetime)
                        FnAssignToDS(dsparam, "CrtdBy", strUsrID)
                    Else
                        FnAssignToDS(dsparam, "LstApprvdBy", "")
                        FnAssignToDS(dsparam, "LstApprvdDt", "")
                        FnAssignToDS(dsparam, "Approve", "N")
                        FnAssignToDS(dsparam, "Reject", "N")
                        FnAssignToDS(dsparam, "SendToEdit", "Y")
                        FnAssignToDS(dsparam, "CrtdDt", strDatetime)
                        FnAssignToDS(dsparam, "CrtdBy", strUsrID)
                    End If
                    strparam = objTTDepr.FnXMLInEltFrmt(dsparam)

                    ' The product's interest parameter definition from FnGetPrdIntParam goes to
                    ' FnInsActIntParam together with the account's own values and the address
                    ' parameter returned by the insert.
                    arrTemp = objparam.FnGetPrdIntParam(strUnqID, strprid, "", "")
                    dsinst2 = New DataSet
                    dsinst2 = objTTDepr.FnXMLToDS(arrTemp(1), "")
                    strenv = objTTDepr.FnDSToXML(dsinst2)
                    strPerdMnths = CStr(dsinst2.Tables(0).Rows(0)("IntRateType"))
                    ''****************************************************************************************************************
                    arrTemp = objparam.FnInsActIntParam(strUnqID, strAcctBrID, strprid, strparam, strenv, strAcctID, strAcctIDAddrParam)
                    ''****************************************************************************************************************
                    If arrTemp(0) = "-1" Then
                        ' The rate lookup depends on the group. SB and NOSB pass DepDt with zero
                        ' period arguments, FD passes DepEffDt with PerdMnth and PerdDays, and RD
                        ' passes DepEffDt with PerdMnth only. All three pass the deviation, the
                        ' deviation percentage and the special rate ID.
                        If strgroupID = "SB" Or strgroupID = "NOSB" Then
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt")), "0", "0", "0", "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID")))
                        ElseIf strgroupID = "FD" Then
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt")), "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays")), "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID")))
                        ElseIf strgroupID = "RD" Then
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt")), "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth")), "0", "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID")))
                        End If
                        ' When FnGetROI returns -1, ROI receives the rate XML and the NETROI value
                        ' is added as a PROCESS message under the ROI caption. An empty rate
                        ' dataset sets ROI to 0.00. Any other result sets arrTemp(0) to "-1", so a
                        ' failed rate lookup does not stop the save.
                        If CDbl(strIntRate(0)) = -1 Then
                            dsIntRate = New DataSet
                            dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                                RateofInterest = CStr(dsIntRate.Tables(0).Rows(0)("NETROI"))
                                strReadMsg = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "ROI")
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "PROCESS", strReadMsg & ":" & RateofInterest, "")
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            arrTemp(0) = "-1"
                        End If
                    End If
                End If   'If arrTemp(0) = "-1" Then
                ' A GC save also deletes its draft, keyed by HDU_PK_ID, inside the same
                ' transaction. P027 is added on a "0" result, which rolls the save back.
                If strOPRTN = "GC" And arrTemp(0) = "-1" Then
                    arrTemp = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If arrTemp(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P027", "PROCESS", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        arrTemp(1) = strErrMsg
                    End If
                End If
                ' The approval state is read again right before queueing, and this result replaces
                ' the earlier one in arrTBA for the rest of the method.
                arrTBA = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                ' A failed step above (account, interest parameters or draft) keeps its "0".
                If arrTBA(0) = "0" And arrTemp(0) = "-1" Then ' Insert record into the table UnAuth
                    ' In the auto case, the screen form of dsOM is first recorded in the
                    ' unauthorised table under strScrMVal and then approved at once by
                    ' FnTxnApproval. strOPRTN is set to A before that call and keeps that value
                    ' afterwards, so the later checks for NC, GC or MC no longer match.
                    strScrAct = objTTDepr.FnDSToXML(dsOM)
                    arrFRW = New String(2) {}
                    arrFRW = objUnAuth.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid, strCus, strUsrID, strDatetime, strScrAct)
                    If Not arrFRW(0) = "-1" Then
                        arrTemp(0) = "0"
                    Else
                        strOPRTN = "A"
                        arrTxnApprv = New String(2) {}

                        ' strErrMsg is saved before the approval call. If it is an empty ERRMSG
                        ' element afterwards, the saved messages are restored, so the account ID
                        ' and rate messages still reach the screen.
                        strReadMsg = strErrMsg
                        strscrXML = objTTDepr.FnDSToXML(dsOM)
                        arrTxnApprv = FnTxnApproval(strUnqID, strscrXML, AllowOverride, strScrID, arrTxnApprv, arrGrdAdd, strTxnFlg, "Y")
                        If strErrMsg = ("<ERRMSG></ERRMSG>") Then
                            arrTemp(1) = strReadMsg
                            strErrMsg = strReadMsg
                        End If

                        If arrTxnApprv(0) = "0" Then
                            arrTemp(0) = "0"
                        Else
                            arrTemp(0) = "-1"
                        End If
                    End If
                ElseIf arrTemp(0) <> "0" Then
                    ' When a checker is needed, or when the latest status is anything other than
                    ' "0", the status becomes "-1". An earlier "0" is kept and leads to rollback.
                    arrTemp(0) = "-1"
                End If 'If arrTBA(0) = "0" Then
            ElseIf strOPRTN = "MC" Then
                ' For a change, new nominee rows get their NominIDs in both copies before the
                ' approval check decides how the change is written.
                If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                    If dsGrdInstal1.Tables.Count > 0 Then
                        dsGrdInstal1 = New DataSet
                        dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")

                        For intloop1 = 0 To dsGrdAdd.Tables(0).Rows.Count - 1 'The condition is checked with IfExists..N instead of the GrdRecStatus.. N, as the status of records marked for deletion is 'D',though their orginal status was 'N'.
                            If dsGrdAdd.Tables(0).Rows(intloop1)("IfExists") = "N" Then
                                dsGrdAdd.Tables(0).Rows(intloop1)("NominID") = FnSetAutoNum(strUnqID, "NOM", "")
                                strautogenVal = dsGrdAdd.Tables(0).Rows(intloop1)("NominID")
                                strReadMsg = TTXMLMessage.clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tApplntNomneeDetl", "NominID")
                                strReadMsg = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strReadMsg, "| is : " & strautogenVal)
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "PROCESS", strReadMsg, "")
                                dsGrdInstal2.Tables(0).Rows(intloop1)("NominID") = dsGrdAdd.Tables(0).Rows(intloop1)("NominID")
                            End If
                        Next
                        ' The queued copy carries the new nominees' ids, as for new accounts.
                        dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdInstal2)
                    End If
                End If
                arrTBA = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If arrTBA(0) = "0" Then ' Authorized, update record in the table

                    ' A change uses modification stamps instead of creation stamps. APPROVE Y,
                    ' SENDTOEDIT N, LSTMODBY and LSTMODDT are set on the account and guardian-link
                    ' rows and, through FnAssignToDS, on the nominee table copy, which also gets
                    ' REJECT N.
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "LSTMODDT", strDatetime)
                    FnAssignDS(dsAuth, "DEP_tDepAcctMst", "LSTMODBY", strUsrID)
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "APPROVE", "Y")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "SENDTOEDIT", "N")
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "LSTMODDT", strDatetime)
                    FnAssignDS(dsAuth, "DEP_tAcctGuardLnk", "LSTMODBY", strUsrID)
                    If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                        dsGrdInstal1 = New DataSet
                        dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        If dsGrdInstal1.Tables.Count > 0 Then
                            FnAssignToDS(dsGrdAdd, "APPROVE", "Y")
                            FnAssignToDS(dsGrdAdd, "SENDTOEDIT", "N")
                            FnAssignToDS(dsGrdAdd, "REJECT", "N")
                            FnAssignToDS(dsGrdAdd, "LSTMODBY", strUsrID)
                            FnAssignToDS(dsGrdAdd, "LSTMODDT", strDatetime)
                            dsGrdInstal3 = dsGrdAdd.Copy
                            'Code added here to remove the 'Address' column in the 
                            ' 'Nomination Details Grid' from db_memory dataset only.
                            If dsGrdInstal3.Tables(0).Columns.Contains("NomAddr") Then
                                dsGrdInstal3.Tables(0).Columns.Remove("NomAddr")
                            End If
                            dsAuth.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdInstal3)
                            ' Deleted nominee rows, without their address column, go to the table
                            ' write under NominDtls_DelRows.
                            If Not strdelGrdDtls = "" Then
                                dsAuth.Tables("TBLCONTROL").Rows(0)("NominDtls_DelRows") = objTTDepr.FnXMLInAttrFrmt(dsdelGrdDtls)
                            End If
                        End If
                    End If

                    'Modified account charges parameters
                    strArrChg = CStr(dsOM.Tables("Dep_tAcctCharges").Rows(0)("ChargeID"))
                    If Not strArrChg = "" Then
                        ' Splitting the 'ChargeID' string into an array
                        arrChgID = Split(strArrChg, "|")
                        '---- The 'Dep_tAcctCharges' node is deleted from the dataset before adding the same table in the 'Dep_tAcctCharges' dataset
                        dsAuth.Tables.Remove("Dep_tAcctCharges")

                        ' Charge rows for a change carry only modification stamps and are stamped
                        ' as approved, because this branch runs only when no checker is needed.
                        With dtAddACL.Columns
                            .Add("ChargeID", Type.GetType("System.String"))
                            .Add("APPROVE", Type.GetType("System.String"))
                            .Add("REJECT", Type.GetType("System.String"))
                            .Add("SENDTOEDIT", Type.GetType("System.String"))
                            .Add("LSTMODBY", Type.GetType("System.String"))
                            .Add("LSTMODDT", Type.GetType("System.String"))
                        End With

                        For i = 0 To arrChgID.Length - 1
                            dsTbp = dtAddACL.NewRow()
                            dtAddACL.Rows.Add(dsTbp)
                            With dtAddACL.Rows(i)
                                .Item("ChargeID") = arrChgID(i)
                                .Item("APPROVE") = "Y"
                                .Item("REJECT") = "N"
                                .Item("SENDTOEDIT") = "N"
                                .Item("LSTMODBY") = strUsrID
                                .Item("LSTMODDT") = strDatetime
                            End With
                        Next
                        dtAddACL.TableName = "Dep_tAcctCharges"
                        dsAuth.Tables.Add(dtAddACL)
                    End If

                    objDAL.ScrXmlCaption = _XMLSchema
                    ' FnsDEPUpdAcctMst has the same result layout as the insert: a "0" adds V890
                    ' and returns dsOld at once.
                    arrTemp = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAuth, strErrMsg), CStr(AllowOverride))
                    strErrMsg = arrTemp(1)
                    strAcctIDAddrParam = arrTemp(2)
                    If arrTemp(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V890", "ERROR", objTTDepr.FNReadResource("V890", strLang, "MSG"), "")
                        arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOld, strErrMsg)
                        strTxnFlg = "Y"
                        FnInsUpdDepMst = arrTemp
                        Return FnInsUpdDepMst
                    End If
                    ' The interest parameter update follows the insert path. The param XML from
                    ' TBLCONTROL is stamped approved with modification columns, converted to
                    ' element format and passed with the product definition to FnUpdActIntParam,
                    ' with M and Y as its last two arguments. The rate is then looked up and
                    ' reported as for new accounts.
                    If arrTemp(0) = "-1" Then
                        arrGTint = New DataSet
                        dtParam = New Data.DataTable
                        dtParam = dsOM.Tables("TBLCONTROL").Copy()
                        arrGTint.Tables.Add(dtParam)
                        strIntparam = arrGTint.Tables("TBLCONTROL").Rows(0)("param")
                        arrGTint = objTTDepr.FnXMLToDS(strIntparam, "")
                        FnAssignToDS(arrGTint, "Approve", "Y")
                        FnAssignToDS(arrGTint, "Reject", "N")
                        FnAssignToDS(arrGTint, "SendToEdit", "N")
                        FnAssignToDS(arrGTint, "LSTMODDT", strDatetime)
                        FnAssignToDS(arrGTint, "LSTMODBY", strUsrID)
                        strIntparam = objTTDepr.FnXMLInEltFrmt(arrGTint)
                        arrTemp = objparam.FnGetPrdIntParam(strUnqID, strprid, "", "")
                        arrGInt = New DataSet
                        arrGInt = objTTDepr.FnXMLToDS(arrTemp(1), "")
                        strPerdMnths = CStr(arrGInt.Tables(0).Rows(0)("IntRateType"))
                        strxml = objTTDepr.FnDSToXML(arrGInt)
                        arrTemp = objparam.FnUpdActIntParam(strUnqID, strAcctBrID, strprid, strIntparam, strxml, strAcctID, "M", "Y")
                        If arrTemp(0) = "-1" Then
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepDt")), "0", "0", "0", "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID")))
                            ElseIf strgroupID = "FD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt")), "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdDays")), "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID")))
                            ElseIf strgroupID = "RD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("DepEffDt")), "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PerdMnth")), "0", "0", CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDev")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("IntDevPerc")), CStr(dsOM.Tables("Dep_tDepAcctMst").Rows(0)("PrdSplRateID")))
                            End If
                            If CDbl(strIntRate(0)) = -1 Then
                                dsIntRate = New DataSet
                                dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                                HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                If dsIntRate.Tables.Count > 0 Then
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                                    RateofInterest = CStr(dsIntRate.Tables(0).Rows(0)("NETROI"))
                                    strReadMsg = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "TBLCONTROL", "ROI")
                                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "", "PROCESS", strReadMsg & ":" & RateofInterest, "")
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                                End If
                            Else
                                arrTemp(0) = "-1"
                            End If
                        End If
                    End If 'If arrTemp(0) = "-1" Then
                Else
                    If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                        If dsGrdInstal1.Tables.Count > 0 Then
                            dsGrdInstal1 = New DataSet
                            dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                            ' The screen copy of the grid is marked as existing and updated, as
                            ' for new accounts; deleted rows stay D, so the approval deletes them.
                            For intloop1 = 0 To dsGrdInstal2.Tables(0).Rows.Count - 1
                                If dsGrdInstal2.Tables(0).Rows(intloop1)("GrdRecStatus") <> "D" Then dsGrdInstal2.Tables(0).Rows(intloop1)("GrdRecStatus") = "U"
                            Next
                            For intloop1 = 0 To dsGrdInstal2.Tables(0).Rows.Count - 1
                                If dsGrdInstal2.Tables(0).Rows(intloop1)("IfExists") = "N" Then
                                    dsGrdInstal2.Tables(0).Rows(intloop1)("IfExists") = "Y"
                                End If
                            Next
                        End If
                    End If
                    If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                        dsGrdInstal1 = New DataSet
                        dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        If dsGrdInstal1.Tables.Count > 0 Then
                            FnAssignToDS(dsGrdAdd, "APPROVE", "Y")
                            FnAssignToDS(dsGrdAdd, "SENDTOEDIT", "Y")
                            FnAssignToDS(dsGrdAdd, "LSTMODBY", strUsrID)
                            FnAssignToDS(dsGrdAdd, "LSTMODDT", strDatetime)
                            dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdInstal2)

                            'Code for storing address in nomination address
                            dsGrInstal = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                            For intloop1 = 0 To dsGrInstal.Tables(0).Rows.Count - 1
                                If dsGrInstal.Tables(0).Columns.Contains("NomAddr") Then
                                    If Not dsGrInstal.Tables(0).Rows(intloop1)("NomAddr") = "" Then
                                        strXmladd = dsGrInstal.Tables(0).Rows(intloop1).Item("NomAddr")
                                        dsAdd = objTTDepr.FnXMLToDS(strXmladd, "")
                                        For i = 0 To dsAdd.Tables(0).Rows.Count - 1
                                            If dsAdd.Tables(0).Rows(i)("STATUS") = "I" Then
                                                dsAdd.Tables(0).Rows(i)("STATUS") = "U"
                                            End If
                                        Next i
                                        strXmladd = objTTDepr.FnXMLInAttrFrmt(dsAdd)
                                        dsGrInstal.Tables(0).Rows(intloop1)("NomAddr") = strXmladd
                                    End If
                                End If
                            Next intloop1
                            dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnDSToXML(dsGrInstal)
                            dsGrdInstal3 = dsGrdAdd.Copy()
                            If dsGrdInstal3.Tables(0).Columns.Contains("NomAddr") Then
                                dsGrdInstal3.Tables(0).Columns.Remove("NomAddr")
                            End If
                            ' As in the other paths, dsAuth's grid is the stamped table copy
                            ' without NomAddr.
                            dsAuth.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsGrdInstal3)
                        End If
                    End If

                    ' Deleted rows are attached in this path too, so the update call receives them
                    ' whether or not a checker is needed.
                    If Not strdelGrdDtls = "" Then
                        dsAuth.Tables("TBLCONTROL").Rows(0)("NominDtls_DelRows") = objTTDepr.FnXMLInAttrFrmt(dsdelGrdDtls)
                    End If

                    ' A change waiting for the checker only marks the account (SendToEdit Y); the
                    ' approval applies the queued copy.
                    arrTemp = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAuth, strErrMsg), CStr(AllowOverride))
                    If arrTemp(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V890", "ERROR", objTTDepr.FNReadResource("V890", strLang, "MSG"), "")
                        arrTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOld, strErrMsg)
                        strTxnFlg = "Y"
                        FnInsUpdDepMst = arrTemp
                        Return FnInsUpdDepMst

                    End If
                End If 'If arrTBA(0) = "0" Then

                arrTBA = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                dsAppAdds = New DataSet
                strGoodsAdd = CStr(dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr"))
                dsAppAdds = objTTDepr.FnXMLToDS(strGoodsAdd, "")
                dsAppAdds.Tables(0).TableName = "ITEMDET"
                If dsOM.Tables(0).Rows(0)("AcctLvlAddr") = "Y" Then
                    For i = 0 To dsAppAdds.Tables("ITEMDET").Rows.Count - 1
                        dsAppAdds.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                    Next
                Else
                    For i = 0 To dsAppAdds.Tables("ITEMDET").Rows.Count - 1
                        dsAppAdds.Tables("ITEMDET").Rows(i)("STATUS") = "I"
                    Next
                End If

                strGoodsAdd = objTTDepr.FnXMLInAttrFrmt(dsAppAdds)
                dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr") = strGoodsAdd
                ' The next call passes the ITEMDET address XML to FuncSetToDBDEP with the record
                ' key strScrMVal and the arguments N and A.
                objDAL.ScrXmlCaption = _XMLSchema

                ' A "0" here is kept: the approval handling below is skipped and the save rolls back.
                arrTemp = objDAL.FuncSetToDBDEP(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAppAdds), "N", strScrMVal, "A")

                ' In the auto case the queued entry is updated with dsOM and then approved through
                ' FnTxnApproval. Unlike the NC path, the approval receives the original Xmlstr
                ' rather than dsOM. A failed FnUpdateUnAuth still lets the approval run, but it
                ' forces "0" afterwards.
                If arrTBA(0) = "0" And arrTemp(0) = "-1" Then
                    strTBAXml = objTTDepr.FnDSToXML(dsOM)
                    arrFRW = New String(2) {}
                    arrFRW = objUnAuth.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, _
                        stroprbrid, strCus, strTBAXml, strUsrID, strDatetime)
                    If Not arrFRW(0) = "-1" Then 'Table Updation in UnAuth Failed
                        arrTemp(0) = "0"
                    End If
                    ' strOPRTN becomes A here too, so the P001 message further down is added only
                    ' when MC is still set, that is, when a checker is needed.
                    strOPRTN = "A"
                    arrTxnApprv = New String(2) {}

                    strReadMsg = strErrMsg
                    strscrXML = Xmlstr
                    arrTxnApprv = FnTxnApproval(strUnqID, strscrXML, AllowOverride, strScrID, arrTxnApprv, arrGrdAdd, strTxnFlg, "Y")
                    If strErrMsg = ("<ERRMSG></ERRMSG>") Then
                        arrTemp(1) = strReadMsg
                        strErrMsg = strReadMsg
                    End If
                    If arrTxnApprv(0) = "0" Or arrFRW(0) <> "-1" Then
                        arrTemp(0) = "0"
                    Else
                        arrTemp(0) = "-1"
                    End If
                ElseIf arrTemp(0) <> "0" Then
                    ' Outside the auto case, any status other than "0" becomes "-1".
                    arrTemp(0) = "-1"
                End If
            End If

            '******************************************************************************
            ' Add address to Account Address table
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Addresses are written when the save has succeeded so far or when approval is
                ' automatic. A change waiting for the checker writes none: the approval writes
                ' them from the queued copy.
                If arrTemp(0) = "-1" Or arrTBA(0) = "0" Then
                    ' The account address is written only when AcctLvlAddr is Y and ApplnAddr is
                    ' not empty. FnAssignAddsToDS builds the rows in dsAdd under DepCus and the
                    ' key strScrMVal, taking the addresses from dsAuth's ApplnAddr. FuncSetToDB
                    ' then stores them with the parameter returned by the account insert, and a
                    ' "0" adds Err008 and forces a rollback.
                    If dsOM.Tables("Dep_tDepAcctMst").Rows(0)("AcctLvlAddr") = "Y" AndAlso Not dsOM.Tables("TBLCONTROL").Rows(0)("ApplnAddr") = "" Then


                        ''If any address is present then
                        dsCusAdds = objTTDepr.FnXMLToDS(dsAuth.Tables("TBLCONTROL").Rows(0)("ApplnAddr"), "")
                        dsAdd = New DataSet
                        FnAssignAddsToDS(dsAdd, "DepCus", strScrMVal, 1, dsAuth.Tables("TBLCONTROL").Rows(0)("ApplnAddr"), strDatetime, strUsrID, strOPRTN, "N")

                        ''Adding Account address 
                        arrAdd = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAdd), strAcctIDAddrParam, "")
                        If arrAdd(0) = "0" Then
                            arrTemp(0) = "0"
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err008", "Error", objTTDepr.FNReadResource("Err008", strLang, "MSG"), "")
                        End If
                    End If

                    'To add nominee address
                    If Not dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml") = "" Then
                        dsGrdInstal1 = New DataSet
                        dsGrdInstal1 = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0)("NominDtls_GrdXml"), "")
                        If dsGrdInstal1.Tables.Count > 0 Then
                            ' Nominee addresses come from dsGrInstal, the screen grid prepared
                            ' above, while NominID and IfExists come from dsGrdAdd at the same
                            ' index. dsGrdAdd still has IfExists N for nominees created in this
                            ' call, because only the screen copy was switched to Y. The first
                            ' failed write adds Err008, sets "0" and ends the loop.
                            For intloop1 = 0 To dsGrInstal.Tables(0).Rows.Count - 1
                                If dsGrInstal.Tables(0).Columns.Contains("NomAddr") Then
                                    If Not dsGrInstal.Tables(0).Rows(intloop1)("NomAddr") = "" Then
                                        dsAdd = New DataSet
                                        FnAssignAddsToDS(dsAdd, "NOM", dsGrdAdd.Tables(0).Rows(intloop1)("NominID"), 1, dsGrInstal.Tables(0).Rows(intloop1)("NomAddr"), strDatetime, strUsrID, strOPRTN, dsGrdAdd.Tables(0).Rows(intloop1)("IfExists"))
                                        arrAdd = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAdd), strAcctIDAddrParam, "")
                                        If arrAdd(0) = "0" Then
                                            arrTemp(0) = "0"
                                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err008", "Error", objTTDepr.FNReadResource("Err008", strLang, "MSG"), "")
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next  'next records
                        End If
                    End If
                End If
            End If
            '******************************************************************************

            If arrTemp(0) = "-1" Then
                ' When every step has succeeded, the approval state is checked a third time. If a
                ' checker is needed ("-1"), FnSetUnAuthorize queues the screen form of dsOM and
                ' its status becomes the result. If not, the approval has already run, and the "0"
                ' from the check is turned into "-1".
                arrTemp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                'code for add values in the unauthorize table
                If arrTemp(0) = "-1" Then
                    arrTemp = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strDatetime, strUsrID, stroprbrid, strCus)
                    ' For an NC account waiting for a checker (GC is not included), element 1 is
                    ' replaced by the message XML. For a queued change, P001 is added. A failed
                    ' queue write adds Err009, and its "0" rolls everything back.
                    If strOPRTN = "NC" And arrTBA(0) = "-1" Then
                        arrTemp(1) = strErrMsg
                    End If
                    If strOPRTN = "MC" And arrTemp(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P001", "PROCESS", objTTDepr.FNReadResource("P001", strLang, "MSG"), "")
                        arrTemp(1) = strErrMsg
                    End If
                    If arrTemp(0) = "0" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"), "")
                    End If
                Else
                    arrTemp(0) = "-1"
                End If
            End If

            ' Only a final "-1" commits, and arrGrdAdd then carries dsOM with its generated IDs,
            ' maturity amount and rate. A rollback returns dsOld with the accumulated messages, so
            ' the screen is refilled with the input as it arrived.
            If arrTemp(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                arrGrdAdd(0) = "-1"
                arrGrdAdd(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                arrGrdAdd(0) = "0"
                arrGrdAdd(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOld, strErrMsg)
            End If
            Return arrGrdAdd
        Catch
            ' The rollback depends on strTxnFlg being Y, which this method sets right after
            ' beginning the transaction. The connection is closed here and again in Finally.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            ' Throw without an argument rethrows the original exception with its stack trace.
            Throw
        Finally
            ' Finally runs on every exit, including the early returns, so every path closes the
            ' connection.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

End Class
End Namespace
