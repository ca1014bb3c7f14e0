' Loads a deposit account for display by unpacking the request XML into the shared dsOM dataset
' and swapping in the stored record returned in DS. It then re-derives control flags, field
' visibility, branch names and record status before serialising dsOM back to XML. FnChkRtnDS works
' through the class-level fields dsOM, ColnEntVar, strOPRTN, strgroupID and stroprbrid, so those
' fields must not be reused between its calls. The helpers below add a string column to a dataset
' table and fill it either for every row or for a single row.
Option Strict Off
Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports TTDataAccess.clsDataAcess
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_BS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DAL_Retail_Loans
Imports THEMEPROCBS.Retail_Loans_DSB_DB
Imports OM_DEPOSITS.DEPOSITS_OM.OM_TrnFinACOperations
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation


    ''' <summary>
    ''' Returns a three-slot array, of which slot 0 holds the status and slot 1 the XML, with slot 2
    ''' never set. Status "-1" means the stored record was found and prepared, and "0" means the XML
    ''' in DS parsed to an empty first table. If DS has no tables or no rows, both slots stay
    ''' Nothing. Oprtn is not read; the operation comes from evOprtnTag instead.
    ''' </summary>
    Public Function FnChkRtnDS(ByVal strUnqID As String, ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim strbrid, strprdid As String
            Dim StrRes(2), StrResp, strAcctId As String
            Dim dspb As New DataSet
            Dim strPbRes(2), strctrlid As String
            Dim strAcctBrId As String
            Dim dsRecstatus As DataSet
            Dim dsDDC As DataSet
            Dim strRecStatus() As String
            Dim strMatReqRes(2) As String
            Dim strDDCRes() As String
            Dim dsmatureq As DataSet
            Dim dsDORest As New DataSet
            Dim StrAcctBrName As String

            dsDDC = New DataSet
            dsmatureq = New DataSet
            dsRecstatus = New DataSet

            ' Fills dsOM and ColnEntVar from the incoming request, so every key and entity value
            ' below comes from the request and not from the stored record.
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strbrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
            strprdid = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
            strAcctId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
            strAcctBrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctBrID")

            ' The branch, product and account keys joined by pipes, for example "01|SB|1001",
            ' identify the record for the record-status lookup further down.
            strScrMVal = strbrid & "|" & strprdid & "|" & strAcctId
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' The request's control id is kept here because dsOM is replaced below by a copy of
            ' the stored record, which carries its own value.
            strctrlid = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            dsgroup = New DataSet
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            ' A "-1" result carries group XML in slot 1. Otherwise strgroupID keeps whatever value
            ' the field already held.
            If strgroup(0) = "-1" Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0)("GroupID")
            End If

            If DS.Tables.Count > 0 Then
                If DS.Tables.Item(0).Rows.Count > 0 Then
                    ' The first cell of the first row holds an XML document, which is parsed into
                    ' a fresh dataset.
                    StrResp = DS.Tables(0).Rows(0)(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(StrResp, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables.Item(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Restores the request's control id onto the copied record.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strctrlid

                            ' For operation "G", the business date from the session replaces the
                            ' stored business date and deposit date.
                            If strOPRTN = "G" Then
                                dsOM.Tables("TBLCONTROL").Rows(0)("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            End If
                            ' Re-read from the stored record, so the description lookups below use
                            ' the stored account id, while the branch and product ids still come
                            ' from the request.
                            strAcctId = dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")
                            FntaskgroupPB(dsOM)

                            strMatReqRes = objDAL.FnChkMaturityReq(strUnqID, strprid)
                            ' Results "-1" and 0 are handled the same way. Either way MatReq is
                            ' set only for the "RD" group, and any other result leaves it
                            ' unchanged.
                            If strMatReqRes(0) = "-1" And strgroupID = "RD" Then
                                dsmatureq = objTTDepr.FnXMLToDS(strMatReqRes(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("MatReq") = dsmatureq.Tables(0).Rows(0)("IsMaturityReq")
                            ElseIf strMatReqRes(0) = 0 And strgroupID = "RD" Then
                                dsmatureq = objTTDepr.FnXMLToDS(strMatReqRes(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("MatReq") = dsmatureq.Tables(0).Rows(0)("IsMaturityReq")
                            End If

                            ' The "NOSB" group leaves HdnSettlemt untouched, "SB" sets it to "N",
                            ' and every other group sets it to "Y".
                            If strgroupID <> "NOSB" Then
                                If strgroupID = "SB" Then
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "N"
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0)("HdnSettlemt") = "Y"
                                End If
                            End If
                            ' As with maturity, a "-1" or 0 result copies IsDDCReq into IsDDCNo,
                            ' and any other result leaves the field alone.
                            strDDCRes = objDAL.FnGetDDCNo(strUnqID, strprid)
                            If strDDCRes(0) = "-1" Then
                                dsDDC = objTTDepr.FnXMLToDS(strDDCRes(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDC.Tables(0).Rows(0)("IsDDCReq")
                            ElseIf strDDCRes(0) = 0 Then
                                dsDDC = objTTDepr.FnXMLToDS(strDDCRes(1), "")
                                dsOM.Tables("TBLCONTROL").Rows(0)("IsDDCNo") = dsDDC.Tables(0).Rows(0)("IsDDCReq")
                            End If

                            '----------SLF,JNTLY,EOS,FORS and ATOU scenario---------
                            If strOPRTN = "G" Then
                                ' Only when operation is "G" and the account type is one of the
                                ' five listed types. The guardian and relation fields are toggled
                                ' by the nominee's IsMinor flag, and the two branches differ only
                                ' in the fourth flag passed to FnTaskGroup.
                                If (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "SLF") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "JNTLY") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "EOS") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "FORS") Or (UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "ATOU") Then
                                    ' Reads the first nominee row, so DEP_tApplntNomneeDetl must
                                    ' hold at least one row for these account types.
                                    If dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0)("IsMinor") = "Y" Then
                                        FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                                    Else
                                        FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TTDDOB_DEP_tApplntNomneeDetl_TEXT", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TXTGuardBr_ID", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TXTGuardID_DEP_tNominGuardnLnk", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                                        FnTaskGroup(dsOM, "TXTRelnID", "y"c, "y"c, "n"c, "y"c, "n"c, Nothing, True)
                                    End If
                                End If
                            End If
                            ' Runs for every operation. The account type also sets evTaskName,
                            ' which FnTaskGroup can see through ColnEntVar, and any type not
                            ' listed changes neither the task name nor the fields.
                            If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "SLF" Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "JNTLY" Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "EOS" Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "FORS" Or UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "ATOU" Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                                FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            Else
                                If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "MINACCT" Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Minor Account")
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "CHKIsMinor", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "CHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIsMinor", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                ElseIf UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AccType")) = "OTH" Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                                    FnTaskGroup(dsOM, "LTXTGuardnReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTRelnID", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIsMinor", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                                End If
                            End If


                            '-----------Fetch Record Status-----------

                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")
                            ' The control id is written back again after the record-status call,
                            ' which receives ColnEntVar, and OprtnBranch is filled from stroprbrid
                            ' after that call.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strctrlid
                            dsOM.Tables("TBLCONTROL").Rows(0)("OprtnBranch") = stroprbrid

                            '------------For Getting branch name to display the value----------
                            If (strOPRTN <> "G") Then
                                ' The branch name lookup is skipped for "G". It uses the request
                                ' branch and product with the stored account id, and DBrID changes
                                ' only on a "-1" result.
                                strPbRes = objDAL.FnGetDescFld(strUnqID, strbrid, strprdid, strAcctId)
                                If strPbRes(0) = "-1" Then
                                    dspb = objTTDepr.FnXMLToDS(strPbRes(1), "")
                                    dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DBrID") = dspb.Tables(0).Rows(0)("BrName")
                                End If
                            End If
                            ' The account-branch description is looked up for every operation,
                            ' using the account branch id taken from the request.
                            strPbRes = objDAL.FnGetAcctbrDescFld(strUnqID, strAcctBrId, StrAcctBrName)
                            If strPbRes(0) = "-1" Then
                                dspb = objTTDepr.FnXMLToDS(strPbRes(1), "")
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0)("DAcctBrID") = dspb.Tables(0).Rows(0)("AcctBrID")
                            End If

                            '---------Fetch Record Status----------------
                            strRecStatus = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0)("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0)("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0)("AcctID"))
                            ' On a "-1" result, the send-to-edit flag and the last-modified user
                            ' and date are pushed into the entity collection, so FuncSetXMLString
                            ' serialises them with dsOM.
                            If strRecStatus(0) = "-1" Then
                                dsRecstatus = objTTDepr.FnXMLToDS(strRecStatus(1), "")
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsRecstatus.Tables(0).Rows(0)("SendToEdit")))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsRecstatus.Tables(0).Rows(0)("LstModBy")))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsRecstatus.Tables(0).Rows(0)("LstModDt")))
                            End If
                            StrRes(0) = "-1"
                            StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            StrRes(0) = "0"
                            StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        StrRes(0) = "0"
                        StrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Return StrRes
        Catch

            ' Rethrows the original exception with its stack intact; no status array is built on
            ' failure.
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets it to ItmVal on every row. When
    ''' ItmVal is empty, the column is still added but the rows keep DBNull. Adding a column name
    ''' that already exists raises an exception, which is rethrown. No value is returned, so callers
    ''' get Nothing.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For introw As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                ' Comparing with "" also treats Nothing as empty, so a Nothing ItmVal skips the
                ' assignment instead of failing on ToString.
                If ItmVal <> "" Then ' Avoid blank row addition from XML
                    DSet.Tables(0).Rows(introw).Item(ItmName) = ItmVal.ToString
                End If
            Next introw
        Catch

            Throw

        End Try
    End Function
    ''' <summary>
    ''' Works like FnAssignToDS but on a named table and with no blank check. An empty ItemVal is
    ''' written as an empty string, and a Nothing ItemVal fails on ToString after the column has
    ''' already been added.
    ''' </summary>
    Private Function FnAssignDS(ByRef DSet As DataSet, ByVal TableName As String, ByVal ItemName As String, _
                                ByVal ItemVal As String)
        Dim introw As Integer
        Try
            DSet.Tables(TableName).Columns.Add(ItemName, System.Type.GetType("System.String"))
            For introw = 0 To DSet.Tables(TableName).Rows.Count - 1
                DSet.Tables(TableName).Rows(introw).Item(ItemName) = ItemVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets one cell of the first table, adding the column only when RowID converts to 0. Callers
    ''' therefore have to pass row 0 first: for example "0" adds the column and fills row 0, then
    ''' "2" fills only row 2. Starting with any other row fails because the column is missing.
    ''' </summary>
    Public Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As String)
        Try
            ' With Option Strict Off, RowID is converted to a number for this test and for the row
            ' index below. Text that is not numeric raises a conversion error, which is rethrown.
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch

            Throw

        End Try
    End Function

End Class
End Namespace
