' Loads the data an account screen needs for the modes "N", "M" and "V" held in strOPRTN, and
' returns a two-element array holding a status and XML. The request XML is parsed into the shared
' dsOM, and the product group is looked up into strgroupID before anything else, because the rate
' query and most control settings branch on it. Modes "M" and "N" first try the unauthorised table
' through objUnAuth; otherwise the account is read through objDAL and dsOM is rebuilt as a
' "DETAIL" DataSet from detached table copies, enriched with nominee, address, charge, interest
' and description data. Control states go through FnTaskGroup and screen values into ColnEntVar.
' ID generation and approved-account locking come after that, so the last FuncSetXMLString call
' sees the edits made above.
#Region " Imports "

Imports OM_DEPOSITS.DEPOSITS_OM.DEP_BLConst
Imports THEMEPROCBS

#End Region

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

#Region " Local Function "

    'TTD6934 Nominee address should display only active address(20-03-2012)
#Region "Fetch Details on load of Screen"
    ''' <param name="strUnqID">Occurs when Call Fetch Details function</param>
    ''' <param name="XMLstr">Occurs when Call Fetch Details function</param>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        ' Nominee branch ID, taken from the first nominee row when nominee links exist. It is then
        ' passed to FnGetAcctbrDescFld; when no nominee links were loaded it is still Nothing at
        ' that call.
        Dim strBr_ID As String
        ' The Catch below closes the connection keyed by strUnqID and rethrows, so a failure at
        ' any step reaches the caller with its original stack.
        Try
            ' Result array: element 0 is the status and element 1 the XML, filled by the status
            ' mapping at the end of the function.
            Dim strArrGroupAdd(2) As String
            ' Carries the status and XML of each lookup in turn. It is overwritten by the
            ' unauthorised fetch, the account read and the DDC lookup, and its element 0 decides
            ' the final status mapping.
            Dim strReadEntity(2) As String
            ' Address lookup result. Element 0 also gates the rebuild of dsOM, so the address
            ' branches below leave it at "-1".
            Dim strArrAdd(2) As String
            Dim dsAddDetl As New DataSet

            Dim dsAcct As New DataSet
            Dim dsAdd As New DataSet
            Dim dsDDCNo As New DataSet
            Dim dsParam As New DataSet
            Dim ITEMval As Integer
            ' Local tables start empty under their database names and are replaced by copies of
            ' the request tables before use. Copies are needed because a DataTable can belong to
            ' only one DataSet, and these tables are later added to a new dsOM.
            Dim dtDepAcctMst As New DataTable("DEP_tDepAcctMst")
            Dim dtCusMst As New DataTable("CUS_tCusMst")
            Dim dtPrdIntRateDetl As New DataTable("DEP_tPrdIntRateDetl")
            Dim dtApplantNomneeDetl As New DataTable("DEP_tApplntNomneeDetl")
            ' Working copy for the nominee grid. It is given the same table name as the plain
            ' nominee table, but it is renamed to "ITEMDET" before it is serialised.
            Dim dtApplantNomneeDetl_Grp As New DataTable("DEP_tApplntNomneeDetl")
            Dim dtAcctNominLnk As New DataTable("DEP_tAcctNominLnk")
            Dim dtAcctCharges As New DataTable("Dep_tAcctCharges")
            Dim dtAcctGuardLnk As New DataTable("DEP_tAcctGuardLnk")

            Dim dtNominGuardnLnk As New DataTable("DEP_tNominGuardnLnk")
            Dim dtSamAddDetl As New DataTable("SAM_tAddDetl")
            Dim dtTBLCON As New DataTable("TBLCONTROL")
            Dim dtTBLDEF As New DataTable("TBLCONTROLDEF")
            Dim dtTBLTASK As New DataTable("TBLOMTASK")
            ' Status array for the record-status lookup done in modes "M" and "V".
            Dim strReadRecStatus(2) As String

#Region "View CleaR all Local Variables "
            Dim strBrID As String
            Dim strProdID As String
            Dim strAcctID As String
            Dim strCusID As String
            Dim Guard_ID As String
#End Region

#Region "Read XML"
            ' Fills ColnEntVar and dsOM from the incoming XML against XMLSchema. Every later step
            ' reads the first rows of dsOM's tables, so the request must carry those tables with
            ' at least one row each, or the indexing below throws.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
#End Region

            Dim dsDesc As New DataSet
            Dim strReadDescEntity(2) As String
            Dim AcctBrID As String

            ' The branch, product and account IDs from the request form the key for the
            ' unauthorised fetch, the account read, the interest lookups and the description
            ' lookups.
            strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
            strProdID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
            strAcctID = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")

            ' Pipe-joined screen key, for example branch "001", product "SB01" and account "123"
            ' give "001|SB01|123". It is used for the unauthorised fetch, the account-level
            ' address view and the record-status entity call.
            strScrMVal = strBrID & "|" & strProdID & "|" & strAcctID
            ' Detached copies of the request tables are the defaults that go into the rebuilt
            ' dsOM. Tables that the account read does not replace (nominee details, nominee links,
            ' guardian links, TBLCONTROLDEF, TBLOMTASK) reach the output unchanged.
            dtDepAcctMst = dsOM.Tables("DEP_tDepAcctMst").Copy
            dtApplantNomneeDetl = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
            dtTBLCON = dsOM.Tables("TBLCONTROL").Copy
            dtAcctNominLnk = dsOM.Tables("DEP_tAcctNominLnk").Copy
            dtTBLDEF = dsOM.Tables("TBLCONTROLDEF").Copy
            dtNominGuardnLnk = dsOM.Tables("DEP_tNominGuardnLnk").Copy
            dtAcctCharges = dsOM.Tables("Dep_tAcctCharges").Copy
            dtTBLTASK = dsOM.Tables("TBLOMTASK").Copy
            dtCusMst = dsOM.Tables("CUS_tCusMst").Copy
            dtAcctGuardLnk = dsOM.Tables("DEP_tAcctGuardLnk").Copy
            ' The operating branch comes from the session entity "evBrId", not from the request
            ' row, and is used as the branch for the unauthorised fetch and the record-status
            ' call.
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' This writes to the request's own TBLCONTROL row after dtTBLCON was copied, so the
            ' copy does not get it. The rebuild blocks set OprtnBranch again on the table they
            ' place in dsOM.
            dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid


            ' strgroupID is a class-level field read throughout the method. When the lookup does
            ' not return "-1", it keeps whatever value it held before this call.
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            If strgroup(0) = "-1" Then
                ' The group XML is turned into a DataSet and the first row's GroupID is used. The
                ' code compares it with "SB", "NOSB", "FD" and "RD".
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
            End If
            'Retrieve from Umautorized table if record exists
            If strOPRTN = "M" Or strOPRTN = "N" Then
                ' Looks for an unauthorised record of this account under the screen key and
                ' operating branch. Status "-1" means element 1 holds XML for a record found.
                strReadEntity = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                If strReadEntity(0) = "-1" Then
                    ' The found record goes through FnChkRtnDS together with the original XML and
                    ' mode. Its result becomes the status the rest of the method tests, so a "-1"
                    ' from it skips the base-table reads below.
                    strReadEntity = FnChkRtnDS(strUnqID, objTTDepr.FnXMLToDS(strReadEntity(1), ""), XMLstr, strOPRTN)
                End If
            End If

            ' In mode "N" the stored account is read only when the unauthorised lookup returned
            ' status "0". With any other status this block is skipped and the final mapping works
            ' from FnChkRtnDS's result.
            If strOPRTN = "N" And strReadEntity(0) = "0" Then
                ' The last argument is passed empty. Status "-1" means element 1 holds the account
                ' XML, which brings the account master, the customer master and, when present, the
                ' guardian, nominee and charge tables.
                strReadEntity = objDAL.FnsDEPSelAcctMst(strUnqID, strOPRTN, strMnuID, strBrID, strProdID, strAcctID, "")
                If strReadEntity(0) = "-1" Then
                    dsAcct = objTTDepr.FnXMLToDS(strReadEntity(1), "")
                    ' The fetched account master replaces the request's copy, and the name is set
                    ' again so the table keeps "DEP_tDepAcctMst" when added to the rebuilt dsOM.
                    dtDepAcctMst = dsAcct.Tables("DEP_tDepAcctMst").Copy
                    dtDepAcctMst.TableName = "DEP_tDepAcctMst"
                    ' The customer ID drives the customer address lookup used when the account has
                    ' no account-level address.
                    strCusID = dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("CusID")

                    ' The account branch falls back to the request branch when the result has no
                    ' AcctBrID column. It is later passed to FnGetAcctbrDescFld.
                    If dsAcct.Tables("DEP_tDepAcctMst").Columns.Contains("AcctBrID") Then
                        AcctBrID = dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("AcctBrID")
                    Else
                        AcctBrID = strBrID
                    End If

                    ' Writes a newly generated account ID into the fetched DataSet row.
                    ' dtDepAcctMst was copied before this line, so the copy keeps the fetched ID;
                    ' the ID that ends up in dsOM is generated again in the mode "N" block further
                    ' down.
                    dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = FnGenID(strUnqID, strprid, strBrID)
                    ' The customer table arrives as "Cus_tCusMst" and is renamed to "CUS_tCusMst"
                    ' to match the name used in the request and the output. DataSet table lookup
                    ' ignores case when the name is unique, which lets the read succeed.
                    dtCusMst = dsAcct.Tables("Cus_tCusMst").Copy
                    dtCusMst.TableName = "CUS_tCusMst"

                    ' The fetched guardian link replaces the request copy only for a "MINACCT"
                    ' account. UCase makes the test case-insensitive, for example "minacct"
                    ' matches. For other account types the request's guardian table stays.
                    If dsAcct.Tables.Contains("DEP_tAcctGuardLnk") Then
                        If UCase(dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT" Then
                            dtAcctGuardLnk = dsAcct.Tables("DEP_tAcctGuardLnk").Copy
                            ' Guard_ID is read from the first guardian row, so a "MINACCT" account
                            ' whose guardian table has no rows throws here.
                            Guard_ID = dsAcct.Tables("DEP_tAcctGuardLnk").Rows(0)("GuardBrID")
                            dtAcctGuardLnk.TableName = "DEP_tAcctGuardLnk"
                        End If
                    End If
                    ' The nominee grid is built only when the result has nominee links. It then
                    ' expects DEP_tApplntNomneeDetl to be present with at least one row, because
                    ' the nominee branch is read from its first row.
                    If dsAcct.Tables.Contains("DEP_tAcctNominLnk") Then

                        dtApplantNomneeDetl_Grp = dsAcct.Tables("DEP_tApplntNomneeDetl").Copy
                        strBr_ID = dsAcct.Tables("DEP_tApplntNomneeDetl").Rows(0)("Nomin_BrID")
                        dtApplantNomneeDetl_Grp.TableName = "DEP_tApplntNomneeDetl"
                        ' Three string columns are added to the grid copy to hold the relation and
                        ' IfExists flag from the link table and each nominee's address as XML.
                        dtApplantNomneeDetl_Grp.Columns.Add("NominReln", Type.GetType("System.String"))
                        dtApplantNomneeDetl_Grp.Columns.Add("IfExists", Type.GetType("System.String"))
                        dtApplantNomneeDetl_Grp.Columns.Add("NomAddr", Type.GetType("System.String"))

                        ' Rows are matched by position: grid row i takes its values from link row
                        ' i. This assumes the link table lists nominees in the same order and has
                        ' at least as many rows; fewer link rows would throw.
                        For ITEMval = 0 To dtApplantNomneeDetl_Grp.Rows.Count - 1
                            dtApplantNomneeDetl_Grp.Rows(ITEMval)("NominReln") = dsAcct.Tables("DEP_tAcctNominLnk").Rows(ITEMval)("NominReln")
                            dtApplantNomneeDetl_Grp.Rows(ITEMval)("IfExists") = dsAcct.Tables("DEP_tAcctNominLnk").Rows(ITEMval)("IfExists")
                            ' Each nominee's address is fetched by NominID with type "NOM". When
                            ' the status is not "-1", that row's NomAddr stays empty and the loop
                            ' goes on.
                            strArrAdd = objAdds.FuncFetchAddDetail(strUnqID, dsAcct.Tables("DEP_tAcctNominLnk").Rows(ITEMval)("NominID"), "NOM", "")
                            If strArrAdd(0) = "-1" Then
                                dsAdd = New DataSet
                                dsAdd = objTTDepr.FnXMLToDS(strArrAdd(1), "")
                                ' The nominee's address DataSet is stored as attribute-format XML
                                ' inside one cell, so the grid XML nests each address in its
                                ' nominee row.
                                dtApplantNomneeDetl_Grp.Rows(ITEMval)("NomAddr") = objTTDepr.FnXMLInAttrFrmt(dsAdd) 'TTD6934
                            End If
                        Next

                        ' The table is renamed "ITEMDET" and placed in a DataSet named
                        ' "NewDataSet", so the serialised grid uses those element names when
                        ' stored in TBLCONTROL.
                        dtApplantNomneeDetl_Grp.TableName = "ITEMDET"
                        dsAddDetl = New DataSet("NewDataSet")
                        dsAddDetl.Tables.Add(dtApplantNomneeDetl_Grp)
                        dtTBLCON.Rows(0)("NominDtls_GrdXml") = (objTTDepr.FnXMLInAttrFrmt(dsAddDetl))
                    End If

                    ' AcctLvlAddr "Y" takes the address stored against the account under the
                    ' screen key with type "DepCus". Any other value takes the customer's address
                    ' by CusID with type "Cus".
                    If dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("AcctLvlAddr") = "Y" Then

                        strArrAdd = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "DepCus", "1")

                        If strArrAdd(0) = "-1" Then

                            dsAdd = New DataSet
                            dsAdd = objTTDepr.FnXMLToDS(strArrAdd(1), "")
                            ' The first address row is marked STATUS "U" on the account-level
                            ' path, against "I" on the customer path, so the two sources can be
                            ' told apart in ApplnAddr.
                            dsAdd.Tables(0).Rows(0).Item("STATUS") = "U"
                            dtTBLCON.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsAdd)
                        Else
                            ' When the address view fails, element 0 is still forced to "-1". Both
                            ' address branches therefore leave it at "-1", and the rebuild below
                            ' runs even without an address.
                            strArrAdd(0) = "-1"
                        End If
                    Else

                        strArrAdd = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "Cus", "")
                        If strArrAdd(0) = "-1" Then
                            dsAdd = New DataSet
                            dsAdd = objTTDepr.FnXMLToDS(strArrAdd(1), "")
                            ' PURPOSE and ID are dropped from the customer address before it is
                            ' serialised. The fetched address must have both columns, or Remove
                            ' throws.
                            dsAdd.Tables(0).Columns.Remove("PURPOSE")
                            dsAdd.Tables(0).Columns.Remove("ID")
                            dsAdd.Tables(0).Rows(0).Item("STATUS") = "I"
                            dtTBLCON.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsAdd)
                        Else
                            strArrAdd(0) = "-1"
                        End If
                    End If

                    ' Charge IDs from the first column of each fetched charge row are appended to
                    ' ChargeId in the first row of the request's charge table. For rows "C1", "C2"
                    ' and "C3" the appended text is "C1|C2|C3", with a pipe after every ID except
                    ' the last.
                    If dsAcct.Tables.Contains("Dep_tAcctCharges") Then
                        For k As Integer = 0 To dsAcct.Tables("Dep_tAcctCharges").Rows.Count - 1
                            If dsAcct.Tables("Dep_tAcctCharges").Rows.Count - 1 = k Or dsAcct.Tables("Dep_tAcctCharges").Rows.Count = 1 Then
                                ' The += appends to whatever ChargeId already held, so the request
                                ' must supply a first charge row. Its existing value is kept in
                                ' front of the joined IDs.
                                dtAcctCharges.Rows(0).Item("ChargeId") += dsAcct.Tables("Dep_tAcctCharges").Rows(k).Item(0)
                            Else
                                dtAcctCharges.Rows(0).Item("ChargeId") += dsAcct.Tables("Dep_tAcctCharges").Rows(k).Item(0) + "|"
                            End If
                        Next
                        dtAcctCharges.TableName = "Dep_tAcctCharges"
                    End If


                    ' Interest parameters for the account are stored in TBLCONTROL "param" as
                    ' ITEMDET-named XML. If the lookup fails, "param" keeps its request value.
                    strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strProdID, strAcctID)

                    If strAccparam(0) = "-1" Then
                        dsParam = objTTDepr.FnXMLToDS(strAccparam(1), "")
                        dsParam.Tables(0).TableName = "ITEMDET"
                        dtTBLCON.Rows(0)("param") = objTTDepr.FnXMLInAttrFrmt(dsParam)
                    End If


                    ' The gate is met whenever this point is reached, because both address
                    ' branches leave element 0 at "-1". A new dsOM then replaces the parsed
                    ' request with the ten tables in this order.
                    If strArrAdd(0) = "-1" Then
                        ' The old dsOM is discarded here; from now on, reads through dsOM reach
                        ' the copies added below.
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtDepAcctMst)
                        dsOM.Tables.Add(dtCusMst)
                        dsOM.Tables.Add(dtTBLCON)
                        dsOM.Tables.Add(dtAcctGuardLnk)
                        dsOM.Tables.Add(dtApplantNomneeDetl)
                        dsOM.Tables.Add(dtAcctNominLnk)
                        dsOM.Tables.Add(dtNominGuardnLnk)
                        dsOM.Tables.Add(dtAcctCharges)
                        dsOM.Tables.Add(dtTBLDEF)
                        dsOM.Tables.Add(dtTBLTASK)
                        dsOM.DataSetName = "DETAIL"
                        ' OprtnBranch is set again because dtTBLCON was copied before it was first
                        ' assigned.
                        dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid

                        ' In modes other than "V", the rate is looked up for the product with the
                        ' row's deposit date, deviation and special rate. SB and NOSB pass "0" for
                        ' period and amount, FD passes PerdMnth, PerdDays and DepAmt, and RD
                        ' passes PerdMnth only. strIntRate is not reset, so a group outside these
                        ' four keeps its earlier value.
                        If strOPRTN <> "V" Then
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", "0", "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                            ElseIf strgroupID = "FD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                            ElseIf strgroupID = "RD" Then
                                strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                            End If
                        Else
                            ' Mode "V" asks for the rate stored against the existing account
                            ' instead. The three group branches make the same call; a group
                            ' outside them leaves strIntRate unchanged.
                            If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, strAcctID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))

                            ElseIf strgroupID = "FD" Then
                                strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, strAcctID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))

                            ElseIf strgroupID = "RD" Then
                                strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, strAcctID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))

                            End If
                        End If

                        ''Condition to Enable/Disable Settlement Details
                        If strOPRTN <> "V" Then
                            ' HdnSettlemt becomes "N" for SB and "Y" for FD, RD or any other group
                            ' outside NOSB. NOSB and mode "V" leave the TBLCONTROL value as it
                            ' came in.
                            If strgroupID <> "NOSB" Then
                                If strgroupID = "SB" Then
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "N"
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "Y"
                                End If
                            End If
                        End If

                        ''Condition to Enable/Disable DDCNO
                        If strOPRTN <> "V" Then
                            ' The DDC lookup reuses strReadEntity and overwrites the account-read
                            ' status. That is why element 0 is set back to "-1" after the control
                            ' setup.
                            strReadEntity = objDAL.FnGetDDCNo(strUnqID, strprid)
                            If strReadEntity(0) = "-1" Then
                                dsDDCNo = objTTDepr.FnXMLToDS(strReadEntity(1), "")
                                ' Statuses "-1" and "0" both copy IsDDCReq from the result's first
                                ' row into TBLCONTROL IsDDCNo. Other statuses leave IsDDCNo as it
                                ' came in.
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")

                            ElseIf strReadEntity(0) = 0 Then
                                dsDDCNo = objTTDepr.FnXMLToDS(strReadEntity(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")

                            End If

                        End If

                        ' strIntRate(0) is compared with the number -1, so VB converts the string
                        ' for the comparison; "-1" matches. When the rate lookup returned another
                        ' status, ROI keeps its request value.
                        If strIntRate(0) = -1 Then
                            dsIntRate = New DataSet
                            dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")


                            ' HDNROI, a field outside this method, keeps the serialised rate even
                            ' when the result has no tables and ROI is set to "0.00".
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                            Else
                                ' "0.00" is stored when the rate XML parsed into a DataSet with no
                                ' tables.
                                dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"

                            End If
                        End If
                    End If
                    ''Function call to get Desc Fields
                    strReadDescEntity = objDAL.FnGetDescFld(strUnqID, strBrID, strProdID, strAcctID)
                    ' The description lookup adds the DBrID and DAcctID columns but fills only
                    ' DBrID, from BrName. Adding a column that already exists throws, so the
                    ' account table must not carry these names already.
                    If strReadDescEntity(0) = "-1" Then
                        dsDesc = objTTDepr.FnXMLToDS(strReadDescEntity(1), "")
                        dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DBrID")
                        dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctID")
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DBrID") = dsDesc.Tables(0).Rows(0).Item("BrName")
                    End If
                    ' The account-branch description uses AcctBrID together with the nominee
                    ' branch. The result's AcctBrID column fills the new DAcctBrID column.
                    strReadDescEntity = objDAL.FnGetAcctbrDescFld(strUnqID, AcctBrID, strBr_ID)
                    If strReadDescEntity(0) = "-1" Then
                        dsDesc = objTTDepr.FnXMLToDS(strReadDescEntity(1), "")
                        dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctBrID")
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DAcctBrID") = dsDesc.Tables(0).Rows(0).Item("AcctBrID")
                    End If


                    If strgroupID = "FD" Or strgroupID = "RD" And Not strOPRTN = "V" Then

                        ' Records a task-group entry for CBOSplAcctType in dsOM; the character
                        ' flags are passed through to FnTaskGroup as they stand.
                        FnTaskGroup(dsOM, "CBOSplAcctType", "n"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)

                    End If

                    ' FntaskgroupPB receives the rebuilt dsOM for every account loaded here,
                    ' whatever its group.
                    FntaskgroupPB(dsOM)

                    'Minor TTD2323
                    If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "SLF" _
                    Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "JNTLY" _
                    Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "EOS" _
                    Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "FORS" _
                    Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "ATOU" Then
                        ' For account types "SLF", "JNTLY", "EOS", "FORS" and "ATOU"
                        ' (case-insensitive), evTaskName becomes "Show Grid" and only the
                        ' minor-applicant details group is added, plus TTNNoofAllowPersn as
                        ' described next.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                        ' This inner test compares AccType without UCase, so only the exact value
                        ' "SLF" matches, and only outside mode "V".
                        If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType") = "SLF" And (Not strOPRTN = "V") Then
                            FnTaskGroup(dsOM, "TTNNoofAllowPersn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                        FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                    Else
                        ' "MINACCT" sets evTaskName to "Minor Account" and adds the
                        ' nominee-guardian, nominee and IsMinor groups. LCHKIfExists is added only
                        ' outside mode "V".
                        If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT" Then
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Minor Account")
                            FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "LCHKIsMinor", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            If strOPRTN <> "V" Then
                                FnTaskGroup(dsOM, "LCHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            End If
                        Else
                            ' Any other account type sets "Hide Grid" and adds the same groups as
                            ' the minor case plus the minor-applicant group.
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                            If strOPRTN <> "V" Then
                                FnTaskGroup(dsOM, "LCHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            End If
                            FnTaskGroup(dsOM, "LCHKIsMinor", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                    End If

                    ' The status is forced back to "-1" because the DDC lookup may have replaced
                    ' it. The final mapping then returns the rebuilt data as loaded.
                    strReadEntity(0) = "-1"
                    ' Record-status values are written into ColnEntVar before serialising, so they
                    ' appear in the XML built next.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")


                    ' This serialisation is provisional: later steps still change dsOM, and the
                    ' XML is built again before return.
                    strReadEntity(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
            End If

            'Retrieve from base table

            If strOPRTN <> "N" Then
                ' In mode "M" the base table is read only when the unauthorised lookup returned
                ' "0". Every other mode except "N" reads it unconditionally, and in mode "V"
                ' strReadEntity has not been set before this point.
                If (strOPRTN = "M" And strReadEntity(0) = "0") Or (strOPRTN <> "M") Then
                    ' This mirrors the new-mode block, but keeps the loaded AcctID.
                    strReadEntity = objDAL.FnsDEPSelAcctMst(strUnqID, strOPRTN, strMnuID, strBrID, strProdID, strAcctID, "")
                    ' From here the steps match the mode "N" path except that no new account ID is
                    ' generated. FD also gets a CBOPayModeID group, and FntaskgroupPB runs after
                    ' the FD/RD groups rather than before.
                    If strReadEntity(0) = "-1" Then
                        dsAcct = objTTDepr.FnXMLToDS(strReadEntity(1), "")
                        dtDepAcctMst = dsAcct.Tables("DEP_tDepAcctMst").Copy
                        dtDepAcctMst.TableName = "DEP_tDepAcctMst"
                        strCusID = dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("CusID")

                        If dsAcct.Tables("DEP_tDepAcctMst").Columns.Contains("AcctBrID") Then
                            AcctBrID = dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("AcctBrID")
                        Else
                            AcctBrID = strBrID
                        End If

                        ' The customer table is renamed to the casing used by the request and the
                        ' output, as in the mode "N" path.
                        dtCusMst = dsAcct.Tables("Cus_tCusMst").Copy
                        dtCusMst.TableName = "CUS_tCusMst"

                        If dsAcct.Tables.Contains("DEP_tAcctGuardLnk") Then
                            If UCase(dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT" Then
                                dtAcctGuardLnk = dsAcct.Tables("DEP_tAcctGuardLnk").Copy
                                Guard_ID = dsAcct.Tables("DEP_tAcctGuardLnk").Rows(0)("GuardBrID")
                                dtAcctGuardLnk.TableName = "DEP_tAcctGuardLnk"
                            End If

                        End If
                        ' The nominee grid is built the same way as above, matching link rows to
                        ' nominee rows by position and storing per-nominee address XML in NomAddr.
                        If dsAcct.Tables.Contains("DEP_tAcctNominLnk") Then

                            dtApplantNomneeDetl_Grp = dsAcct.Tables("DEP_tApplntNomneeDetl").Copy
                            strBr_ID = dsAcct.Tables("DEP_tApplntNomneeDetl").Rows(0)("Nomin_BrID")
                            dtApplantNomneeDetl_Grp.TableName = "DEP_tApplntNomneeDetl"
                            dtApplantNomneeDetl_Grp.Columns.Add("NominReln", Type.GetType("System.String"))
                            dtApplantNomneeDetl_Grp.Columns.Add("IfExists", Type.GetType("System.String"))
                            dtApplantNomneeDetl_Grp.Columns.Add("NomAddr", Type.GetType("System.String"))

                            For ITEMval = 0 To dtApplantNomneeDetl_Grp.Rows.Count - 1
                                dtApplantNomneeDetl_Grp.Rows(ITEMval)("NominReln") = dsAcct.Tables("DEP_tAcctNominLnk").Rows(ITEMval)("NominReln")
                                dtApplantNomneeDetl_Grp.Rows(ITEMval)("IfExists") = dsAcct.Tables("DEP_tAcctNominLnk").Rows(ITEMval)("IfExists")
                                strArrAdd = objAdds.FuncFetchAddDetail(strUnqID, dsAcct.Tables("DEP_tAcctNominLnk").Rows(ITEMval)("NominID"), "NOM", "")
                                If strArrAdd(0) = "-1" Then
                                    dsAdd = New DataSet
                                    dsAdd = objTTDepr.FnXMLToDS(strArrAdd(1), "")
                                    dtApplantNomneeDetl_Grp.Rows(ITEMval)("NomAddr") = objTTDepr.FnXMLInAttrFrmt(dsAdd) 'TTD6934
                                End If
                            Next
                            dtApplantNomneeDetl_Grp.TableName = "ITEMDET"
                            dsAddDetl = New DataSet("NewDataSet")
                            dsAddDetl.Tables.Add(dtApplantNomneeDetl_Grp)
                            dtTBLCON.Rows(0)("NominDtls_GrdXml") = (objTTDepr.FnXMLInAttrFrmt(dsAddDetl))
                        End If
                        ' Address selection mirrors the mode "N" path, and both branches again
                        ' leave strArrAdd(0) at "-1" so the rebuild below runs.
                        If dsAcct.Tables("DEP_tDepAcctMst").Rows(0)("AcctLvlAddr") = "Y" Then

                            strArrAdd = objAdds.FuncViewAddDetail(strUnqID, strScrMVal, "DepCus", "1")

                            If strArrAdd(0) = "-1" Then

                                dsAdd = New DataSet
                                dsAdd = objTTDepr.FnXMLToDS(strArrAdd(1), "")
                                dsAdd.Tables(0).Rows(0).Item("STATUS") = "U"
                                dtTBLCON.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsAdd)
                            Else
                                strArrAdd(0) = "-1"
                            End If
                        Else

                            strArrAdd = objAdds.FuncFetchAddDetail(strUnqID, strCusID, "Cus", "")
                            If strArrAdd(0) = "-1" Then
                                dsAdd = New DataSet
                                dsAdd = objTTDepr.FnXMLToDS(strArrAdd(1), "")
                                dsAdd.Tables(0).Columns.Remove("PURPOSE")
                                dsAdd.Tables(0).Columns.Remove("ID")
                                dsAdd.Tables(0).Rows(0).Item("STATUS") = "I"
                                dtTBLCON.Rows(0)("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsAdd)
                            Else
                                strArrAdd(0) = "-1"
                            End If
                        End If


                        ' Charge IDs are pipe-joined onto the first request charge row, as above.
                        If dsAcct.Tables.Contains("Dep_tAcctCharges") Then
                            For k As Integer = 0 To dsAcct.Tables("Dep_tAcctCharges").Rows.Count - 1
                                If dsAcct.Tables("Dep_tAcctCharges").Rows.Count - 1 = k Or dsAcct.Tables("Dep_tAcctCharges").Rows.Count = 1 Then
                                    dtAcctCharges.Rows(0).Item("ChargeId") += dsAcct.Tables("Dep_tAcctCharges").Rows(k).Item(0)
                                Else
                                    dtAcctCharges.Rows(0).Item("ChargeId") += dsAcct.Tables("Dep_tAcctCharges").Rows(k).Item(0) + "|"
                                End If
                            Next
                            dtAcctCharges.TableName = "Dep_tAcctCharges"
                        End If

                        ' Interest parameters for the loaded account go into TBLCONTROL "param" as
                        ' ITEMDET XML.
                        strAccparam = objparam.FnGetActIntParam(strUnqID, strBrID, strProdID, strAcctID)

                        If strAccparam(0) = "-1" Then
                            dsParam = objTTDepr.FnXMLToDS(strAccparam(1), "")
                            dsParam.Tables(0).TableName = "ITEMDET"
                            dtTBLCON.Rows(0)("param") = objTTDepr.FnXMLInAttrFrmt(dsParam)
                        End If


                        ' The rebuild replaces dsOM with the same ten tables in the same order,
                        ' named "DETAIL".
                        If strArrAdd(0) = "-1" Then
                            dsOM = New DataSet
                            dsOM.Tables.Add(dtDepAcctMst)
                            dsOM.Tables.Add(dtCusMst)
                            dsOM.Tables.Add(dtTBLCON)
                            dsOM.Tables.Add(dtAcctGuardLnk)
                            dsOM.Tables.Add(dtApplantNomneeDetl)
                            dsOM.Tables.Add(dtAcctNominLnk)
                            dsOM.Tables.Add(dtNominGuardnLnk)
                            dsOM.Tables.Add(dtAcctCharges)
                            dsOM.Tables.Add(dtTBLDEF)
                            dsOM.Tables.Add(dtTBLTASK)
                            dsOM.DataSetName = "DETAIL"
                            dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid

                            ' The rate lookups follow the same group and mode split as the mode
                            ' "N" path; mode "V" reads the account's stored rate.
                            If strOPRTN <> "V" Then
                                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", "0", "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                                ElseIf strgroupID = "FD" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                                ElseIf strgroupID = "RD" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), "0", "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"))

                                End If
                            Else
                                If strgroupID = "SB" Or strgroupID = "NOSB" Then
                                    strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, strAcctID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))

                                ElseIf strgroupID = "FD" Then
                                    strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, strAcctID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))

                                ElseIf strgroupID = "RD" Then
                                    strIntRate = objparam.FnGetAcctROI(strUnqID, strBrID, strprid, strAcctID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"))

                                End If
                            End If

                            ''Condition to Enable/Disable Settlement Details
                            If strOPRTN <> "V" Then
                                If strgroupID <> "NOSB" Then
                                    If strgroupID = "SB" Then
                                        dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "N"
                                    Else
                                        dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "Y"
                                    End If
                                End If
                            End If

                            ''Condition to Enable/Disable DDCNO
                            If strOPRTN <> "V" Then
                                ' The DDC lookup again overwrites strReadEntity; the reset to "-1"
                                ' further down restores the loaded status.
                                strReadEntity = objDAL.FnGetDDCNo(strUnqID, strprid)
                                If strReadEntity(0) = "-1" Then
                                    dsDDCNo = objTTDepr.FnXMLToDS(strReadEntity(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")

                                ElseIf strReadEntity(0) = 0 Then
                                    dsDDCNo = objTTDepr.FnXMLToDS(strReadEntity(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDCNo.Tables(0).Rows(0)("IsDDCReq")

                                End If

                            End If

                            ' The numeric comparison with -1 accepts the string status "-1". An
                            ' empty rate DataSet yields ROI "0.00".
                            If strIntRate(0) = -1 Then
                                dsIntRate = New DataSet
                                dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")


                                HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                If dsIntRate.Tables.Count > 0 Then
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = HDNROI
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"

                                End If
                            End If

                        End If
                        ''Function call to get Desc Fields
                        strReadDescEntity = objDAL.FnGetDescFld(strUnqID, strBrID, strProdID, strAcctID)
                        ' Description columns are added to the rebuilt account table; only DBrID
                        ' gets a value.
                        If strReadDescEntity(0) = "-1" Then
                            dsDesc = objTTDepr.FnXMLToDS(strReadDescEntity(1), "")
                            dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DBrID")
                            dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctID")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DBrID") = dsDesc.Tables(0).Rows(0).Item("BrName")

                        End If
                        ' The account-branch description uses the account branch and the nominee
                        ' branch read above.
                        strReadDescEntity = objDAL.FnGetAcctbrDescFld(strUnqID, AcctBrID, strBr_ID)
                        If strReadDescEntity(0) = "-1" Then
                            dsDesc = objTTDepr.FnXMLToDS(strReadDescEntity(1), "")
                            dsOM.Tables("DEP_tDepAcctMst").Columns.Add("DAcctBrID")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DAcctBrID") = dsDesc.Tables(0).Rows(0).Item("AcctBrID")
                        End If
                        If strgroupID = "FD" Or strgroupID = "RD" And Not strOPRTN = "V" Then

                            FnTaskGroup(dsOM, "CBOSplAcctType", "n"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)
                            ' Only the FD group adds the CBOPayModeID entry here.
                            If strgroupID = "FD" Then
                                FnTaskGroup(dsOM, "CBOPayModeID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            End If

                        End If

                        'Minor TTD2323
                        FntaskgroupPB(dsOM)

                        ' The account-type branches are the same as in the mode "N" path: the grid
                        ' state goes into evTaskName, and the minor and nominee groups are set by
                        ' AccType.
                        If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "SLF" _
                        Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "JNTLY" _
                        Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "EOS" _
                        Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "FORS" _
                        Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "ATOU" Then
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                            If dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType") = "SLF" And (Not strOPRTN = "V") Then
                                FnTaskGroup(dsOM, "TTNNoofAllowPersn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            End If
                            FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                        Else
                            If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT" Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Minor Account")
                                FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(dsOM, "LCHKIsMinor", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                If strOPRTN <> "V" Then
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                End If
                            Else
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                                If strOPRTN <> "V" Then
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                End If
                                FnTaskGroup(dsOM, "LCHKIsMinor", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            End If
                        End If

                        ' The status is reset after the DDC lookup may have changed it, and the
                        ' provisional XML is built with the record-status entity values.
                        strReadEntity(0) = "-1"
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                        strReadEntity(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If

            'FD Batch change
            If strgroupID = "FD" Then
                ' In mode "V", FD accounts get DynTlBrChange "P|Y" in TBLCONTROLDEF and a
                ' CBOPayModeID group. This runs on whatever dsOM holds now, which is the parsed
                ' request if no account row was read.
                If strOPRTN = "V" Then
                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                    FnTaskGroup(dsOM, "CBOPayModeID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                End If
            End If
            'Retrieve from Record Status table
            Dim dsRecSt As New DataSet
            ' For modes "M" and "V", the record status is read by the branch, product and account
            ' IDs in dsOM's first account row.
            If strOPRTN = "M" Or strOPRTN = "V" Then

                strReadRecStatus = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID"))
                If strReadRecStatus(0) = "-1" Then
                    dsRecSt = objTTDepr.FnXMLToDS(strReadRecStatus(1), "")
                    ' SendToEdit, LstModBy and LstModDt from the first status row go into the
                    ' session entities evRecModifiedStatus, evModifiedBy and evModifiedDate.
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRecSt.Tables(0).Rows(0)("SendToEdit"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRecSt.Tables(0).Rows(0)("LstModBy"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRecSt.Tables(0).Rows(0)("LstModDt"))

                End If
            End If

            'Start TTD217
            If strOPRTN = "M" Or strOPRTN = "N" Then
                ' ID assignment and approved-account locking apply to modes "M" and "N" only.
                Dim objSamCommon As New DAL_SAMCommon
                If strOPRTN = "N" Then
                    ' Mode "N" gets a newly generated account ID in dsOM. AltID copies it, for
                    ' example a generated "123" gives AltID "123", and DepDt is set to the session
                    ' business date in evBusnsDt.
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID") = FnGenID(strUnqID, strprid, strBrID)
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AltID") = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")


                End If

                ' BrId, PrdId and AcctId are fields outside this method; they take the values from
                ' dsOM after any new ID was written, and they are the key for the approved-account
                ' check.
                BrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
                PrdId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
                AcctId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")

                If strgroupID = "NOSB" Or (strgroupID = "RD") And strOPRTN = "M" Then
                    FnTaskGroup(dsOM, "TTFTXTDDCNo", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                End If

                ' An approved account sets DisableAll "Y" in TBLCONTROLDEF and adds task groups
                ' for the group's detail controls, so the edit screen opens with them set as
                ' listed.
                If objSamCommon.FnIsApprovedAcct(strUnqID, BrId, PrdId, AcctId) = True Then

                    dsOM.Tables("TBLCONTROLDEF").Rows(0)("DisableAll") = "Y"

                    ' SB and NOSB pass "y" as the first flag for the nominee, guardian, address,
                    ' remark and account-type controls, including CBODeliveryMode. They pass "n"
                    ' for CBOIntDev, TTNIntDevPerc, BTNRateofInt and BTNintparam.
                    If strgroupID = "SB" Or strgroupID = "NOSB" Then
                        FnTaskGroup(dsOM, "CHKIfExists", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CHKIsMinor", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOAccType", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CHKAcctLvlAddr", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "IMGAppSign", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "MULRemarks", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        'Task groups added of command button fields because of accesiblity in approved account
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTNomin_BrID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TXTNominID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "ADDNomAddrs", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTApplnLName", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTNominReln", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOPrdSplRateID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "ADDApplnAddr", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBODeliveryMode", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        ' These interest controls receive "n" as the first flag, unlike the detail
                        ' controls above.
                        FnTaskGroup(dsOM, "CBOIntDev", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "BTNRateofInt", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "BTNintparam", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        'TTD1693-04-JUL-2011
                    ElseIf strgroupID = "FD" Then
                        ' FD lists the same kind of detail controls as SB without CBODeliveryMode,
                        ' and adds TTNPerdMnth and TTNPerdDays with "n". BTNRateofInt gets "y"
                        ' here.
                        FnTaskGroup(dsOM, "CHKIfExists", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CHKIsMinor", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "IMGAppSign", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOAccType", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CHKAcctLvlAddr", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "MULRemarks", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        'Task groups added of command button fields because of accesiblity in approved account
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTNomin_BrID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TXTNominID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTApplnLName", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTNominReln", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "ADDNomAddrs", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOPrdSplRateID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "ADDApplnAddr", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        'END TTD1693
                        FnTaskGroup(dsOM, "CBOIntDev", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        ' Deviation percentage, period months and period days all get "n" for FD
                        ' accounts.
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TTNPerdMnth", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TTNPerdDays", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "BTNRateofInt", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)

                    ElseIf strgroupID = "RD" Then
                        ' RD also lists the account-guardian controls TXTGuardBrID and
                        ' TXTGuardID_DEP_tAcctGuardLnk. It passes "n" for CBOIntDev, TTNIntDevPerc
                        ' and TTNPerdMnth, and "y" for both BTNRateofInt and BTNintparam.
                        FnTaskGroup(dsOM, "CHKIfExists", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CHKIsMinor", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "IMGAppSign", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)

                        FnTaskGroup(dsOM, "CBOAccType", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CHKAcctLvlAddr", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "MULRemarks", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)

                        'Task groups added of command button fields because of accesiblity in approved account
                        FnTaskGroup(dsOM, "TXTGuardBrID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tAcctGuardLnk", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardnReln", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)

                        FnTaskGroup(dsOM, "TXTNomin_BrID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TXTNominID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "ADDNomAddrs", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOTitle_DEP_tApplntNomneeDetl", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTInitial_DEP_tApplntNomneeDetl", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTApplnLName", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTNominReln", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "CBOPrdSplRateID", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        FnTaskGroup(dsOM, "ADDApplnAddr", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, "", True)
                        'END TTD1693
                        FnTaskGroup(dsOM, "CBOIntDev", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TTNIntDevPerc", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "TTNPerdMnth", "n"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        ' For RD, both rate buttons get "y", where SB and NOSB pass "n".
                        FnTaskGroup(dsOM, "BTNRateofInt", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)
                        FnTaskGroup(dsOM, "BTNintparam", "y"c, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, ControlChars.NullChar, Nothing, True)

                    End If

                End If
            End If

            ' dsOM is serialised again here because the FD, record-status, ID and locking steps
            ' changed it or ColnEntVar after the earlier serialisation.
            strReadEntity(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ' Status "-1" returns "-1" with the final XML. Status "0" returns "0" with message
            ' P019 appended, but only in mode "V". Status "6" returns "0" with message P010. Any
            ' other status leaves both elements of the result unset.
            If strReadEntity(0) = "-1" Then
                strArrGroupAdd(0) = "-1"
                strArrGroupAdd(1) = strReadEntity(1)
            ElseIf strReadEntity(0) = "0" And strOPRTN = "V" Then
                ' The P019 text is read from resources in strLang and appended to StrErrMsg, and
                ' the XML is rebuilt so the message travels with the data.
                strArrGroupAdd(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                strArrGroupAdd(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            ElseIf strReadEntity(0) = "6" Then
                ' The P010 message is appended, and the XML is rebuilt with it before status "0"
                ' is set.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"), "")
                strArrGroupAdd(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strArrGroupAdd(0) = "0"
            End If
            ' The caller reads element 0 as the status and element 1 as the XML built from
            ' ColnEntVar, dsOM and StrErrMsg.
            Return strArrGroupAdd

        Catch ex As Exception
            ' The connection tied to strUnqID is closed before the exception is rethrown unchanged
            ' with Throw, which keeps the original stack trace.
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally

        End Try
    End Function
#End Region

#End Region

End Class
End Namespace
