' Builds the appropriation details for the current instalment-ledger account, working on row 0 of
' the TBLCONTROL and DEP_tInstLdgrHdr tables in dsDep. FnFetchAppropDet first trims the BOXML
' business-object XML, then either adds amounts to an existing ActualApp XML or builds it from a
' fresh overdue-amount fetch. Both routes share the operation-type branches. Closure-type
' operations append business objects from FnBOforXsIntRev and FnBOforRDPenalty to BOXML. Receipt
' operations overwrite amounts through Fn_DEP_sCalcPenalty. State passes through those TBLCONTROL
' columns and class fields such as strBsnsXML, strBOXml, IntHdrCnt and strPenAmt, so those fields
' hold this method's values after it returns.
Imports System.Data
Imports THEMEPROCBSFRW.FRW.TTXMLMessage

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

    ''' <summary>
    ''' Returns "-1" when appropriation XML was kept, merged or rebuilt. When the fetch yields a
    ''' single-column table, it returns that first cell and clears PendingApp and ActualApp. When
    ''' ActualApp was empty and the fetch returned no table or no rows, it reaches End Function and
    ''' returns Nothing.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try
            Dim dsAppTemp As New DataSet
            Dim dsApp As New DataSet
            Dim Dv_Approp As DataView
            Dim i, j As Integer
            Dim strActualApp, strODAmt, strLnkAcct() As String
            Dim AppBl(2), strSts(2) As String
            Dim strPendingApp, StrTmp As String
            Dim DsActAppropTemp As New DataSet
            Dim dsClause As New DataSet

            ' AppBl(0) is not reassigned anywhere in this method, so the later AppBl(0) <> "0"
            ' tests pass.
            AppBl(0) = "-1"

            ' strOprtnType decides the branch taken in both the merge path and the fresh path; it
            ' is compared case-insensitively through UCase.
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            ' PendingApp is read once here and written back unchanged on every path that stores
            ' ActualApp.
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            ' Rows are pruned from BOXML before any new business objects are appended to it.
            strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")
            If strBsnsXML <> "" Then
                dsClause = objTdll.FnXMLToDS(strBsnsXML, "")
                If dsClause.Tables.Count > 0 Then
                    ' A VB For loop evaluates its upper bound once, so intj is tracked separately
                    ' and shrunk as rows are removed.
                    intj = dsClause.Tables(0).Rows.Count - 1
                    For i = 0 To intj
                        ' After removals the original bound can exceed intj; this exit stops the
                        ' loop from indexing rows that no longer exist.
                        If i > intj Then Exit For
                        ' A row is removed when it is in the header's branch, belongs to another
                        ' account, has Purpose "Auto", and the next row has a different AcctID.
                        ' For example, with header account Z and rows [X Auto, Y Auto], i=0
                        ' removes X; then i=0 is the last row, and the ElseIf branch removes Y
                        ' too.
                        If dsClause.Tables(0).Rows(i)("BrID") = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") And dsClause.Tables(0).Rows(i)("AcctID") <> dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID") And dsClause.Tables(0).Rows(i)("Purpose") = "Auto" And i < intj Then
                            If dsClause.Tables(0).Rows(i)("AcctID") <> dsClause.Tables(0).Rows(i + 1)("AcctID") Then
                                dsClause.Tables(0).Rows.Remove(dsClause.Tables(0).Rows(i))
                                ' Stepping i back makes the loop revisit the same index, which now
                                ' holds the row that followed the removed one.
                                i = i - 1
                                intj = intj - 1
                            End If
                        ElseIf dsClause.Tables(0).Rows(i)("BrID") = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") And dsClause.Tables(0).Rows(i)("AcctID") <> dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID") And dsClause.Tables(0).Rows(i)("Purpose") = "Auto" And i = intj Then
                            ' For the last row there is no next row to compare, so a matching row
                            ' is removed unconditionally.
                            dsClause.Tables(0).Rows.Remove(dsClause.Tables(0).Rows(i))
                        End If
                    Next
                    ' An empty result is stored as "" rather than as an empty XML document.
                    If dsClause.Tables(0).Rows.Count = 0 Then
                        strBsnsXML = ""
                    Else
                        strBsnsXML = objTdll.FnXMLInAttrFrmt(dsClause)
                    End If
                Else
                    strBsnsXML = ""
                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML

            ' This is the merge path, where ActualApp already holds appropriation XML from an
            ' earlier call.
            If strActualApp <> "" Then
                DsActAppropTemp = objTdll.FnXMLToDS(strActualApp, "")
                Dv_Approp = New DataView(DsActAppropTemp.Tables(0))
                ' The filter is set on the table's DefaultView, and the count below is read from
                ' that same view. The header values are concatenated between quotes into the
                ' filter expression.
                Dv_Approp.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                ' Amounts are fetched only when this branch, product and account has no row in
                ' ActualApp yet. If a row already exists, the method returns "-1" without changes.
                If Dv_Approp.Table.DefaultView.Count = 0 And AppBl(0) <> "0" Then
                    ' The business date is passed as both date arguments to FnGetODAmt.
                    dsAppTemp = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(dsAppTemp)
                    Else
                        ' The opening <Apprptn> tag is dropped from the new XML, and the remainder
                        ' takes the place of the existing closing </Apprptn>. The new rows
                        ' therefore follow the existing ones, and the closing tag ends the
                        ' combined text.
                        StrTmp = objTdll.FnXMLInAttrFrmt(dsAppTemp).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", StrTmp)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    End If

                    ' PRECLOSURE, CLOSURE and PRECLOSUREWD share this branch; RECEIPTS has its
                    ' own, and other types only store the XML.
                    If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                        ' HdrCnt is saved before the business-object builders run and is written
                        ' back after each successful append.
                        IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")
                        strBOXml = FnBOforXsIntRev(strUniqueID, dsDep, strActualApp)
                        If strBOXml <> "" Then
                            strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("NewClk") = "Y"
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt
                            If strBsnsXML <> "" Then
                                strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                            End If
                            ' Merge example: if BOXML holds <NewDataSet><A/></NewDataSet> and the
                            ' builder returns <NewDataSet><B/></NewDataSet>, the result is
                            ' <NewDataSet><A/><B/></NewDataSet>.
                            strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") + "</NewDataSet>"
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                            ' GetGridRowsCnt rises by one for each business object appended, so a
                            ' closure can add 2 in one call.
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                        End If

                        'Penal interest

                        strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                        ' Penalty processing runs only when the first element returned is "-1";
                        ' the second element carries the penal-amount XML.
                        If strPenAmt(0) = "-1" Then
                            strBOXml = FnBOforRDPenalty(strUniqueID, dsDep, strPenAmt(1), strActualApp)
                            If strBOXml <> "" Then
                                strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")
                                If strBsnsXML <> "" Then
                                    strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                End If
                                strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") + "</NewDataSet>"
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("NewClk") = "Y"
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                            End If
                        End If
                    ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                        ' Receipts get penalty amounts only when Fn_DEP_sChkRDOprtn answers "Y"
                        ' for this operation.
                        If objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                            strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                            If strPenAmt(0) = "-1" Then
                                ' ActualApp is a string at this point, so it is parsed into a
                                ' DataSet and re-serialized with FnDSToXML after the amounts are
                                ' overwritten.
                                DsActAppropTemp = objTdll.FnXMLToDS(strActualApp, "")
                                Call Fn_DEP_sCalcPenalty(strUniqueID, dsDep, strPenAmt(1), DsActAppropTemp)
                                strActualApp = objTdll.FnDSToXML(DsActAppropTemp)
                            End If
                        End If
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                        Return "-1"
                    End If


                    dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    Return "-1"
                Else
                    ' An existing row for this account means ActualApp and BOXML are left as
                    ' already stored.
                    Return "-1"
                End If
            End If

            ' This is the fresh path, reached only when ActualApp was empty.
            If AppBl(0) <> "0" Then
                dsApp = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType), "")
                ' Linked accounts are fetched on every call, but they are copied into LnkdAccts
                ' only for menu DM160, taken from the Msg column of row 0 in element 1.
                strLnkAcct = objDalTxn.FnDEP_sLinkedAccts(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID"))
                If strMnuId = "DM160" Then
                    dsAppTemp = objTdll.FnXMLToDS(strLnkAcct(1), "")
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("LnkdAccts") = dsAppTemp.Tables(0).Rows(0).Item("Msg")
                End If
                ' With no table or no rows, none of the Returns below is reached.
                If Not (dsApp.Tables.Count = 0) AndAlso Not (dsApp.Tables(0).Rows.Count = 0) Then
                    ' A single-column result is treated as a message rather than appropriation
                    ' data; see the Else branch.
                    If dsApp.Tables(0).Columns.Count <> 1 Then
                        If strMnuId = "DM401" Or strMnuId = "DM410" Then
                            For i = 0 To dsApp.Tables(0).Rows.Count - 1
                                ' Only the first row whose second column is "ABB Charges" is
                                ' deleted. AcceptChanges removes it from the table before
                                ' serialization, and Exit For stops the loop from reading the
                                ' deleted row.
                                If dsApp.Tables(0).Rows(i).Item(1) = "ABB Charges" Then
                                    dsApp.Tables(0).Rows(i).Delete()
                                    dsApp.AcceptChanges()
                                    Exit For
                                End If
                            Next
                        End If
                        ' On this path ActualApp is stored before the operation-type branch, so
                        ' the closure builders read the XML just built.
                        strActualApp = objTdll.FnXMLInAttrFrmt(dsApp)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp

                        If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                            IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")

                            strBOXml = FnBOforXsIntRev(strUniqueID, dsDep, strActualApp)
                            If strBOXml <> "" Then
                                strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")
                                If strBsnsXML <> "" Then
                                    strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                End If
                                strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") + "</NewDataSet>"
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("NewClk") = "Y"
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                            End If
                            strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                            If strPenAmt(0) = "-1" Then
                                strBOXml = FnBOforRDPenalty(strUniqueID, dsDep, strPenAmt(1), strActualApp)
                                If strBOXml <> "" Then
                                    strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")
                                    If strBsnsXML <> "" Then
                                        strBsnsXML = clsXMLMessage.GetTagValue(strBsnsXML, "NewDataSet")
                                    End If
                                    strBsnsXML = "<NewDataSet>" + strBsnsXML + clsXMLMessage.GetTagValue(strBOXml, "NewDataSet") + "</NewDataSet>"
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("NewClk") = "Y"
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1
                                End If
                            End If
                        ElseIf UCase(strOprtnType) = "RECEIPTS" Then
                            If objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                                strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, strBrID, strPrdID, strAcctID, strBusnDt)
                                If strPenAmt(0) = "-1" Then
                                    ' Here the fetched DataSet is passed directly, so no re-parse
                                    ' is needed before FnDSToXML.
                                    Call Fn_DEP_sCalcPenalty(strUniqueID, dsDep, strPenAmt(1), dsApp)
                                    strActualApp = objTdll.FnDSToXML(dsApp)
                                End If
                            End If
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            Return "-1"
                        End If

                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                        Return "-1"
                    Else
                        ' ActualApp and PendingApp are cleared so a later call takes the fresh
                        ' path again.
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                        Return dsApp.Tables(0).Rows(0).Item(0)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Throw rethrows the original exception with its stack trace intact.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the six due and pending amount columns on matching appropriation rows with values
    ''' from the penal-amount XML. It changes DsApprop in place and has no Return statement, so it
    ''' returns Nothing; callers use Call and ignore the result.
    ''' </summary>
    Private Function Fn_DEP_sCalcPenalty(ByVal StrUnqID As String, ByRef DsDep As DataSet, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String
        Dim i As Integer
        Dim DsAppTmp, DsODAmt As DataSet
        Try
            DsODAmt = New DataSet
            DsAppTmp = New DataSet
            DsODAmt = objTdll.FnXMLToDS(strPnlAmtXml, "") 'ODA_PenalAmt
            For i = 0 To DsApprop.Tables(0).Rows.Count - 1
                ' A row matches only when OptnTypeID is "8" and its branch, product and account
                ' equal both row 0 of the penal XML and the ledger header. Only penal row 0 is
                ' consulted. And does not short-circuit, so every comparison is evaluated.
                If DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = DsODAmt.Tables(0).Rows(0).Item("OptnTypeID") And DsApprop.Tables(0).Rows(i).Item("BrID") = DsODAmt.Tables(0).Rows(0).Item("BrID") And DsApprop.Tables(0).Rows(i).Item("PrdID") = DsODAmt.Tables(0).Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(i).Item("AcctID") = DsODAmt.Tables(0).Rows(0).Item("AcctID") And DsApprop.Tables(0).Rows(i).Item("BrID") = DsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") And DsApprop.Tables(0).Rows(i).Item("PrdID") = DsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(i).Item("AcctID") = DsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID") Then
                    ' CDbl raises an exception for a non-numeric or DBNull value, and the Catch
                    ' rethrows it.
                    DsApprop.Tables(0).Rows(i).Item("OverDueAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("OverDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PendAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("PendAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrDueAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("CurrDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrPendingAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("CurrPendingAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevDueAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("PrevDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevPendingAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("PrevPendingAmt"))
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Does the same overwrite as Fn_DEP_sCalcPenalty but without a ledger dataset, so rows are
    ''' matched against the penal XML alone.
    ''' </summary>
    Private Function Fn_DEP_sCalcPenalty_Fetch(ByVal StrUnqID As String, ByVal strPnlAmtXml As String, ByRef DsApprop As DataSet) As String
        Dim i As Integer
        Dim DsAppTmp, DsODAmt As DataSet
        Try
            DsODAmt = New DataSet
            DsAppTmp = New DataSet
            DsODAmt = objTdll.FnXMLToDS(strPnlAmtXml, "") 'ODA_PenalAmt
            For i = 0 To DsApprop.Tables(0).Rows.Count - 1
                ' Unlike Fn_DEP_sCalcPenalty, this condition does not check the row's branch,
                ' product and account against the ledger header.
                If DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = "8" And DsApprop.Tables(0).Rows(i).Item("OptnTypeID") = DsODAmt.Tables(0).Rows(0).Item("OptnTypeID") And DsApprop.Tables(0).Rows(i).Item("BrID") = DsODAmt.Tables(0).Rows(0).Item("BrID") And DsApprop.Tables(0).Rows(i).Item("PrdID") = DsODAmt.Tables(0).Rows(0).Item("PrdID") And DsApprop.Tables(0).Rows(i).Item("AcctID") = DsODAmt.Tables(0).Rows(0).Item("AcctID") Then
                    DsApprop.Tables(0).Rows(i).Item("OverDueAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("OverDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PendAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("PendAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrDueAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("CurrDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("CurrPendingAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("CurrPendingAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevDueAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("PrevDueAmt"))
                    DsApprop.Tables(0).Rows(i).Item("PrevPendingAmt") = CDbl(DsODAmt.Tables(0).Rows(0).Item("PrevPendingAmt"))
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
