' Loads an instrument ledger group for editing and turns it into a grid dataset, plus a status
' code when there is nothing to edit. It also works out charges and adds them to appropriation
' rows. FnGetTxnDetForEdit reads the header and control rows of dsDep and caches them in class
' fields. It then checks the record status through objDal and builds one result row for each group
' serial number. Fn_SAM_sFrameChrgs fetches the charges for a filtered view and passes each one to
' FnAppendAdjChrgs. Each pass updates the same appropriation dataset, and the result is stored in
' the ActualApp field of the control row.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.IO.StringWriter

#End Region

Namespace DEPOSITS_OM
Partial Public Class OM_DepInstLdgr

#Region "Variable Declaration"

    'strIDHFetch: N=Fetch all
    'strIDHFetch: Y=Fetch IsIDH
    'strIDHFetch: V=Fetch IsIDH But View

#End Region

#Region "FnGetTxnDetForEdit"

    ''' <summary>
    ''' Returns the grid as attribute-format XML or a status code. The code is "0" when no record
    ''' status is found, when the select sends back a Msg reply, or when it sends back no tables for
    ''' an operation other than M or V. It is "2" for M and "3" for V when the select sends back no
    ''' tables. It also sets strApprove, strReject, strJVNo and several header columns. It needs row
    ''' 0 in both DEP_tInstLdgrHdr and TBLCONTROL of dsDep.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String


        Dim Amount As Double
        Dim HdrUnqId As Integer
        'strIDHFetch: N=Fetch all
        'strIDHFetch: Y=Fetch IsIDH
        'strIDHFetch: V=Fetch IsIDH But View
        Dim strTemp As String
        Dim intCount As Integer
        Dim intCountY As Integer
        Dim intCountX As Integer
        Dim strRecd() As String
        Dim intCounter As Integer
        Dim j As Integer
        Dim intst As Integer
        Dim intTRows As Integer


        Try
            ReDim strRecd(2)
            intCount = 0
            HdrUnqId = 1 'This variable is to display Header details setlmtID and SetlmtName
            ' A new set of datasets is made on each call so that rows from an earlier fetch are
            ' not carried over. dsDum is reused as scratch space for three different replies.
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet
            ''if condition added below for checking the operation is Modify
            If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                ' Only operations M, U and V refresh the product and the appropriation flag from
                ' the operation. A first element of "-1" means the XML in element 1 holds data.
                strResult = objDal.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                If strResult(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1), "")
                End If
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                ' If the reply has no tables, PrdID and AppropReq are cleared. If a table comes
                ' back with no rows, the header is left as it was.
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        ' strOprBrID still holds its earlier value at this point, because it is
                        ' reloaded from TBLCONTROL only further down.
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                    End If
                Else
                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""

                End If
            End If
            ' These reads come after the M/U/V block, which may rewrite the header. The cached
            ' values feed both DAL calls below.
            stroprID = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("OprID")
            intInsGrp = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID")
            strJVNo = ""
            strOprBrID = dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID")
            strIDHFetch = dsDep.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
            strBusnDt = dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BusnDt")
            Dim RecdStatus As String
            ' The operation is mapped to the status passed to the select: H gives Y, V gives V,
            ' and any other operation gives N.
            If strOperation = "H" Then
                RecdStatus = "Y" 'To Failitate lock
            Else
                If strOperation = "V" Then
                    RecdStatus = "V"
                Else
                    RecdStatus = "N"
                End If
            End If
            'strIDHFetch: Y=Fetch IsIDH
            'strIDHFetch: V=Fetch IsIDH But View
            strRecd = objDal.Func_DEP_sFetchRecdStat(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strIDHFetch)
            ' strRecd(0) is normalised here. It becomes "-1" only when a status row is found and
            ' its modify status, user and date are pushed into the entity values. Any other reply
            ' becomes "0", which makes the method return "0".
            If strRecd(0) <> "0" Then
                dsDum = objTdll.FnXMLToDS(strRecd(1), "")
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                        strRecd(0) = "-1"
                    Else
                        strRecd(0) = "0"
                    End If
                Else
                    strRecd(0) = "0"
                End If
            End If
            If strRecd(0) <> "0" Then
                ' dsResult was just replaced by an empty DataSet, and the loop below adds rows to
                ' dsResult.Tables(0). That is why this call must come before the select.
                Call FnInitResultDS()
                ' strJVNo is still empty here. The loop sets it only after the select.
                strRecd = objDal.Func_DEP_sInstLdgr_SEL(strUniqueID, strMnuId, strOprBrID, stroprID, strBusnDt, intInsGrp, RecdStatus, strJVNo, strIDHFetch)
                dsDum = objTdll.FnXMLToDS(strRecd(1), "")
                ' The reply is read as follows: table 1 lists the group serial numbers and table 0
                ' (intCount) holds the detail lines. A Msg column in table 0 marks a message reply
                ' instead of data.
                intTRows = 1
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Columns.Contains("Msg") = False Then
                        j = 1
                        intCounter = 0
                        intst = 0
                        ' With intst = 0 and j = 1, this outer loop runs exactly once.
                        For intCountX = intst To j - 1
                            For intCountY = 0 To dsDum.Tables(intTRows).Rows.Count - 1
                                'set the Dataview to pull data.
                                Dim dvTxnDet As DataView
                                dvTxnDet = New DataView(dsDum.Tables(intCount))
                                ' All reads below go through Table.DefaultView, so this RowFilter
                                ' is what picks the lines for the current serial number. Item(0)
                                ' is the first of those lines.
                                dvTxnDet.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(intTRows).Rows(intCountY).Item("insgrpSlno") & "'"
                                dvTxnDet.RowStateFilter = DataViewRowState.ModifiedCurrent
                                Dim drDest As DataRow
                                ' One result row is added for each serial number. intCounter is
                                ' the index of the newest row, so the With block points at the row
                                ' just added.
                                drDest = dsResult.Tables(0).NewRow
                                dsResult.Tables(0).Rows.Add(drDest)
                                With dsResult.Tables(0).Rows(intCounter)
                                    ' strJVNo and the header columns below are overwritten on
                                    ' every pass. After the loop they hold the values of the last
                                    ' serial number.
                                    strJVNo = dvTxnDet.Table.DefaultView.Item(0).Item("TxnJVNo")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID") = dvTxnDet.Table.DefaultView.Item(0).Item("AcctID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") = dvTxnDet.Table.DefaultView.Item(0).Item("BrID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID") = dvTxnDet.Table.DefaultView.Item(0).Item("PrdID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("CyID") = dvTxnDet.Table.DefaultView.Item(0).Item("CyID")
                                    dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DAcctID") = dvTxnDet.Table.DefaultView.Item(0).Item("AcctName")
                                    ' Only menu DM410 copies the bank details into the header.
                                    If strMnuId = "DM410" Then
                                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("IFSC") = dvTxnDet.Table.DefaultView.Item(0).Item("IFSC")
                                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BankName") = dvTxnDet.Table.DefaultView.Item(0).Item("BankName")
                                        dsDep.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BranchName") = dvTxnDet.Table.DefaultView.Item(0).Item("BranchName")
                                    End If
                                    .Item("HeadName") = dvTxnDet.Table.DefaultView.Item(0).Item("SetlmntName")
                                    .Item("BrID") = dvTxnDet.Table.DefaultView.Item(0).Item("BrID")
                                    .Item("PrdID") = dvTxnDet.Table.DefaultView.Item(0).Item("PrdID")
                                    .Item("AcctID") = dvTxnDet.Table.DefaultView.Item(0).Item("AcctID")
                                    .Item("TxnBranch") = dvTxnDet.Table.DefaultView.Item(0).Item("TxnBrID")
                                    .Item("TxnProduct") = dvTxnDet.Table.DefaultView.Item(0).Item("TxnPrdID")
                                    .Item("TxnACNo") = dvTxnDet.Table.DefaultView.Item(0).Item("TxnAcctNo")
                                    .Item("TxnJVNo") = dvTxnDet.Table.DefaultView.Item(0).Item("TxnJVNo")
                                    .Item("TxnChqNo") = dvTxnDet.Table.DefaultView.Item(0).Item("InstrNo")
                                    .Item("CBOChequeType") = dvTxnDet.Table.DefaultView.Item(0).Item("Chequetype")
                                    .Item("TXTMICRNO") = dvTxnDet.Table.DefaultView.Item(0).Item("MICRno")
                                    .Item("TxnDraweeBnk") = dvTxnDet.Table.DefaultView.Item(0).Item("DrawnBnk")
                                    .Item("TxnDraweeBrn") = dvTxnDet.Table.DefaultView.Item(0).Item("DrawnBr")
                                    .Item("TxnInFavour") = dvTxnDet.Table.DefaultView.Item(0).Item("InFavourof")
                                    .Item("GLType") = dvTxnDet.Table.DefaultView.Item(0).Item("GLHeadIdCD")
                                    .Item("GLHead") = dvTxnDet.Table.DefaultView.Item(0).Item("GLHead")
                                    ' Instrument, value and available dates are turned into
                                    ' strings with the culture held in cul.
                                    If IsNothing(dvTxnDet.Table.DefaultView.Item(0).Item("InstrDt")) = False Then
                                        .Item("TxnChqDt") = Convert.ToString(dvTxnDet.Table.DefaultView.Item(0).Item("InstrDt"), cul)
                                    Else
                                        .Item("TxnChqDt") = dvTxnDet.Table.DefaultView.Item(0).Item("InstrDt")
                                    End If
                                    If IsNothing(dvTxnDet.Table.DefaultView.Item(0).Item("ValueDt")) = False Then
                                        .Item("ValueDt") = Convert.ToString(dvTxnDet.Table.DefaultView.Item(0).Item("ValueDt"), cul)
                                    Else
                                        .Item("ValueDt") = dvTxnDet.Table.DefaultView.Item(0).Item("ValueDt")
                                    End If
                                    If IsNothing(dvTxnDet.Table.DefaultView.Item(0).Item("AvailDt")) = False Then
                                        .Item("AvailDt") = Convert.ToString(dvTxnDet.Table.DefaultView.Item(0).Item("AvailDt"), cul)
                                    Else
                                        .Item("AvailDt") = dvTxnDet.Table.DefaultView.Item(0).Item("AvailDt")
                                    End If
                                    .Item("Narration") = dvTxnDet.Table.DefaultView.Item(0).Item("Narration")
                                    .Item("Option") = dvTxnDet.Table.DefaultView.Item(0).Item("SetGLHeadID")
                                    .Item("PKID") = dvTxnDet.Table.DefaultView.Item(0).Item("PK_ID")
                                    .Item("IDHID") = dvTxnDet.Table.DefaultView.Item(0).Item("IDHID")
                                    .Item("AutoCr") = dvTxnDet.Table.DefaultView.Item(0).Item("AutoCr")
                                    .Item("GLHeadGrp") = dvTxnDet.Table.DefaultView.Item(0).Item("GLHeadGrp")
                                    .Item("VchType") = dvTxnDet.Table.DefaultView.Item(0).Item("VchType")
                                    .Item("InsGrpSlNo") = dvTxnDet.Table.DefaultView.Item(0).Item("InsGrpSlNo")
                                    .Item("AOprtnID") = dvTxnDet.Table.DefaultView.Item(0).Item("AOprtnID")
                                    .Item("DTXTAOprtnID") = dvTxnDet.Table.DefaultView.Item(0).Item("DTXTAOprtnID")
                                    .Item("DLTXTTrnProduct") = dvTxnDet.Table.DefaultView.Item(0).Item("DLTXTTrnProduct")
                                    .Item("DLTXTTrnACNo") = dvTxnDet.Table.DefaultView.Item(0).Item("DLTXTTrnACNo")
                                    .Item("DLTXTTrnBranchName") = dvTxnDet.Table.DefaultView.Item(0).Item("DLTXTTrnBranchName")
                                    .Item("BRSID") = dvTxnDet.Table.DefaultView.Item(0).Item("BRDID") 'Added on 06/01/2007
                                    .Item("IsIDH") = dvTxnDet.Table.DefaultView.Item(0).Item("IsIDH")
                                    .Item("GrdRecStatus") = dvTxnDet.Table.DefaultView.Item(0).Item("GrdRecStatus") 'Added on 13/07/2011
                                    .Item("TokenNo") = dvTxnDet.Table.DefaultView.Item(0).Item("TokenNo")
                                    .Item("Purpose") = dvTxnDet.Table.DefaultView.Item(0).Item("Purpose")
                                    .Item("ChargeID") = dvTxnDet.Table.DefaultView.Item(0).Item("ChargeID") 'added on 06/11/2012
                                    .Item("OprID") = dvTxnDet.Table.DefaultView.Item(0).Item("OprID")
                                    .Item("InsGrpID") = intInsGrp
                                    ' DDCID is copied only when the header has that column.
                                    ' Otherwise the column is removed from the result after the
                                    ' loop.
                                    If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") Then
                                        .Item("DDCID") = dvTxnDet.Table.DefaultView.Item(0).Item("DDCID")
                                    End If
                                    ' Rows next to each other that share a TxnID get the same
                                    ' HdrUnqID. For TxnIDs T1, T1, T2 the values are 1, 1, 2. Only
                                    ' the row just before is compared, so T1, T2, T1 gives 1, 2,
                                    ' 3.
                                    If intCounter = 0 Then
                                        .Item("HdrUnqID") = HdrUnqId
                                    Else
                                        If dvTxnDet.Table.DefaultView.Item(0).Item("TxnID") = dsResult.Tables(0).Rows(intCounter - 1).Item("TxnID") Then
                                            .Item("HdrUnqID") = dsResult.Tables(0).Rows(intCounter - 1).Item("HdrUnqID")
                                        Else
                                            HdrUnqId = HdrUnqId + 1
                                            .Item("HdrUnqID") = HdrUnqId
                                        End If

                                    End If
                                    ' TxnID is written after the check above. That check reads
                                    ' TxnID only from the earlier row, so this order must stay.
                                    .Item("TxnID") = dvTxnDet.Table.DefaultView.Item(0).Item("TxnID")
                                    .Item("FASTxnID") = dvTxnDet.Table.DefaultView.Item(0).Item("FASTxnID")
                                    .Item("CyID") = dvTxnDet.Table.DefaultView.Item(0).Item("CyID")
                                    .Item("TmpVch") = dvTxnDet.Table.DefaultView.Item(0).Item("TmpVch")
                                    .Item("AcctName") = dvTxnDet.Table.DefaultView.Item(0).Item("AcctName")
                                    ' Every line of the serial number adds its amount to
                                    ' TxnAmount, except ABB_CHARGES. Each line's amount also goes
                                    ' into a column named after its GLHeadName. For Principal
                                    ' 1000, Interest 50 and ABB_CHARGES 10, TxnAmount is 1050 and
                                    ' the three head columns hold 1000, 50 and 10.
                                    For inti = 0 To dvTxnDet.Table.DefaultView.Count - 1
                                        If dvTxnDet.Table.DefaultView.Item(inti).Item("GLHeadName") <> "ABB_CHARGES" Then
                                            Amount = Amount + CDbl(dvTxnDet.Table.DefaultView.Item(inti).Item("TxnAmt"))
                                        End If
                                        .Item("TxnAmount") = Amount
                                        .Item(dvTxnDet.Table.DefaultView.Item(inti).Item("GLHeadName")) = dvTxnDet.Table.DefaultView.Item(inti).Item("TxnAmt")
                                    Next
                                    ' Amount is reset so that the next serial number's total
                                    ' starts from zero.
                                    Amount = 0
                                    'Code Added for Edit operation on 08/01/2010
                                    intCounter = intCounter + 1
                                    ' Each group overwrites Approve and Reject, so the last group
                                    ' decides them unless operation H forces them below.
                                    strApprove = dvTxnDet.Table.DefaultView.Item(0).Item("Approve")
                                    strReject = dvTxnDet.Table.DefaultView.Item(0).Item("Reject")
                                    ' This runs once for each serial number, while the view is
                                    ' still filtered to that number.
                                    FnFetchAppropDetEdit(dvTxnDet)

                                End With
                            Next

                        Next


                        ' Operation H always sends back N for both flags, whatever the data says.
                        If strOperation = "H" Then
                            strApprove = "N"
                            strReject = "N"
                        End If

                        ' If the header has no DDCID column, the result table drops it too, so the
                        ' XML matches the header layout.
                        If dsDep.Tables("DEP_tInstLdgrHdr").Columns.Contains("DDCID") = False Then
                            dsResult.Tables(0).Columns.Remove("DDCID")
                        End If
                        strTemp = objTdll.FnXMLInAttrFrmt(dsResult)
                    Else
                        strTemp = "0"
                        strApprove = "N"
                        strReject = "N"
                    End If
                Else
                    ' When the select sends back no tables, M and V give their own codes with
                    ' approval set to Y. Any other operation gives "0".
                    If strOperation = "M" Then
                        strTemp = "2"
                        strApprove = "Y"
                        strReject = "N"
                    ElseIf strOperation = "V" Then
                        strTemp = "3"
                        strApprove = "Y"
                        strReject = "N"
                    Else
                        strTemp = "0"
                        strApprove = "N"
                        strReject = "N"
                    End If
                End If
            Else
                strTemp = "0"
                strApprove = "N"
                strReject = "N"
            End If
        Catch ex As Exception
            Throw
        End Try
        Return strTemp
    End Function

#End Region 'End Function to fetch data for edit function

#Region "Fn_SAM_sFrameChrgs"

    ''' <summary>
    ''' Fetches the charges for the first row's settlement head, branch, product and account and
    ''' applies each one to DsAppr. Errors are passed on to the caller, and ActualApp keeps
    ''' whatever the last completed pass wrote.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String


        Dim DsChrg As DataSet
        Dim DsTemp As DataSet
        Dim intCol As Integer
        Dim strTemp As String
        Dim strTemp1 As String
        Try
            DsChrg = New DataSet
            DsTemp = New DataSet
            ' The charge lookup uses the first row of the view's current DefaultView filter for
            ' the settlement head, branch, product and account.
            strTemp1 = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Dview.Table.DefaultView.Item(0).Item("SetGLHeadID"), Dview.Table.DefaultView.Item(0).Item("BrID"), Dview.Table.DefaultView.Item(0).Item("PrdID"), Dview.Table.DefaultView.Item(0).Item("AcctID"), strBusnDt)
            ' An empty reply leaves DsChrg as an empty DataSet, so the loop below is skipped.
            If strTemp1 <> "" Then
                DsChrg = objTdll.FnXMLToDS(strTemp1, "")
            End If
            If DsChrg.Tables.Count > 0 Then
                If DsChrg.Tables(0).Rows.Count > 0 Then
                    For intCol = 0 To DsChrg.Tables(0).Rows.Count - 1
                        ' FnAppendAdjChrgs returns DsAppr itself, so each pass builds on the one
                        ' before. ActualApp is rewritten on every pass, and after the last pass it
                        ' holds every charge applied.
                        DsTemp = FnAppendAdjChrgs(StrUnqID, DsChrg, intCol, Dview.Table.DefaultView.Item(0).Item("PrdID"), DsAppr)
                        dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(DsTemp)
                    Next
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return strTemp
    End Function

#End Region

#Region "FnAppendAdjChrgs"

    ''' <summary>
    ''' Adds the charge at position intChrg of DsChrg to the matching appropriation rows of DsAppr
    ''' and returns that same dataset. Any exception is passed on to the caller.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef DsAppr As DataSet) As DataSet

        'charge are given as output of this function. 
        Dim DsStr As DataSet
        Dim DsTemp As DataSet
        Dim DsData As DataSet
        Dim dvTemp As DataView 'This dataview is used to avoid  add and delete after adding extra col.
        Dim inti As Integer
        Dim DsAdjCharges As DataSet
        Dim DsNonAdjCharges As DataSet
        Dim strCheck As String
        Try
            DsStr = New DataSet
            DsTemp = New DataSet
            DsAdjCharges = New DataSet
            DsNonAdjCharges = New DataSet
            ' Only row 0 of the first table from the charge routine is used, for its ChrgAmt and
            ' OptnTypeID.
            DsTemp = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))

            'Above Variable Contains the Charge Name/s, Charge Amount/s.
            DsData = DsAppr

            ' DsData refers to the caller's DsAppr, so every change below is seen by the caller.
            For inti = 0 To DsData.Tables(0).Rows.Count - 1
                dvTemp = New DataView(DsData.Tables(0))
                ' The filter looks for a row of the same account, branch and product whose
                ' OverDueAmt already equals the charge and whose OptnTypeID matches. A match
                ' counts as the charge being there already.
                strCheck = "AcctID='" & DsData.Tables(0).Rows(inti).Item("AcctID") & "' and BrID='" & DsData.Tables(0).Rows(inti).Item("BrID") & "' And PrdID='" & DsData.Tables(0).Rows(inti).Item("PrdID") & "' AND OverDueAmt='" & CDbl(DsTemp.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & DsTemp.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                dvTemp.Table.DefaultView.RowFilter = strCheck

                ' The charge is added only when no such row exists and this row has the same
                ' option type. Rows changed earlier in the loop take part in later filters with
                ' their new amounts.
                If dvTemp.Table.DefaultView.Count = 0 Then
                    If DsTemp.Tables(0).Rows(0).Item("OptnTypeID") = DsData.Tables(0).Rows(inti).Item("OptnTypeID") Then
                        DsData.Tables(0).Rows(inti).Item("OptnAmt") = 0
                        ' With OverDueAmt 200 and a charge of 50, OverDueAmt becomes 250. PendAmt,
                        ' CurrDueAmt and CurrPendingAmt each go up by 50, and OptnAmt is set to 0.
                        DsData.Tables(0).Rows(inti).Item("OverDueAmt") = CDbl(DsData.Tables(0).Rows(inti).Item("OverDueAmt")) + CDbl(DsTemp.Tables(0).Rows(0).Item("ChrgAmt"))
                        DsData.Tables(0).Rows(inti).Item("PendAmt") = CDbl(DsData.Tables(0).Rows(inti).Item("PendAmt")) + CDbl(DsTemp.Tables(0).Rows(0).Item("ChrgAmt"))
                        DsData.Tables(0).Rows(inti).Item("CurrDueAmt") = CDbl(DsData.Tables(0).Rows(inti).Item("CurrDueAmt")) + CDbl(DsTemp.Tables(0).Rows(0).Item("ChrgAmt"))
                        DsData.Tables(0).Rows(inti).Item("CurrPendingAmt") = CDbl(DsData.Tables(0).Rows(inti).Item("CurrPendingAmt")) + CDbl(DsTemp.Tables(0).Rows(0).Item("ChrgAmt"))
                    End If
                End If
            Next
            ' Returns the same dataset as DsAppr. Its table's DefaultView keeps the last RowFilter
            ' set in the loop.
            Return DsData
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
'CLASS ENDS HERE
End Namespace
