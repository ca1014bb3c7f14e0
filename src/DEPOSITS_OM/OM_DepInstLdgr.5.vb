' Builds one penalty-collection transaction row for a deposit account and applies the collected
' penalty to that account's pending amounts. FnFrameRDPenalBO appends a row to DsPenal and fills
' it from two sources: the ledger header, and the settlement details that Fn_SAM_sGetXsIntRev
' returns for the "Penalty_Colln" case. It then walks DsApp to cap the penalty by the overdue
' amounts and move it from pending to collected. It reads and writes class-level state such as
' DsOprDet, dsDep and IntHdrCnt. DsOprDet must therefore list the GL heads, and dsDep's TBLCONTROL
' must hold the grid row count, before the method is called.
Imports System.Data.SqlClient
Imports THEME_BS_Frame_Work.FRW
Imports TTDataAccess.SqlSrvDirAcc

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr
    Inherits THEME_BS_Frame_Work.TMenu

    ''' <summary>
    ''' DsPenal receives the new row, and DsApp rows are updated in place. DsOM supplies the account
    ''' header in row 0 of DEP_tInstLdgrHdr. DsPnlAmt row 0 supplies the penalty's OptnTypeID and
    ''' OverDueAmt. Any exception is rethrown unchanged.
    ''' </summary>
    Private Function FnFrameRDPenalBO(ByVal StrUnqID As String, ByRef DsPenal As DataSet, ByVal DsOM As DataSet, ByVal DsPnlAmt As DataSet, ByRef DsApp As DataSet)
        Try
            Dim TotPnlAmt As Double
            Dim irows As Integer
            Dim irows1 As Integer
            Dim iRow As DataRow
            Dim dblPrnODAmt As Double
            Dim strTxnArr(2) As String
            Dim tmpdsSetlmnt As New DataSet
            TotPnlAmt = 0
            dblPrnODAmt = 0
            ' The row is added before it is filled, so it stays in DsPenal even when the
            ' settlement lookup below does not return "-1". In that case it carries only the
            ' zeroed head columns and the account and branch values.
            iRow = DsPenal.Tables(0).NewRow
            DsPenal.Tables(0).Rows.Add(iRow)
            iRow = DsPenal.Tables(0).Rows(DsPenal.Tables(0).Rows.Count - 1)
            ' Each GL head listed in DsOprDet is a column of the penalty row. All start at zero,
            ' so heads other than the type "2" ones stay 0.
            For irows = 0 To DsOprDet.Tables(0).Rows.Count - 1
                iRow(DsOprDet.Tables(0).Rows(irows)("GLHeadName")) = 0.0
            Next
            iRow("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
            iRow("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
            iRow("AcctID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
            iRow("TxnBranch") = strOprBrID
            strTxnArr = Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsPnlAmt.Tables(0).Rows(0)("OptnTypeID"), DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID"), "Penalty_Colln")
            ' Only a "-1" status fills the settlement fields. Element 1 is then parsed as XML, and
            ' its first row supplies the operation, product, account and GL details.
            If strTxnArr(0) = "-1" Then
                tmpdsSetlmnt = objTdll.FnXMLToDS(strTxnArr(1), "")
                iRow("AOprtnID") = tmpdsSetlmnt.Tables(0).Rows(0)("AOprtnID")
                iRow("TxnProduct") = tmpdsSetlmnt.Tables(0).Rows(0)("TxnProduct")
                iRow("TxnACNo") = tmpdsSetlmnt.Tables(0).Rows(0)("TxnACNo")
                iRow("Option") = tmpdsSetlmnt.Tables(0).Rows(0)("SetlmntID")
                iRow("HeadName") = tmpdsSetlmnt.Tables(0).Rows(0)("HeadName")
                iRow("GLHeadGrp") = tmpdsSetlmnt.Tables(0).Rows(0)("GLHeadGrp")
                iRow("VchType") = tmpdsSetlmnt.Tables(0).Rows(0)("VchType")
                iRow("GLType") = tmpdsSetlmnt.Tables(0).Rows(0)("GLType")
                iRow("GLHead") = tmpdsSetlmnt.Tables(0).Rows(0)("GLHead")
                iRow("AutoCr") = tmpdsSetlmnt.Tables(0).Rows(0)("AutoCr")
                iRow("IDHID") = tmpdsSetlmnt.Tables(0).Rows(0)("IDHID")
                iRow("OprID") = stroprID
                iRow("DTXTAOprtnID") = tmpdsSetlmnt.Tables(0).Rows(0)("OprtnName")
                iRow("DLTXTTrnProduct") = ""
                iRow("DLTXTTrnACNo") = ""
                iRow("DLTXTTrnBranchName") = ""
                For irows1 = 0 To DsApp.Tables(0).Rows.Count - 1
                    If DsApp.Tables(0).Rows(irows1)("OptnTypeID") = "2" And DsApp.Tables(0).Rows(irows1)("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") And DsApp.Tables(0).Rows(irows1)("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") And DsApp.Tables(0).Rows(irows1)("AcctID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") Then
                        ' The penalty taken is the smaller of the requested overdue and this row's
                        ' overdue; for example, 120 requested against 90 overdue gives 90.
                        If CDbl(DsPnlAmt.Tables(0).Rows(0)("OverDueAmt")) > DsApp.Tables(0).Rows(irows1)("OverDueAmt") Then
                            TotPnlAmt = DsApp.Tables(0).Rows(irows1)("OverDueAmt")
                        Else
                            TotPnlAmt = DsPnlAmt.Tables(0).Rows(0)("OverDueAmt")
                        End If
                        DsApp.Tables(0).Rows(irows1)("OptnAmt") = Math.Round(CDbl(DsApp.Tables(0).Rows(irows1)("OptnAmt")) + TotPnlAmt, 2)
                        DsApp.Tables(0).Rows(irows1)("PendAmt") = Math.Round(CDbl(DsApp.Tables(0).Rows(irows1)("PendAmt")) - TotPnlAmt, 2)
                        ' The penalty clears PrevPendingAmt first, and only the remainder reduces
                        ' CurrPendingAmt. With TotPnlAmt 150, PrevPendingAmt 100 and
                        ' CurrPendingAmt 80, the excess is 50, so CurrPendingAmt becomes 30 and
                        ' PrevPendingAmt becomes 0.
                        If CDbl(DsApp.Tables(0).Rows(irows1)("CurrPendingAmt")) > TotPnlAmt - CDbl(DsApp.Tables(0).Rows(irows1)("PrevPendingAmt")) Then
                            DsApp.Tables(0).Rows(irows1)("CurrPendingAmt") = Math.Round(CDbl(DsApp.Tables(0).Rows(irows1)("CurrPendingAmt")) - Math.Max(0.0, TotPnlAmt - CDbl(DsApp.Tables(0).Rows(irows1)("PrevPendingAmt"))), 2)
                        Else
                            DsApp.Tables(0).Rows(irows1)("CurrPendingAmt") = 0
                        End If
                        If CDbl(DsApp.Tables(0).Rows(irows1)("PrevPendingAmt")) > TotPnlAmt Then
                            DsApp.Tables(0).Rows(irows1)("PrevPendingAmt") = Math.Round(CDbl(DsApp.Tables(0).Rows(irows1)("PrevPendingAmt")) - TotPnlAmt, 2)
                        Else
                            DsApp.Tables(0).Rows(irows1)("PrevPendingAmt") = 0
                        End If
                        ' dblPrnODAmt keeps the overdue of the last matched type "2" row. A type "8"
                        ' row for the account is capped by it only if that row comes after the
                        ' type "2" row in DsApp; an earlier one sees 0 and gets OverDueAmt 0.
                        dblPrnODAmt = DsApp.Tables(0).Rows(irows1)("OverDueAmt")
                    ElseIf DsApp.Tables(0).Rows(irows1)("OptnTypeID") = "8" And DsApp.Tables(0).Rows(irows1)("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") And DsApp.Tables(0).Rows(irows1)("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") And DsApp.Tables(0).Rows(irows1)("AcctID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") Then
                        ' A type "8" row's overdue is capped at the smaller of the type "2"
                        ' overdue seen so far and the requested overdue.
                        If dblPrnODAmt < CDbl(DsPnlAmt.Tables(0).Rows(0)("OverDueAmt")) Then
                            DsApp.Tables(0).Rows(irows1)("OverDueAmt") = dblPrnODAmt
                        Else
                            DsApp.Tables(0).Rows(irows1)("OverDueAmt") = CDbl(DsPnlAmt.Tables(0).Rows(0)("OverDueAmt"))
                        End If
                    End If
                Next
                ' TotPnlAmt still holds the value from the last matched type "2" row, or 0 if none
                ' matched. That value is posted to every type "2" GL head and to TxnAmount.
                For irows = 0 To DsOprDet.Tables(0).Rows.Count - 1
                    If DsOprDet.Tables(0).Rows(irows)("OptnTypeID") = "2" Then
                        iRow(DsOprDet.Tables(0).Rows(irows)("GLHeadName")) = Math.Round(TotPnlAmt, 2)
                    End If
                Next
                iRow("TxnAmount") = Math.Round(TotPnlAmt, 2)
                iRow("CyID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("CyID")
                ' Cheque and instrument fields get a single space rather than being left null.
                iRow("TxnChqNo") = " "
                iRow("TxnChqDt") = " "
                iRow("TXTMICRNO") = " "
                iRow("CBOChequeType") = " "
                iRow("TxnDraweeBnk") = " "
                iRow("TxnDraweeBrn") = " "
                iRow("TxnInFavour") = " "
                iRow("PKID") = " "
                iRow("IsIDH") = strIDHFetch
                iRow("GrdRecStatus") = "NI"
                iRow("TokenNo") = 0
                iRow("TmpVch") = " "
                iRow("TxnJVNo") = ""
                iRow("ValueDt") = strBusnDt
                iRow("AvailDt") = strBusnDt
                iRow("Purpose") = "Auto"
                iRow("ChargeID") = ""
                iRow("BRSID") = ""
                iRow("AcctName") = " "
                iRow("Narration") = "Oprtn. ID " & stroprID & " "
                ' The header number is one past the grid row count in dsDep's TBLCONTROL, and
                ' IntHdrCnt keeps the same number in class state.
                iRow("HdrUnqID") = dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                iRow("InsGrpSlNo") = dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1

            End If

            ' Only the local reference is cleared; the row itself remains in DsPenal.
            iRow = Nothing
        Catch
            Throw
        End Try
    End Function
End Class
End Namespace
