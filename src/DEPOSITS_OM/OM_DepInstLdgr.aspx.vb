' Builds and caches per-account amount records for an instalment ledger entry, and lays out the
' result table used for item details. FnFetchAppropDetEdit reads the cached XML held in row 0 of
' dsDep's TBLCONTROL table. When the current account has no cached records, it fetches them
' through ObjApprptn and runs charge and penalty steps. It then splits each matching transaction
' amount across previous and current pending amounts and writes the XML back to PendingApp and
' ActualApp. FnInitResultDS creates dsResult with an ITEMDET table whose fixed columns surround
' one column per GL head name, and keeps those heads in dsHdrDet. Both methods depend on
' page-level fields such as strUniqueID, stroprID, strBusnDt, dsDep, objDal and objTdll.
Imports System.Data
Imports THEMEPROCBS.DALAppropriation
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBSFRW

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region "Procedure for Assigning Values from Deposit Master and DealHandler for Edit mode for Restrictions Security level Screen"

    ''' <summary>
    ''' Row 0 of DView's DefaultView supplies AcctID, PrdID, BrID and ValueDt for the lookups.
    ''' Returns "-1" when fresh multi-column records are stored, or the first cell when the lookup
    ''' yields a single-column table. Paths reaching End Function without a Return give Nothing for
    ''' the String result.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
        Try

            Dim ApprovalDs As New DataSet
            Dim ActApprovalDs As New DataSet
            Dim FindApprovalView As DataView
            Dim intActualcnt As Integer
            Dim dblTxnAmt, dblPrnODAmt As Double
            Dim StrActData As String
            Dim intRowCount, intColCount As Integer

            ' Fetched first because it is passed to FnGetODAmt and later compared, uppercased,
            ' against RECEIPTS, PRECLOSURE, CLOSURE and PRECLOSUREWD.
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            ' TBLCONTROL must already hold a row 0. PendingApp is only read here so it can be
            ' written back unchanged alongside ActualApp.
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            ' A non-empty ActualApp means records are already cached. The account filter below
            ' then decides whether this account still needs fetching and appending.
            If strActualApp <> "" Then
                ActApprovalDs = objTdll.FnXMLToDS(strActualApp, "")
                FindApprovalView = New DataView(ActApprovalDs.Tables(0))
                ' The filter is set on the table's DefaultView, and the count on the next line is
                ' read from that same DefaultView.
                FindApprovalView.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0)("AcctID") & "' and PrdID='" & DView.Table.DefaultView(0)("PrdID") & "' and BrID='" & DView.Table.DefaultView(0)("BrID") & "'"
                intActualcnt = FindApprovalView.Table.DefaultView.Count
                ' A fresh lookup happens only when no cached row matches this account, product and
                ' branch. Otherwise nothing in TBLCONTROL changes.
                If intActualcnt = 0 Then
                    ' Operations V and H use the view lookup keyed by product, business date and
                    ' intInsGrp, with no account. All others pass the full account key, OprID from
                    ' DEP_tInstLdgrHdr row 0, the value date and the operation type.
                    If strOperation = "V" Or strOperation = "H" Then
                        ApprovalDs = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0)("PrdID"), strBusnDt, intInsGrp), "")
                    Else
                        ApprovalDs = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, DView.Table.DefaultView(0)("ValueDt"), strOprtnType), "")
                    End If

                    ' The nested checks skip the removal step when there are no tables, no rows,
                    ' or a single-column table.
                    If ApprovalDs.Tables.Count <> 0 Then
                        If ApprovalDs.Tables(0).Rows.Count <> 0 Then
                            If ApprovalDs.Tables(0).Columns.Count <> 1 Then
                                ' For menus DM401 and DM410, only the first row whose second
                                ' column equals "ABB Charges" is removed. AcceptChanges commits
                                ' the delete, so later row indexes shift down by one before the
                                ' ApprRec loops run.
                                If strMnuId = "DM401" Or strMnuId = "DM410" Then
                                    For m = 0 To ApprovalDs.Tables(0).Rows.Count - 1
                                        If ApprovalDs.Tables(0).Rows(m).Item(1) = "ABB Charges" Then
                                            ApprovalDs.Tables(0).Rows(m).Delete()
                                            ApprovalDs.AcceptChanges()
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                    ' Post-processing runs only when an ApprRec table exists and the first table
                    ' has more than one column.
                    If ApprovalDs.Tables.Contains("ApprRec") AndAlso ApprovalDs.Tables(0).Columns.Count <> 1 Then
                    ' Negative overdue amounts are clamped. For example, OverDueAmt of -50 leaves
                    ' both OverDueAmt and PendAmt at 0 for that row.
                    For intRowCount = 0 To ApprovalDs.Tables("ApprRec").Rows.Count - 1
                        If ApprovalDs.Tables(0).Rows(intRowCount)("OverDueAmt") < 0 Then
                            ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OverDueAmt") = 0
                            ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PendAmt") = 0
                        End If
                    Next
                    ' Called before the allocation loop, so whatever it changes in ApprovalDs is
                    ' already in place when amounts are split.
                    Fn_SAM_sFrameChrgs(strUniqueID, DView, ApprovalDs)
                    ' The penalty step runs only for RECEIPTS operations where Fn_DEP_sChkRDOprtn
                    ' returns "Y". Element 0 of the returned array must be "-1" for element 1 to
                    ' be passed on.
                    If UCase(strOprtnType) = "RECEIPTS" AndAlso objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                        strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, DView.Table.DefaultView(0)("BrID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("AcctID"), strBusnDt)
                        If strPenAmt(0) = "-1" Then
                            Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), ApprovalDs)
                        End If
                    End If
                    ' Every ApprRec row is compared with every view row on BrID, PrdID, AcctID and
                    ' OptnTypeID. The rounded transaction amount is consumed from PrevPendingAmt
                    ' first, then CurrPendingAmt. Example: TxnAmt 150, Prev 100, Curr 80 gives
                    ' Prev 0, remainder 50, Curr 30, PendAmt 30. TxnAmt 60 with Prev 100, Curr 80
                    ' gives Prev 40, Curr 80, PendAmt 120.
                    For intRowCount = 0 To ApprovalDs.Tables("ApprRec").Rows.Count - 1
                        For intColCount = 0 To DView.Table.DefaultView.Count - 1
                            If ApprovalDs.Tables("ApprRec").Rows(intRowCount)("BrID") = DView.Table.DefaultView(intColCount)("BrID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrdID") = DView.Table.DefaultView(intColCount)("PrdID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("AcctID") = DView.Table.DefaultView(intColCount)("AcctID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnTypeID") = DView.Table.DefaultView(intColCount)("OptnTypeID") Then
                                ' dblTxnAmt is the working remainder, while OptnAmt keeps the full
                                ' rounded amount.
                                dblTxnAmt = Math.Round(CDbl(DView.Table.DefaultView(intColCount)("TxnAmt")), 2)
                                ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView(intColCount)("TxnAmt")), 2)
                                If dblTxnAmt <= ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt") Then
                                    ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt") = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt")), 2) - dblTxnAmt
                                    dblTxnAmt = 0
                                Else
                                    dblTxnAmt = dblTxnAmt - Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt")), 2)
                                    ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt") = 0
                                End If
                                If dblTxnAmt <= ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt") Then
                                    ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt") = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt")), 2) - dblTxnAmt
                                    dblTxnAmt = 0
                                Else
                                    ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt") = 0
                                End If

                            End If

                            ' For closure-type operations, the amount of the matched OptnTypeID
                            ' "2" row is carried in dblPrnODAmt into OverDueAmt of the same
                            ' account's OptnTypeID "8" row. Because the variable persists across
                            ' iterations, an "8" row takes whatever value was set before it in
                            ' loop order.
                            If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                                If ApprovalDs.Tables("ApprRec").Rows(intRowCount)("BrID") = DView.Table.DefaultView(intColCount)("BrID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrdID") = DView.Table.DefaultView(intColCount)("PrdID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("AcctID") = DView.Table.DefaultView(intColCount)("AcctID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnTypeID") = DView.Table.DefaultView(intColCount)("OptnTypeID") And DView.Table.DefaultView(intColCount)("OptnTypeID") = "2" Then
                                    dblPrnODAmt = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnAmt")), 2)
                                End If
                                If ApprovalDs.Tables("ApprRec").Rows(intRowCount)("BrID") = DView.Table.DefaultView(intColCount)("BrID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrdID") = DView.Table.DefaultView(intColCount)("PrdID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("AcctID") = DView.Table.DefaultView(intColCount)("AcctID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnTypeID") = "8" Then
                                    ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OverDueAmt") = dblPrnODAmt
                                End If
                            End If
                        Next
                        ' Recomputed after all view rows are scanned, as the sum of the two
                        ' rounded remainders.
                        ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PendAmt") = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt")), 2) + Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt")), 2)
                    Next

                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(ApprovalDs)
                    Else
                        ' Removing the fresh XML's opening <Apprptn> tag and substituting it for
                        ' the cached closing tag places the new records under the cached root. The
                        ' fresh text supplies the closing tag again.
                        StrActData = objTdll.FnXMLInAttrFrmt(ApprovalDs).Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", StrActData)
                        ' Writing back lets the next call find this account in the cache and skip
                        ' the lookup.
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    End If
                    End If
                End If
            Else
                ' No cached XML yet, so the same lookup choice is made without the account filter
                ' or the ABB Charges removal.
                If strOperation = "V" Or strOperation = "H" Then
                    ApprovalDs = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0)("PrdID"), strBusnDt, intInsGrp), "")
                Else
                    ApprovalDs = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsDep.Tables("DEP_tInstLdgrHdr").Rows(0)("OprID"), strBusnDt, DView.Table.DefaultView(0)("ValueDt"), strOprtnType), "")
                End If

                ' Same clamp, charges, penalty and allocation sequence as the cached branch.
                If ApprovalDs.Tables.Contains("ApprRec") AndAlso ApprovalDs.Tables(0).Columns.Count <> 1 Then
                For intRowCount = 0 To ApprovalDs.Tables("ApprRec").Rows.Count - 1
                    If ApprovalDs.Tables(0).Rows(intRowCount)("OverDueAmt") < 0 Then
                        ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OverDueAmt") = 0
                        ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PendAmt") = 0
                    End If
                Next

                Fn_SAM_sFrameChrgs(strUniqueID, DView, ApprovalDs)
                If UCase(strOprtnType) = "RECEIPTS" AndAlso objDal.Fn_DEP_sChkRDOprtn(strUniqueID, stroprID) = "Y" Then
                    strPenAmt = objDal.FnDEP_sGetPenalAmt(strUniqueID, DView.Table.DefaultView(0)("BrID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("AcctID"), strBusnDt)
                    If strPenAmt(0) = "-1" Then

                        Fn_DEP_sCalcPenalty_Fetch(strUniqueID, strPenAmt(1), ApprovalDs)
                    End If
                End If
                For intRowCount = 0 To ApprovalDs.Tables("ApprRec").Rows.Count - 1
                    For intColCount = 0 To DView.Table.DefaultView.Count - 1
                        If ApprovalDs.Tables("ApprRec").Rows(intRowCount)("BrID") = DView.Table.DefaultView(intColCount)("BrID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrdID") = DView.Table.DefaultView(intColCount)("PrdID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("AcctID") = DView.Table.DefaultView(intColCount)("AcctID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnTypeID") = DView.Table.DefaultView(intColCount)("OptnTypeID") Then
                            dblTxnAmt = Math.Round(CDbl(DView.Table.DefaultView(intColCount)("TxnAmt")), 2)
                            ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView(intColCount)("TxnAmt")), 2)
                            If dblTxnAmt <= ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt") Then
                                ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt") = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt")), 2) - dblTxnAmt
                                dblTxnAmt = 0
                            Else
                                dblTxnAmt = dblTxnAmt - Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt")), 2)
                                ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt") = 0
                            End If
                            If dblTxnAmt <= ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt") Then
                                ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt") = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt")), 2) - dblTxnAmt
                                dblTxnAmt = 0
                            Else
                                ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt") = 0
                            End If

                        End If

                        If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Or UCase(strOprtnType) = "PRECLOSUREWD" Then
                            If ApprovalDs.Tables("ApprRec").Rows(intRowCount)("BrID") = DView.Table.DefaultView(intColCount)("BrID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrdID") = DView.Table.DefaultView(intColCount)("PrdID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("AcctID") = DView.Table.DefaultView(intColCount)("AcctID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnTypeID") = DView.Table.DefaultView(intColCount)("OptnTypeID") And DView.Table.DefaultView(intColCount)("OptnTypeID") = "2" Then
                                ' In this branch, the principal amount is taken only when the view
                                ' row has AutoCr "Y" or Purpose "Auto". Otherwise dblPrnODAmt
                                ' keeps its earlier value, starting at 0.
                                If DView.Table.DefaultView(intColCount)("AutoCr") = "Y" Or DView.Table.DefaultView(intColCount)("Purpose") = "Auto" Then
                                    dblPrnODAmt = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnAmt")), 2)
                                End If
                            End If
                            If ApprovalDs.Tables("ApprRec").Rows(intRowCount)("BrID") = DView.Table.DefaultView(intColCount)("BrID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrdID") = DView.Table.DefaultView(intColCount)("PrdID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("AcctID") = DView.Table.DefaultView(intColCount)("AcctID") And ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OptnTypeID") = "8" Then
                                ApprovalDs.Tables("ApprRec").Rows(intRowCount)("OverDueAmt") = dblPrnODAmt
                            End If
                        End If
                    Next
                    ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PendAmt") = Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("CurrPendingAmt")), 2) + Math.Round(CDbl(ApprovalDs.Tables("ApprRec").Rows(intRowCount)("PrevPendingAmt")), 2)
                Next
                End If

                ' Here ActualApp is replaced outright rather than appended to. Both TBLCONTROL
                ' fields are updated before returning "-1".
                If ApprovalDs.Tables.Count <> 0 Then
                    If ApprovalDs.Tables(0).Rows.Count <> 0 Then
                        If ApprovalDs.Tables(0).Columns.Count <> 1 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(ApprovalDs)
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            Return ("-1")
                        Else
                            ' With a single-column result, both cached XML fields are cleared. The
                            ' caller receives that column's first value instead of "-1".
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                            Return ApprovalDs.Tables(0).Rows(0)(0)
                        End If
                    End If
                End If
            End If
        Catch
            ' Rethrows the original exception unchanged, and no state written to dsDep before the
            ' failure is undone.
            Throw
        End Try
    End Function
#End Region

#Region "Function to Intialise the result Dataset"
    ''' <summary>
    ''' No return type is declared, so this returns Object, and with no Return it gives Nothing. Its
    ''' effect is the new dsResult and dsHdrDet fields, which replace any earlier instances.
    ''' </summary>
    Private Function FnInitResultDS()
        Try
            Dim ColColl As DataColumnCollection
            Dim intCount As Integer
            ' The declared three-element array is replaced by whatever Func_SAM_sSelOprsOptions
            ' returns. Element 1 must hold XML whose first table has a GLHeadName column.
            Dim oprsOptions(2) As String
            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            ColColl = dsResult.Tables(0).Columns
            oprsOptions = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID)
            dsHdrDet = New DataSet
            ' The empty DataSet created just above is discarded in favour of the parsed XML.
            dsHdrDet = objTdll.FnXMLToDS(oprsOptions(1), "")
            With ColColl
                ' Column order is five fixed columns, then one per GLHeadName in row order, then
                ' the remaining fixed columns. A GLHeadName that repeats or equals a fixed column
                ' name makes Add throw DuplicateNameException.
                .Add("HeadName", System.Type.GetType("System.String"))
                .Add("BrID", System.Type.GetType("System.String"))
                .Add("PrdID", System.Type.GetType("System.String"))
                .Add("AcctID", System.Type.GetType("System.String"))
                .Add("TxnAmount", System.Type.GetType("System.String"))
                ' With zero rows in the parsed table, no dynamic columns are added and TxnBranch
                ' follows TxnAmount directly.
                For intCount = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(intCount).Item("GLHeadName"), System.Type.GetType("System.String"))
                Next
                .Add("TxnBranch", System.Type.GetType("System.String"))
                .Add("CVNo", System.Type.GetType("System.String"))
                .Add("TxnProduct", System.Type.GetType("System.String"))
                .Add("TxnACNo", System.Type.GetType("System.String"))
                .Add("TxnJVNo", System.Type.GetType("System.String"))
                .Add("TxnChqNo", System.Type.GetType("System.String"))
                .Add("TxnChqDt", System.Type.GetType("System.String"))
                .Add("TxnChqSlNo", System.Type.GetType("System.String"))
                .Add("TXTMICRNO", System.Type.GetType("System.String"))
                .Add("CBOChequeType", System.Type.GetType("System.String"))
                .Add("TxnDraweeBnk", System.Type.GetType("System.String"))
                .Add("TxnDraweeBrn", System.Type.GetType("System.String"))
                .Add("TxnInFavour", System.Type.GetType("System.String"))
                .Add("GLType", System.Type.GetType("System.String"))
                .Add("GLHead", System.Type.GetType("System.String"))
                .Add("ValueDt", System.Type.GetType("System.String"))
                .Add("AvailDt", System.Type.GetType("System.String"))
                .Add("Narration", System.Type.GetType("System.String"))
                .Add("Option", System.Type.GetType("System.String"))
                .Add("PKID", System.Type.GetType("System.String"))
                .Add("IDHID", System.Type.GetType("System.String"))
                .Add("AutoCr", System.Type.GetType("System.String"))
                .Add("GLHeadGrp", System.Type.GetType("System.String"))
                .Add("VchType", System.Type.GetType("System.String"))
                ' Only InsGrpSlNo, TokenNo and InsGrpID are Int32. Every other column, amounts and
                ' dates included, is stored as String.
                .Add("InsGrpSlNo", System.Type.GetType("System.Int32"))
                .Add("HdrUnqID", System.Type.GetType("System.String"))
                .Add("AOprtnID", System.Type.GetType("System.String"))
                .Add("DTXTAOprtnID", System.Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", System.Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", System.Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", System.Type.GetType("System.String"))
                .Add("BRSID", System.Type.GetType("System.String"))
                .Add("IsIDH", System.Type.GetType("System.String"))
                .Add("GrdRecStatus", System.Type.GetType("System.String"))
                .Add("TokenNo", System.Type.GetType("System.Int32"))
                .Add("Purpose", System.Type.GetType("System.String"))
                .Add("ChargeID", System.Type.GetType("System.String"))
                .Add("OprID", System.Type.GetType("System.String"))
                .Add("InsGrpID", System.Type.GetType("System.Int32"))
                .Add("TmpVch", System.Type.GetType("System.String"))
                '140820145 -- New Column in ITEMDET Table
                .Add("CyID", System.Type.GetType("System.String"))
                .Add("TxnID", System.Type.GetType("System.String"))
                .Add("FASTxnID", System.Type.GetType("System.String"))
                .Add("DDCID", System.Type.GetType("System.String"))
                .Add("AcctName", System.Type.GetType("System.String"))
            End With
        Catch
            ' Rethrows unchanged, so a failure partway through leaves dsResult with only the
            ' columns added so far.
            Throw
        End Try

    End Function

#End Region

End Class
End Namespace
