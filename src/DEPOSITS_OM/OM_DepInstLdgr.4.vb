' Builds a reversal voucher row for a deposit account's installment ledger from approved-record
' data. The account, product and branch keys come from the first header row of DsOM. Approved rows
' in DsApp that share those keys and have a negative overdue amount (or, for option type 2, a
' negative outstanding amount) produce one row appended to the first table of DsXsInt, and later
' qualifying rows only adjust that same row. Operation details for the row come from
' Fn_SAM_sGetXsIntRev, and the code reads and writes class-level state such as IntHdrCnt,
' DsOprDet, dsDep and the business date. Its effect reaches the caller through the changes made in
' place to DsXsInt and DsApp; the function value itself is never assigned.
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports THEMEPROCBS
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports BL_DEPOSITS.DEPOSITS_BS
Imports System.Data.SqlClient
Imports TTDataAccess
Imports OM_Reports

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region "Insert Modules"

    'TP:71083
    'To Get all the rows for Installment Due
    ''' <summary>
    ''' Function used for Maturity Calculations
    ''' </summary>
    ''' <param name="StrUnqID"></param>
    ''' <param name="DsXsInt"></param>
    ''' <param name="DsApp"></param>
    ''' <param name="DsOM"></param>
    ''' <returns></returns>
    ''' <remarks>(Not used)</remarks>
    Private Function FnFrameBO(ByVal StrUnqID As String, ByRef DsXsInt As DataSet, ByRef DsApp As DataSet, ByVal DsOM As DataSet)
        Try
            Dim drSingleRec As DataRow
            Dim dsSingleRec As New DataSet
            Dim dvApprRec As DataView
            Dim loopcnt As Integer
            Dim ii As Integer
            Dim Firstime As Integer = 0
            Dim i As Integer
            Dim j As Integer
            Dim sArrGlobal() As String
            sArrGlobal = New String(2) {}
            dvApprRec = New DataView(DsApp.Tables("ApprRec")) '' DS Approved record to check Approve records
            ' The filter is set on the table's shared DefaultView, not on dvApprRec, so the loops
            ' below walk that DefaultView, and the filter stays on the ApprRec table after the
            ' function returns.
            dvApprRec.Table.DefaultView.RowFilter = "AcctID='" & _
               DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") & "'" & " and PrdID='" & DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") & "'" & " and BrID='" & DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") & "'"

            ' For each filtered row, every ApprRec row is scanned again to find rows with the same
            ' account keys and option type; the view and the table hold the same rows, so amounts
            ' cleared further down are seen by later iterations.
            For ii = 0 To dvApprRec.Table.DefaultView.Count - 1
                    For i = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                        If DsApp.Tables("ApprRec").Rows(i)("BrID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") And _
                           DsApp.Tables("ApprRec").Rows(i)("PrdID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID") And _
                           DsApp.Tables("ApprRec").Rows(i)("AcctID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID") And _
                           DsApp.Tables("ApprRec").Rows(i)("OptnTypeID") = dvApprRec.Table.DefaultView(ii)("OptnTypeID") Then
                            'TP No. 71114 Firstime is used to avoid the header duplication.
                            If Firstime = 0 And dvApprRec.Table.DefaultView(ii)("OptnTypeID") <> 1 And (dvApprRec.Table.DefaultView(ii)("OverDueAmt") < 0 Or (dvApprRec.Table.DefaultView(ii)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(ii)("OSAmt") < 0)) Then
                                ' Only the first qualifying match creates the voucher row; once
                                ' Firstime is set, every later match goes to the ElseIf branch,
                                ' which adjusts the row created here. Option type 1 never
                                ' qualifies in either branch.
                                Firstime = 2 ' for 00009636, as because while doing principle payment the insert reversal head also will come
                                drSingleRec = DsXsInt.Tables(0).NewRow
                                ' The new row is added before it is filled, so the With block
                                ' below, which targets the last row of the table, is filling this
                                ' row.
                                DsXsInt.Tables(0).Rows.Add(drSingleRec)
                                With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                    ' Each GL head column named in DsOprDet's first table starts
                                    ' at 0, so heads not set below hold 0 rather than DBNull.
                                    For loopcnt = 0 To DsOprDet.Tables(0).Rows.Count - 1 'This is defaulting all the GL Head Names with 0
                                        .Item(DsOprDet.Tables(0).Rows(loopcnt)("GLHeadName")) = 0.0
                                    Next
                                    ' These keys equal the header's keys, because the match test
                                    ' above requires it.
                                    .Item("BrID") = DsApp.Tables("ApprRec").Rows(i)("BrID")
                                    .Item("PrdID") = DsApp.Tables("ApprRec").Rows(i)("PrdID")
                                    .Item("AcctID") = DsApp.Tables("ApprRec").Rows(i)("AcctID")
                                    If dvApprRec.Table.DefaultView(ii)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(ii)("OSAmt") < 0 Then
                                        ' Option type 2 with a negative OSAmt takes precedence
                                        ' over OverDueAmt; for example, an OSAmt of -150.456
                                        ' rounds to -150.46 and is stored as a positive TxnAmount
                                        ' of 150.46.
                                        .Item("TxnAmount") = Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OSAmt")), 2) * -1
                                    Else
                                        .Item("TxnAmount") = Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OverDueAmt")), 2) * -1
                                    End If
                                    .Item("TxnBranch") = strOprBrID
                                    ' Finds the first ApprRec row for the same account flagged
                                    ' MainHead = Y and puts the same positive amount into the
                                    ' column named by its GLHeadName; both branches exit after the
                                    ' first match, so only one main head receives the amount.
                                    For j = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                                        If DsApp.Tables("ApprRec").Rows(i)("BrID") = DsApp.Tables("ApprRec").Rows(j)("BrID") And _
                                        DsApp.Tables("ApprRec").Rows(i)("PrdID") = DsApp.Tables("ApprRec").Rows(j)("PrdID") And _
                                        DsApp.Tables("ApprRec").Rows(i)("AcctID") = DsApp.Tables("ApprRec").Rows(j)("AcctID") And _
                                        DsApp.Tables("ApprRec").Rows(j)("MainHead") = "Y" Then
                                            If dvApprRec.Table.DefaultView(ii)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(ii)("OSAmt") < 0 Then
                                                .Item(DsApp.Tables("ApprRec").Rows(j)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OSAmt")), 2) * -1
                                                Exit For
                                            Else
                                                .Item(DsApp.Tables("ApprRec").Rows(j)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OverDueAmt")), 2) * -1
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    ' Fetches operation settings for a reversal of this option
                                    ' type and product; a first element of "-1" means the second
                                    ' element holds XML that FnXMLToDS turns into a dataset, whose
                                    ' first row supplies the operation fields below.
                                    sArrGlobal = Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(i)("OptnTypeID"), DsApp.Tables("ApprRec").Rows(i)("PrdID"), "Reversal")
                                    ' When the first element is anything else, the row stays in
                                    ' DsXsInt with only its GL heads, keys, amount and branch set,
                                    ' and the source amounts are not cleared.
                                    If sArrGlobal(0) = "-1" Then
                                        dsSingleRec = objTdll.FnXMLToDS(sArrGlobal(1), "")
                                        .Item("AOprtnID") = dsSingleRec.Tables(0).Rows(0)("AOprtnID")
                                        .Item("TxnProduct") = dsSingleRec.Tables(0).Rows(0)("TxnProduct")
                                        .Item("TxnACNo") = dsSingleRec.Tables(0).Rows(0)("TxnACNo")
                                        .Item("Option") = dsSingleRec.Tables(0).Rows(0)("SetlmntID")
                                        .Item("HeadName") = dsSingleRec.Tables(0).Rows(0)("HeadName")
                                        .Item("GLHeadGrp") = dsSingleRec.Tables(0).Rows(0)("GLHeadGrp")
                                        .Item("VchType") = dsSingleRec.Tables(0).Rows(0)("VchType")
                                        .Item("GLType") = dsSingleRec.Tables(0).Rows(0)("GLType")
                                        .Item("GLHead") = dsSingleRec.Tables(0).Rows(0)("GLHead")
                                        .Item("AutoCr") = dsSingleRec.Tables(0).Rows(0)("AutoCr")
                                        .Item("IDHID") = dsSingleRec.Tables(0).Rows(0)("IDHID")
                                        .Item("OprID") = stroprID
                                        .Item("CyID") = DsOM.Tables("DEP_tInstLdgrHdr").Rows(0)("CyID")
                                        ' Cheque and instrument fields are filled with a single
                                        ' space rather than left null.
                                        .Item("TxnChqNo") = " "
                                        .Item("TxnChqDt") = " "
                                        .Item("TxnChqSlNo") = " "
                                        .Item("TXTMICRNO") = " "
                                        .Item("CBOChequeType") = " "
                                        .Item("TxnDraweeBnk") = " "
                                        .Item("TxnDraweeBrn") = " "
                                        .Item("TxnInFavour") = " "
                                        .Item("PKID") = " "
                                        .Item("IsIDH") = strIDHFetch
                                        .Item("GrdRecStatus") = "NI"
                                        .Item("TokenNo") = 0
                                        .Item("TmpVch") = " "
                                        .Item("TxnJVNo") = ""
                                        ' Both the value date and the availability date take the
                                        ' business date held by the class.
                                        .Item("ValueDt") = strBusnDt
                                        .Item("AvailDt") = strBusnDt
                                        .Item("Purpose") = "Auto"
                                        .Item("ChargeID") = ""
                                        .Item("BRSID") = ""
                                        .Item("AcctName") = " "
                                        .Item("Narration") = "Oprtn. ID " & stroprID & " "
                                        ' IntHdrCnt advances only when it is already above 1; at 0
                                        ' or 1 the row takes the current value unchanged as its
                                        ' header ID.
                                        If IntHdrCnt > 1 Then
                                            IntHdrCnt = IntHdrCnt + 1
                                        End If
                                        .Item("HdrUnqID") = IntHdrCnt
                                        ' The group serial number is one more than the grid row
                                        ' count held in dsDep's control table.
                                        .Item("InsGrpSlNo") = dsDep.Tables("TBLCONTROL").Rows(0)("GetGridRowsCnt") + 1
                                        .Item("DTXTAOprtnID") = dsSingleRec.Tables(0).Rows(0)("OprtnName")
                                        .Item("DLTXTTrnProduct") = ""
                                        .Item("DLTXTTrnACNo") = ""
                                        .Item("DLTXTTrnBranchName") = ""
                                        'CurrDueAmt, OverDueAmt, PrevDueAmt, CurrPendingAmt,
                                        'PendAmt, PrevPendingAmt, Amount 
                                        DsApp.Tables("ApprRec").Rows(i)("OverDueAmt") = 0
                                        ' Once these are cleared, the source row's overdue amount
                                        ' reads 0 when the filtered view reaches it later, so it
                                        ' no longer passes the negative-amount test.
                                        DsApp.Tables("ApprRec").Rows(i)("PendAmt") = 0
                                        DsApp.Tables("ApprRec").Rows(i)("CurrDueAmt") = 0
                                        DsApp.Tables("ApprRec").Rows(i)("CurrPendingAmt") = 0
                                        DsApp.Tables("ApprRec").Rows(i)("PrevDueAmt") = 0
                                        DsApp.Tables("ApprRec").Rows(i)("PrevPendingAmt") = 0
                                        'Modified for 0011444
                                        If DsApp.Tables("ApprRec").Rows(i)("OsAmt") < 0 Then
                                            ' Only a negative outstanding amount is reset; a
                                            ' positive OSAmt keeps its value.
                                            DsApp.Tables("ApprRec").Rows(i)("OsAmt") = 0
                                        End If
                                    End If
                                End With
                            ElseIf Firstime <> 0 And dvApprRec.Table.DefaultView(ii)("OptnTypeID") <> 1 And (dvApprRec.Table.DefaultView(ii)("OverDueAmt") < 0 Or (dvApprRec.Table.DefaultView(ii)("OSAmt") < 0 And dvApprRec.Table.DefaultView(ii)("OptnTypeID") = 2)) Then
                                ' Later qualifying rows add their rounded amount, which is still
                                ' negative, to the last voucher row: with a first amount of 150.46
                                ' and a following OverDueAmt of -20, TxnAmount becomes 130.46, and
                                ' the matched row's own GL head column is set to -20.
                                With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                    If dvApprRec.Table.DefaultView(ii)("OptnTypeID") = 2 And dvApprRec.Table.DefaultView(ii)("OSAmt") < 0 Then
                                        .Item("TxnAmount") = .Item("TxnAmount") + Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OSAmt")), 2)
                                        .Item(DsApp.Tables("ApprRec").Rows(i)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OSAmt")), 2)
                                    Else
                                        .Item("TxnAmount") = .Item("TxnAmount") + Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OverDueAmt")), 2)
                                        .Item(DsApp.Tables("ApprRec").Rows(i)("GLHeadName")) = Math.Round(CDbl(dvApprRec.Table.DefaultView(ii)("OverDueAmt")), 2)
                                    End If
                                End With
                            End If
                        End If
                    Next
            Next
            Firstime = 0
        Catch
            ' Any exception is rethrown unchanged, so the caller sees the original error and stack
            ' trace.
            Throw
        End Try
    End Function

#End Region

#Region "Variable Declaration"
#End Region


End Class
End Namespace
