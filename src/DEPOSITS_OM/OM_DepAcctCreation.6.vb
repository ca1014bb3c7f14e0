' Approves a pending deposit account opening inside one database transaction and writes the
' approved data out. FnApprove opens a read-committed transaction, runs FnTxnApproval, and commits
' only when slot 0 of the returned array is "-1". Any other value, or an exception, rolls the
' transaction back. FnTxnApproval reads the account from the class-level dsOM and checks dependent
' approvals, then approves the pending entry manually or automatically. On success it replaces
' dsOM with the stored submission, stamps approval values into the account, guardian, nominee and
' charge tables, and writes interest data, the account master and addresses before removing the
' pending entry. Messages gather in the shared StrErrMsg, which FnApprove serializes with dsOM
' into its second slot.
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

    ''' <summary>
    ''' Returns a status array: slot 0 is "-1" when the approval committed and "0" when it rolled
    ''' back, and slot 1 is the XML of dsOM with the accumulated messages.
    ''' </summary>
    Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean, ByVal strscreenID As String) As String()


        Try
            '29-03-2017, Charges Changes
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' strTxnFlg is set only after the transaction has begun, and the Catch rolls back only
            ' when it holds "Y".
            strTxnFlg = "Y"
            Dim strStatus(2) As String
            Dim strRet(2) As String
            ' strRet is passed as FnTxnApproval's StrLclRet and strStatus as its strRet, both
            ' ByRef. On an account master update failure the array returned is strStatus itself,
            ' with "0" in slot 0.
            strRet = FnTxnApproval(strUnqID, Xmlstr, AllowOverride, strscreenID, strRet, strStatus, strTxnFlg, "N")
            ' "-1" is the success code. Any other value, such as "0", "3" or "5", undoes
            ' everything FnTxnApproval wrote in this transaction.
            If strRet(0) = "-1" Then
                strStatus(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                strStatus(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            ' FnTxnApproval may replace the dsOM field with the stored submission, so this XML
            ' shows the approved data once approval got past the pending-entry step.
            strStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strStatus
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            ' The connection is closed whether the call returned or threw.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Performs the approval writes on the caller's open transaction and never commits. StrLclRet
    ''' carries the running status: "-1" for success, "0" for failure, or the approval codes "2" to
    ''' "5". strRet receives the failure result of the account master update. When IsAutoApprove is
    ''' "Y", the automatic approval call is used and the pending entry is not deleted.
    ''' </summary>
    Public Function FnTxnApproval(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean, _
                                  ByVal strscreenID As String, ByRef StrLclRet() As String, _
                                  ByRef strRet() As String, ByRef strTxnFlg As String, ByVal IsAutoApprove As String) As String()
        Dim dprow As DataRow
        Dim dsAdds, dsDetls As DataSet
        Dim dsOAM, dsAcctmst, dsNom, dsCHRG, dsint, dsCopyApproveStore, ds As DataSet
        Dim dsTblcontrolStore As DataSet
        Dim dtTblCharges As DataTable
        Dim Cnt, Cntr As Integer
        Dim AcctPSCrAcctCy As String
        Dim RtrMsgNo As String
        Dim strchrgid As String
        Dim strNomGrdXml As String
        Dim stravrgid() As String
        Dim strUpdRet() As String
        Dim strTmpArr() As String
        Dim lastapprvdby, lastapprvddt As String
        Dim dttblcontrol As DataTable
        Dim ColCnt As Integer

        Dim BrID As String

        Dim dsFD As DataSet
        Dim dsintparam As DataSet
        Dim strADDMemoNo As String

        Dim StrIntDev As String
        Dim strIntDevPerc As String
        Dim strHdnPrdSpRateID As String
        Dim strTempRateIDParam As String
        Dim strIntRateType As String
        '15040 - Fd Roll-Overs (No interest Rollover)

        Dim strDepDt, strDepAmt As String
        Dim strPrdMnth, strPrdDays, strPayModeid As String

        Try
            dsCopyApproveStore = New DataSet
            dsOAM = New DataSet
            dsDetls = New DataSet
            dsAcctmst = New DataSet
            dsNom = New DataSet
            strUpdRet = New String(2) {}
            dsAddress = New DataSet
            dsint = New DataSet
            strTmpArr = New String(2) {}
            ds = New DataSet
            dtTblCharges = New DataTable

            dsAddress.Tables.Add("TblAdds")

            ' Every value here comes from row 0 of DEP_tDepAcctMst, so a call without an account
            ' row fails at this read.
            BrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")

            ' strUnqID is ByVal, so this key (user, menu and timestamp concatenated) is used by
            ' every later call here without changing the caller's value.
            strUnqID = strUsrID & strMnuID & strDatetime
            ' The screen key joins BrID, PrdID and AcctID with "|". For example, branch "001",
            ' product "SB01" and account "1234" give "001|SB01|1234". It names the pending entry
            ' to approve or delete and keys the account-level address.
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("Acctid")

            BrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            ' The operating branch comes from the entity variables rather than the account row. It
            ' goes to the approval call and to the pending-entry deletion.
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            AcctPSCrAcctCy = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID")

            ' The interest deviation, its percentage and the special rate ID are read from the
            ' incoming row before approval and are passed unchanged to FnINSRateDetl.
            StrIntDev = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDev")
            strIntDevPerc = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDevPerc")
            strHdnPrdSpRateID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdSplRateID")

            dsgroup = New DataSet
            ' Only a "-1" result sets strgroupID. Otherwise the field keeps its earlier value,
            ' which decides which group-specific reads below run.
            strgroup = objDAL.FnGetGroupID(strUnqID, strscreenID)
            If strgroup(0) = "-1" Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0).Item("GroupID")
            End If

            ' The group picks the inputs for rate insertion. SB and NOSB use DepDt. FD and RD use
            ' DepAmt, with DepEffDt as the date. FD also takes PerdMnth and PerdDays, and RD takes
            ' only PerdMnth. For other groups these stay Nothing.
            If ((strgroupID = "SB") Or (strgroupID = "NOSB")) Then
                strDepDt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt")
            End If

            If ((strgroupID = "FD") Or (strgroupID = "RD")) Then
                strDepAmt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
                strDepDt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt")
            End If

            If strgroupID = "FD" Then
                strPrdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
                strPrdDays = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
            End If

            If strgroupID = "RD" Then
                strPrdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
            End If

            ' NominDtls_DelRows holds the XML of nominee rows deleted on screen. An empty string
            ' means none were deleted and the column is left alone at approval.
            strdelGrdDtls = dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_DelRows")

            If Not strdelGrdDtls = "" Then
                dsdelGrdDtls = objTTDepr.FnXMLToDS(strdelGrdDtls, "")
                ' NomAddr is dropped so that the deleted-row XML written back at approval carries
                ' no address column.
                If dsdelGrdDtls.Tables(0).Columns.Contains("NomAddr") Then
                    dsdelGrdDtls.Tables(0).Columns.Remove("NomAddr")
                End If
            End If

            ' A "0" result means dependent records block approval. Each returned row becomes an
            ' ERROR message, with its VALUE placed into the resource text, and slot 0 is set to
            ' "0". Any other result proceeds to the approval call.
            strRet = objDAL.FnsDEPChkChildApprove(strUnqID, BrID, strprid, strAcctid)
            If strRet(0) = "0" Then
                DsVald = objTTDepr.FnXMLToDS(strRet(1), "")
                For IntVald = 0 To DsVald.Tables(0).Rows.Count - 1
                    strerrmsg1 = objTTDepr.FNReadResource(DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), strLang, "MSG")
                    Dim strStatus As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsVald.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), "ERROR", strStatus, "")
                    StrLclRet(0) = "0"
                Next
                ' Slot 0 is left unchanged only when the check returned no rows, and then
                ' FnChkChildApproval works on StrLclRet and dsOM. This branch never approves the
                ' entry.
                If Not StrLclRet(0) = "0" Then
                    FnChkChildApproval(strUnqID, dsOM, StrLclRet)
                End If
            Else
                With objUnAuth
                    ' Manual approval goes through objUnAuth and automatic approval through
                    ' objDAL. Both take the same key values and put the status code in slot 0.
                    If IsAutoApprove = "N" Then
                        StrLclRet = .FnApprove(strUnqID, strMnuID, strScrMVal, stroprbrid, strUsrID, strDatetime)
                    Else
                        StrLclRet = objDAL.FnApproveAuto(strUnqID, strMnuID, strScrMVal, stroprbrid, strUsrID, strDatetime)
                    End If
                    '15040 - Fd Roll-Overs (No interest Rollover)

                    If IsAutoApprove = "Y" And strgroupID = "FD" Then
                        ' For automatic FD approval, the incoming PayModeID is saved before dsOM
                        ' is replaced. It is then written into dsAcctmst, so the current pay mode
                        ' overrides the stored one.
                        strPayModeid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PayModeID")
                    End If
                    'End Now
                    If StrLclRet(0) = "1" Then

                        ' In row 0 of dsOAM, column 0 holds the XML stored when the entry was
                        ' submitted. Columns 1 onward hold approval audit values such as
                        ' LSTAPPRVDBY and LSTAPPRVDDT.
                        dsOAM = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                        dsCopyApproveStore = objTTDepr.FnXMLToDS(dsOAM.Tables(0).Rows(0).Item(0), "")
                        lastapprvdby = dsOAM.Tables(0).Rows(0).Item("LSTAPPRVDBY")
                        lastapprvddt = dsOAM.Tables(0).Rows(0).Item("LSTAPPRVDDT")

                        ' From here dsOM and dsAcctmst are separate copies of the stored
                        ' submission. dsOM keeps the raw values for reading, while dsAcctmst
                        ' collects the approval values and is sent to the account master update.
                        dsOM = dsCopyApproveStore.Copy
                        dsAcctmst = dsCopyApproveStore.Copy

                        If IsAutoApprove = "Y" And strgroupID = "FD" Then
                            If dsAcctmst.Tables("DEP_tDepAcctMst").Columns.Contains("PayModeID") Then
                                dsAcctmst.Tables("DEP_tDepAcctMst").Rows(0).Item("PayModeID") = strPayModeid
                            End If
                        End If
                        'End Now
                        If ((strgroupID = "SB") Or (strgroupID = "NOSB")) Then
                            ' The group values are read again from the stored copy, so rate
                            ' insertion uses the submitted figures rather than the incoming screen
                            ' data.
                            strDepDt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt")
                        End If

                        If ((strgroupID = "FD") Or (strgroupID = "RD")) Then
                            strDepAmt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
                            strDepDt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt")
                        End If

                        If strgroupID = "FD" Then
                            strPrdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
                            strPrdDays = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
                        End If

                        If strgroupID = "RD" Then
                            strPrdMnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
                        End If
                        ' The loops start at 1 to skip column 0, the stored XML. Each remaining
                        ' audit column is stamped onto both the account and guardian tables.
                        For Cnt = 1 To dsOAM.Tables(0).Columns.Count - 1
                            FnAssignDS(dsAcctmst, "DEP_tDepAcctMst", dsOAM.Tables(0).Columns(Cnt).ToString, dsOAM.Tables(0).Rows(0).Item(Cnt))
                        Next
                        For Cnt = 1 To dsOAM.Tables(0).Columns.Count - 1
                            FnAssignDS(dsAcctmst, "DEP_tAcctGuardLnk", dsOAM.Tables(0).Columns(Cnt).ToString, dsOAM.Tables(0).Rows(0).Item(Cnt))
                        Next
                        FnAssignDS(dsAcctmst, "DEP_tDepAcctMst", "APPROVE", "Y")
                        FnAssignDS(dsAcctmst, "DEP_tDepAcctMst", "REJECT", "N")
                        FnAssignDS(dsAcctmst, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                        FnAssignDS(dsAcctmst, "DEP_tAcctGuardLnk", "APPROVE", "Y")
                        FnAssignDS(dsAcctmst, "DEP_tAcctGuardLnk", "REJECT", "N")
                        FnAssignDS(dsAcctmst, "DEP_tAcctGuardLnk", "SENDTOEDIT", "N")
                        ' The nominee grid is rewritten only when its XML parses to at least one
                        ' table. dsNom is read from dsAcctmst's copy, which matches dsOM's grid at
                        ' this point.
                        If dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") <> "" Then
                            dsCHRG = New DataSet
                            dsCHRG = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml"), "")
                            If dsCHRG.Tables.Count > 0 Then
                                strNomGrdXml = dsAcctmst.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml")
                                dsNom = objTTDepr.FnXMLToDS(strNomGrdXml, "")
                                FnAssignToDS(dsNom, "APPROVE", "Y")
                                FnAssignToDS(dsNom, "REJECT", "N")
                                FnAssignToDS(dsNom, "SENDTOEDIT", "N")
                                For Cnt = 1 To dsOAM.Tables(0).Columns.Count - 1
                                    FnAssignToDS(dsNom, dsOAM.Tables(0).Columns(Cnt).ToString, dsOAM.Tables(0).Rows(0).Item(Cnt))
                                Next
                                ' Nominee addresses are saved separately through objAdds below,
                                ' from dsOM's unchanged grid. The column is therefore removed from
                                ' the grid sent with the account.
                                If dsNom.Tables(0).Columns.Contains("NomAddr") Then
                                    dsNom.Tables(0).Columns.Remove("NomAddr")
                                End If

                                dsAcctmst.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsNom)
                            End If
                        End If
                        If Not strdelGrdDtls = "" Then
                            dsAcctmst.Tables("TBLCONTROL").Rows(0).Item("NominDtls_DelRows") = objTTDepr.FnXMLInAttrFrmt(dsdelGrdDtls)
                        End If
                        ' This reads row 0 of Dep_tAcctCharges, so the stored copy needs at least
                        ' one charge row. An empty ChargeID leaves the charge table as stored.
                        strchrgid = dsOM.Tables("Dep_tAcctCharges").Rows(0).Item("ChargeID")
                        If Not strchrgid = "" Then
                            dsAcctmst.Tables.Remove("Dep_tAcctCharges")
                            ' Each ID becomes one approved row. For example, "C1|C2" gives two
                            ' rows, each with APPROVE "Y", REJECT and SENDTOEDIT "N", strDatetime
                            ' and strUsrID. The stored table is removed first so the new table can
                            ' take its name.
                            stravrgid = Split(strchrgid, "|")
                            With dtTblCharges.Columns
                                .Add("ChargeID", Type.GetType("System.String"))
                                .Add("APPROVE", Type.GetType("System.String"))
                                .Add("SENDTOEDIT", Type.GetType("System.String"))
                                .Add("REJECT", Type.GetType("System.String"))
                                .Add("LSTAPPRVDDT", Type.GetType("System.String"))
                                .Add("LSTAPPRVDBY", Type.GetType("System.String"))
                            End With
                            For Cnt = 0 To stravrgid.Length - 1
                                dprow = dtTblCharges.NewRow
                                dtTblCharges.Rows.Add(dprow)
                                ' Rows(Cnt) is the row just added, because the table starts empty
                                ' and gains one row per pass.
                                With dtTblCharges.Rows(Cnt)
                                    .Item("ChargeID") = stravrgid(Cnt)
                                    .Item("APPROVE") = "Y"
                                    .Item("SENDTOEDIT") = "N"
                                    .Item("REJECT") = "N"
                                    .Item("LSTAPPRVDDT") = strDatetime
                                    .Item("LSTAPPRVDBY") = strUsrID
                                End With
                            Next
                            dtTblCharges.TableName = "Dep_tAcctCharges"
                            dsAcctmst.Tables.Add(dtTblCharges)
                        End If
                        ' The TBLCONTROL copy is made only to read its param column. The dataset
                        ' is then replaced by the parsed interest parameter XML, which receives
                        ' the audit columns and is serialized in element format.
                        dsTblcontrolStore = New DataSet
                        dttblcontrol = New DataTable
                        dttblcontrol = dsOM.Tables("TBLCONTROL").Copy
                        dsTblcontrolStore.Tables.Add(dttblcontrol)
                        strTempRateIDParam = dsTblcontrolStore.Tables("TBLCONTROL").Rows(0).Item("param")

                        dsTblcontrolStore = objTTDepr.FnXMLToDS(strTempRateIDParam, "")

                        For ColCnt = 1 To dsOAM.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsTblcontrolStore, dsOAM.Tables(0).Columns(ColCnt).ToString, dsOAM.Tables(0).Rows(0).Item(ColCnt))
                        Next

                        '-----------------------------------
                        '  Call Function to Updatre Interest param  to the database
                        '-----------------------------------
                        strTempRateIDParam = objTTDepr.FnXMLInEltFrmt(dsTblcontrolStore)

                        ' Fetches the product-level interest parameters. Their XML is passed
                        ' unchanged to FnUpdActIntParam, and their first row supplies IntRateType,
                        ' so an empty result fails at that read.
                        StrLclRet = objparam.FnGetPrdIntParam(strUnqID, strprid, "", "")

                        '15040 'store the existing records in History Table'
                        dsFD = New DataSet
                        dsFD = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                        strADDMemoNo = objTTDepr.FnDSToXML(dsFD)
                        '15040 'End'

                        strIntRateType = dsFD.Tables(0).Rows(0).Item("IntRateType")

                        ' "-1" means the account interest parameters were stored. Any other value
                        ' skips the rate, account, address and pending-entry steps and is returned
                        ' as it is, with no process message.
                        StrLclRet = objparam.FnUpdActIntParam(strUnqID, BrID, strprid, strTempRateIDParam, strADDMemoNo, strAcctid, strOPRTN, "Y")
                        '-----------------------------------
                        '  check for the updation of Interest param is successful or not
                        '-----------------------------------
                        If StrLclRet(0) = "-1" Then
                            ' Fetches credit interest details for the product and account currency
                            ' as of the deposit date. A "1" result returns two tables: a header
                            ' and its detail rows.
                            StrLclRet = objparam.FnFetchIntDetl(strUnqID, strprid, AcctPSCrAcctCy, "CRDT", strDepDt)
                            If StrLclRet(0) = "1" Then
                                dsint = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                                dsint.Tables(0).TableName = "IRHDR"
                                dsint.Tables(1).TableName = "IRDET"
                                ' The header is moved into its own dataset so that only it
                                ' receives the audit and approval columns. It is then added back
                                ' after IRDET, so the XML lists IRDET before IRHDR.
                                dt = dsint.Tables(0).Copy
                                dsintparam = New DataSet
                                dsint.Tables.Remove("IRHDR")
                                dsintparam.Tables.Add(dt)

                                For ColCnt = 1 To dsOAM.Tables(0).Columns.Count - 1
                                    FnAssignToDS(dsintparam, dsOAM.Tables(0).Columns(ColCnt).ToString, dsOAM.Tables(0).Rows(0).Item(ColCnt))
                                Next
                                FnAssignToDS(dsintparam, "Approve", "Y")
                                FnAssignToDS(dsintparam, "Reject", "N")
                                FnAssignToDS(dsintparam, "SendToEdit", "N")
                                FnAssignToDS(dsintparam, "CrtdDt", strDatetime)
                                FnAssignToDS(dsintparam, "CrtdBy", strUsrID)
                                dt = dsintparam.Tables(0).Copy
                                dsint.Tables.Add(dt)
                                Xmlstr = objTTDepr.FnDSToXML(dsint)
                                '15040 - Fd Roll-Overs (No interest Rollover)
                                StrLclRet = objparam.FnINSRateDetl(strUnqID, Xmlstr, BrID, strprid, strAcctid, AcctPSCrAcctCy, StrIntDev, strIntDevPerc, strHdnPrdSpRateID, _
                                                                   strIntRateType, strDepDt, 0, strPrdMnth, strPrdDays, strDepAmt, lastapprvddt, lastapprvdby)
                                'End Now

                            Else
                                ' Finding no interest details counts as success, so the account
                                ' master is still updated, just without a rate insertion.
                                StrLclRet(0) = "-1"
                            End If

                            If StrLclRet(0) = "-1" Then

                                ' The account master update takes dsAcctmst together with the
                                ' current messages. A 0 status stops here: strRet gets "0" and
                                ' dsOM's XML and is returned in place of StrLclRet.
                                strUpdRet = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAcctmst, StrErrMsg), AllowOverride)
                                If strUpdRet(0) = 0 Then
                                    StrErrMsg = strUpdRet(1)
                                    strRet(0) = "0"
                                    strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                    Return strRet
                                Else
                                    ' On success, StrErrMsg takes the update's text, and StrLclRet
                                    ' keeps the "-1" from the rate step.
                                    StrErrMsg = strUpdRet(1)
                                End If

                            End If

                            If StrLclRet(0) = "-1" Then
                                If dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") <> "" Then
                                    dsCHRG = New DataSet
                                    dsCHRG = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml"), "")
                                    If dsCHRG.Tables.Count > 0 Then
                                        dsDetls = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml"), "")
                                        ' dsDetls and dsNom come from the same grid XML, so the
                                        ' NominID at index Cnt belongs to the address in the same
                                        ' row.
                                        For Cnt = 0 To dsDetls.Tables(0).Rows.Count - 1
                                            If dsDetls.Tables(0).Columns.Contains("NomAddr") Then
                                                If dsDetls.Tables(0).Rows(Cnt).Item("NomAddr") <> "" Then
                                                    dsAdds = New DataSet
                                                    ' Each nominee address is keyed by type "NOM", the
                                                    ' nominee ID and sequence 1, then receives the audit
                                                    ' columns and is saved with mode "A".
                                                    FnAssignAddsToDS(dsAdds, "NOM", dsNom.Tables(0).Rows(Cnt).Item("NominID"), 1, dsDetls.Tables(0).Rows(Cnt).Item("NomAddr"), strDatetime, strUsrID, strOPRTN, "")
                                                    For Cntr = 1 To dsOAM.Tables(0).Columns.Count - 1
                                                        FnAssignToDS(dsAdds, dsOAM.Tables(0).Columns(Cntr).ToString, dsOAM.Tables(0).Rows(0).Item(Cntr))
                                                    Next
                                                    ' The first failed nominee address write stops the
                                                    ' loop, and its "0" reaches the status checks below.
                                                    StrLclRet = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAdds), "Y", "A")
                                                    If StrLclRet(0) <> "-1" Then Exit For
                                                End If
                                            End If
                                        Next

                                    End If
                                End If
                                ' The account-level address is written only when the nominee
                                ' addresses were, AcctLvlAddr is "Y" and ApplnAddr is non-empty. It
                                ' is keyed by the screen key with type "DepCus".
                                If StrLclRet(0) = "-1" AndAlso dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("AcctLvlAddr") = "Y" Then
                                    If dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr") <> "" Then
                                        dsCusAdds = objTTDepr.FnXMLToDS(dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr"), "")
                                        dsAdds = New DataSet

                                        FnAssignAddsToDS(dsAdds, "DepCus", strScrMVal, 1, dsOM.Tables("TBLCONTROL").Rows(0).Item("ApplnAddr"), strDatetime, strUsrID, strOPRTN, "")

                                        For Cntr = 1 To dsOAM.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdds, dsOAM.Tables(0).Columns(Cntr).ToString, dsOAM.Tables(0).Rows(0).Item(Cntr))
                                        Next
                                        StrLclRet = objAdds.FuncSetToDB(strUnqID, objTTDepr.FnXMLInAttrFrmt(dsAdds), "Y", strOPRTN)
                                    End If
                                End If
                            End If
                            ' Manual approval finishes by deleting the pending entry, giving P003
                            ' on success and E002 on failure. A failed deletion also leaves slot 0
                            ' not "-1", so FnApprove rolls back. Automatic approval leaves
                            ' RtrMsgNo empty.
                            If StrLclRet(0) = "-1" Then
                                If IsAutoApprove = "N" Then
                                    StrLclRet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)

                                    If StrLclRet(0) = "-1" Then
                                        RtrMsgNo = "P003"
                                    Else
                                        RtrMsgNo = "E002"
                                    End If
                                End If
                            Else
                                RtrMsgNo = "E002"
                            End If
                        End If
                    ElseIf StrLclRet(0) = "2" Then
                        ' Code "2" gives P014 and forces slot 0 to "0". Codes "3" and "5" keep
                        ' their own value in slot 0, which FnApprove also treats as failure.
                        RtrMsgNo = "P014"
                        StrLclRet(0) = "0"
                    ElseIf StrLclRet(0) = "3" Then
                        RtrMsgNo = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        ' For "4", the dependent checks and the child approval run again. A result
                        ' other than "-1" returns its errors with slot 0 of strRet set to "0".
                        ' Maker-checker always ends with V040, refused: the rejected entry stays.
                        StrLclRet = objDAL.FnsDEPChkChildApprove(strUnqID, BrID, strprid, strAcctid)
                        If StrLclRet(0) = "0" Then
                            DsVald = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                            For IntVald = 0 To DsVald.Tables(0).Rows.Count - 1
                                strerrmsg1 = objTTDepr.FNReadResource(DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), strLang, "MSG")
                                Dim strStatus As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsVald.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(IntVald).Item("ERRORNO"), "ERROR", strStatus, "")
                                StrLclRet(0) = "0"
                            Next
                        End If
                        ' FnChkChildApproval runs even when the checks above produced errors. Slot
                        ' 1 then replaces StrErrMsg instead of being appended, and slot 1 is
                        ' overwritten with dsOM's XML.
                        FnChkChildApproval(strUnqID, dsOM, StrLclRet)
                        If Not StrLclRet(0) = "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            strRet(0) = "0"
                        End If
                        If IsAutoApprove = "N" Then
                            If StrLclRet(0) = "-1" Then
                                StrLclRet(0) = "0"
                                RtrMsgNo = "V040"
                            End If
                            RtrMsgNo = "V040"
                        End If
                    ElseIf StrLclRet(0) = "5" Then
                        ' Code "5" gives P008. Any other code leaves RtrMsgNo empty and adds no
                        ' message.
                        RtrMsgNo = "P008"
                    End If
                End With

                ' An empty code adds nothing. Otherwise the code and its resource text are
                ' appended as a PROCESS message.
                If RtrMsgNo = "" Then
                    StrErrMsg = StrErrMsg
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, RtrMsgNo, "PROCESS", objTTDepr.FNReadResource(RtrMsgNo, strLang, "MSG"), "")
                End If
            End If

            ' The caller commits only when slot 0 of this array is "-1".
            Return StrLclRet
        Catch ex As Exception
            ' Exceptions are passed up unchanged, so FnApprove's Catch can roll back.
            Throw
        End Try
    End Function


End Class
End Namespace
