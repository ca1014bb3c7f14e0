' Handles back-office actions for a deposit account held in the shared DataSet dsOM: rejecting a
' pending account, saving it as a draft, fetching a saved copy by key, and turning child-approval
' errors into messages. FnReject, FnSetDraft and FnFetchHDU first load dsOM and the entity
' variables from the request XML and build the key BrID|PrdID|AcctID into strScrMVal. Each then
' ends by serializing dsOM and the accumulated StrErrMsg back to XML. FnChkChildApproval reads
' dsOM without loading it, so dsOM must already be loaded when it is called. Status arrays carry a
' code in element 0 and XML or a message in element 1, and a code of "-1" is the one that leads to
' commit or further processing.
Imports System.Data.SqlClient
Imports System.Math
Imports System.String
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports BL_DEPOSITS.BL_Deposits
Imports THEMEPROCBS.clsintparam

Namespace DEPOSITS_OM
Partial Public Class OM_DepAcctCreation

    ''' <summary>
    ''' Runs the child-approval check for the account already loaded in dsOM and merges any errors
    ''' it reports into StrErrMsg and into the caller's strLclRet. The ds parameter is not read.
    ''' strLclRet is both input and output: its earlier status seeds the message, and when errors
    ''' are found both of its elements are overwritten.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim ChildApprove_RetVal(2) As String
            Dim ds1 As DataSet
            Dim i As Integer
            Dim strevBusnsDt As String
            Dim strAcctID, strBrID, StrOpeningDate, strPrdID As String
            Dim strnewErrMsg As String

            ' The business date comes from the entity variables and is passed to the check
            ' together with the branch, product and account of the first master row.
            strevBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strPrdID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")

            ChildApprove_RetVal = objDAL.FnDepChkBOChildApproval(strUnqID, strBrID, strPrdID, strAcctID, strevBusnsDt)
            ' If the caller's earlier result already failed with "0", its message becomes the
            ' starting text, so new errors are appended after it rather than replacing it.
            If strLclRet(0) = "0" Then
                StrErrMsg = strLclRet(1)
            End If
            ds1 = New DataSet
            ' Here "0" from the check means it returned a list of errors as XML. Any other code
            ' leaves strLclRet untouched and adds no messages.
            If ChildApprove_RetVal(0) = "0" Then
                ds1 = objTTDepr.FnXMLToDS(ChildApprove_RetVal(1), "")
                For i = 0 To ds1.Tables(0).Rows.Count - 1
                    ' strLclRet(0) becomes "0" only when at least one error row exists. An empty
                    ' list leaves the caller's status as it was.
                    strLclRet(0) = ChildApprove_RetVal(0)
                    ' Each row's ERRORNO is looked up as a message text in strLang, its
                    ' placeholders are filled from VALUE, and the result is appended as an ERROR
                    ' entry. With two rows, two entries are added in row order.
                    strerrmsg1 = objTTDepr.FNReadResource(ds1.Tables(0).Rows(i).Item("ERRORNO"), strLang, "MSG")
                    strnewErrMsg = clsXMLMessage.FnAssgnMsgParam(ds1.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ds1.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", strnewErrMsg, "")
                    strLclRet(1) = StrErrMsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects the pending record through the unauthorized store. Unless that returns "0", the
    ''' account is marked rejected in the same transaction, its values as they were. The
    ''' transaction commits with P004 only when the final status is "-1"; otherwise Err006 is added
    ''' and it rolls back.
    ''' </summary>
    Public Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DepApplicant As DataSet = New DataSet
            Dim dsacct As DataSet = New DataSet
            Dim strnewObjXML As String
            Dim strResult(2) As String
            Dim RejectRetVal(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Branch, product and account joined with "|" form the record key for the unauthorized
            ' store. For example, "01", "SB" and "100" give "01|SB|100".
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            ' The unique ID names the connection and transaction for every objTxn call below. The
            ' same string must be used to commit, roll back and close them.
            strUnqID = strUsrID + strMnuID + strDatetime
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DATranINI)
            ' This flag tells the Catch block that a transaction is open and must be rolled back.
            strTxnFlg = "Y"
            RejectRetVal = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, stroprbrid)
            If RejectRetVal(0) <> "0" Then
                Dim DsCopy As DataSet = New DataSet
                Dim dsCopyNomnee As DataSet = New DataSet
                ' The copy lets the nominee XML be reshaped for the update while dsOM keeps its
                ' original form for the response built at the end.
                DsCopy = dsOM.Copy
                Dim strNomnee As String
                Dim dsNomnee_GrdXml As DataSet
                ' The rewrite runs only when nominee grid XML is present. An empty value goes to
                ' the update unchanged.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") <> "" Then
                    strNomnee = DsCopy.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml")
                    dsNomnee_GrdXml = objTTDepr.FnXMLToDS(strNomnee, "")            ' get ds NomamddtlGrdxml from tblcontrol's xml
                    dsCopyNomnee = dsNomnee_GrdXml.Copy
                    ' NomAddr holds the nested address XML that FnFetchHDU adds to each nominee
                    ' row. It is dropped so that column is not part of the update.
                    If dsCopyNomnee.Tables(0).Columns.Contains("NomAddr") Then
                        dsCopyNomnee.Tables(0).Columns.Remove("NomAddr")
                    End If
                    DsCopy.Tables("TBLCONTROL").Rows(0).Item("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsCopyNomnee) 'set ds NomamddtlGrdxml without adddtl to tblcontrolGrdXml
                End If
                ' The update's result replaces the reject result, so its status alone decides
                ' commit or rollback below. Its message also replaces StrErrMsg.
                RejectRetVal = objDAL.FnsDEPUpdAcctMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsCopy, StrErrMsg), AllowOverride)
                StrErrMsg = RejectRetVal(1)
            End If
            If RejectRetVal(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            ' The response is built from dsOM, not DsCopy, so the caller gets back the nominee XML
            ' it sent, NomAddr included.
            RejectRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            FnReject = RejectRetVal
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            ' Finally closes the connection under strUnqID on every exit path.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen state as a draft inside its own transaction. The draft is inserted
    ''' when no draft key is present and updated otherwise, and commit happens only when the draft
    ''' store returns "-1".
    ''' </summary>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()
        Try
            Dim strResult(2) As String
            Dim SetDraftRetVal(2) As String
            Dim strNewXml As String
            Dim strApplnLName As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The complete dsOM, with every table, is stored as the draft body.
            strNewXml = objTTDepr.FnDSToXML(dsOM)

            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            strApplnLName = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("ApplntLName")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            strUnqID = strUsrID + strMnuID + strDatetime
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.DATranINI)
            strTxnFlg = "Y"

            ' HDU_PK_ID is the key of an existing draft. An empty value means this screen has not
            ' been saved as a draft yet.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


            With objDrafts
                If strKeyID = "" Then
                    ' A new draft is stored under the BrID|PrdID|AcctID key and the operating
                    ' branch, with the applicant's last name passed alongside.
                    SetDraftRetVal = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, stroprbrid, strApplnLName, strNewXml, strUsrID, strDatetime)
                Else
                    SetDraftRetVal = .FnUpdateDraft(strUnqID, strKeyID, strApplnLName, strNewXml, strUsrID, strDatetime)
                End If
            End With
            ' On success the transaction commits before the P005 message is appended. On any other
            ' code it rolls back and P026 is added, and both paths return dsOM with the message.
            If SetDraftRetVal(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                SetDraftRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                SetDraftRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUnqID)
            Return SetDraftRetVal
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Loads a stored copy of the account by the key in TBLCONTROLDEF.HDU_PK_ID, using the strOPRTN
    ''' mode to choose the source. It opens no transaction and uses the strUnqID the caller passes.
    ''' When the key is empty or the fetch does not return "-1", V017 is appended to the response.
    ''' </summary>
    Public Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim strResult(2) As String
            Dim strOmstoreproc(2) As String
            Dim FetchRetVal(2) As String
            Dim strBrID, strPrdID, strAcctID As String
            Dim dscustom As New DataSet
            Dim dsacctint As New DataSet
            Dim DepMstDt, Tmp As New DataTable("DEP_tDepAcctMst")
            Dim NomnDt, tmpnomnee As New DataTable("DEP_tApplntNomneeDetl")
            Dim AcctChrgDt As New DataTable("Dep_tAcctCharges")
            Dim AcctNomDt As New DataTable("DEP_tAcctNominLnk")
            Dim CusMstDt As New DataTable("CUS_tCusMst")
            Dim tblAcctGuard As New DataTable("DEP_tAcctGuardLnk")
            Dim tblNomineeGuard As New DataTable("DEP_tNominGuardnLnk")
            Dim tblAddDetl, tmpaddr As New DataTable("SAM_tAddDetl")
            Dim tblControl As New DataTable("TBLCONTROL")
            Dim tblControlDef As New DataTable("TBLCONTROLDEF")
            Dim tblOMTask As New DataTable("TBLOMTASK")
            Dim dsresult As New DataSet
            Dim dsparam As DataSet
            Dim strDepType As String
            Dim k As Integer
            Dim dsrecstatus As New DataSet
            Dim strrecstatus() As String
            Dim straddresult(2) As String
            Dim ctr As Integer
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strBrID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strPrdID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcctID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")

            strScrMVal = strBrID & "|" & strPrdID & "|" & strAcctID

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' The group ID for this screen is kept in strgroupID only when the lookup returns
            ' "-1"; otherwise the earlier value stays.
            strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
            If strgroup(0) = "-1" Then
                dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                strgroupID = dsgroup.Tables(0).Rows(0).Item("GroupID")
            End If

            strTxnFlg = "Y"
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' With no key there is nothing to fetch: the status is "0" and the request XML is
            ' echoed, which triggers V017 below.
            If strKeyID <> "" Then
                ' Modes "G" and "U" read the draft store and the unauthorized store, and
                ' FnChkRtnDS handles the stored XML. Any other mode except "H" leaves FetchRetVal
                ' unset.
                If strOPRTN = "G" Then
                    FetchRetVal = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If FetchRetVal(0) = "-1" Then
                        FetchRetVal = FnChkRtnDS(strUnqID, objTTDepr.FnXMLToDS(FetchRetVal(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    FetchRetVal = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If FetchRetVal(0) = "-1" Then
                        FetchRetVal = FnChkRtnDS(strUnqID, objTTDepr.FnXMLToDS(FetchRetVal(1), ""), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    Dim tmpnomdtl, tmpnom, dsaddresult As New DataSet
                    ' These copies of the request's own tables are carried into the rebuilt dsOM.
                    ' Only the master, customer, guardian link (for MINACCT), nominee grid XML,
                    ' addresses, interest parameters and charges come from the fetched record.
                    tmpnomnee = dsOM.Tables("DEP_tApplntNomneeDetl").Copy
                    AcctNomDt = dsOM.Tables("DEP_tAcctNominLnk").Copy
                    CusMstDt = dsOM.Tables("CUS_tCusMst").Copy
                    tblControl = dsOM.Tables("TBLCONTROL").Copy
                    tblControlDef = dsOM.Tables("TBLCONTROLDEF").Copy
                    tblNomineeGuard = dsOM.Tables("DEP_tNominGuardnLnk").Copy
                    AcctChrgDt = dsOM.Tables("Dep_tAcctCharges").Copy
                    tblOMTask = dsOM.Tables("TBLOMTASK").Copy
                    tblAcctGuard = dsOM.Tables("DEP_tAcctGuardLnk").Copy
                    Dim AccType, strlnkID As String
                    FetchRetVal = objDAL.FnsDEPSelAcctMst(strUnqID, strOPRTN, strMnuID, "", "", "", strKeyID)
                    If FetchRetVal(0) = "-1" Then
                        dscustom = objTTDepr.FnXMLToDS(FetchRetVal(1), "")
                        DepMstDt = dscustom.Tables("DEP_tDepAcctMst").Copy
                        ' Four extra D columns are added and blanked on the first row only. Any
                        ' further fetched master rows keep them null.
                        DepMstDt.Columns.Add("DBrID", Type.GetType("System.String"))
                        DepMstDt.Columns.Add("DPrdID", Type.GetType("System.String"))
                        DepMstDt.Columns.Add("DIntrodNo", Type.GetType("System.String"))
                        DepMstDt.Columns.Add("DCusID", Type.GetType("System.String"))
                        DepMstDt.Rows(0).Item("DBrID") = ""
                        DepMstDt.Rows(0).Item("DPrdID") = ""
                        DepMstDt.Rows(0).Item("DIntrodNo") = ""
                        DepMstDt.Rows(0).Item("DCusID") = ""
                        DepMstDt.TableName = "DEP_tDepAcctMst"
                        ' The fetched customer table replaces the request copy taken above.
                        CusMstDt = dscustom.Tables("CUS_tCusMst").Copy
                        CusMstDt.TableName = "CUS_tCusMst"
                        ' The guardian link is taken from the fetched record only for MINACCT
                        ' accounts. Other types keep the request's copy.
                        If UCase(dscustom.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "MINACCT" Then
                            tblAcctGuard = dscustom.Tables("DEP_tAcctGuardLnk").Copy
                            tblAcctGuard.TableName = "DEP_tAcctGuardLnk"
                        End If
                        Dim strcusId As String = dscustom.Tables("DEP_tDepAcctMst").Rows(0).Item("cusID")
                        ' Nominee rows and link rows are paired by position. Row k of the nominee
                        ' table takes NominReln from row k of the link table, so both tables must
                        ' list nominees in the same order and count.
                        If dscustom.Tables.Contains("DEP_tAcctNominLnk") And dscustom.Tables.Contains("DEP_tApplntNomneeDetl") Then
                            NomnDt = dscustom.Tables("DEP_tApplntNomneeDetl").Copy
                            NomnDt.TableName = "DEP_tApplntNomneeDetl"
                            NomnDt.Columns.Add("NominReln", Type.GetType("System.String"))
                            NomnDt.Columns.Add("IfExists", Type.GetType("System.String"))
                            NomnDt.Columns.Add("NomAddr", Type.GetType("System.String"))
                            NomnDt.Columns.Add("GrdRecStatus", Type.GetType("System.String"))
                            For k = 0 To NomnDt.Rows.Count - 1
                                NomnDt.Rows(k).Item("NominReln") = dscustom.Tables("DEP_tAcctNominLnk").Rows(k).Item("NominReln")
                                NomnDt.Rows(k).Item("IfExists") = ""
                                ' Each nominee's address is fetched by NominID with type "NOM". On
                                ' "-1" it is stored as attribute-format XML in NomAddr; otherwise
                                ' NomAddr stays null for that row.
                                straddresult = objAdds.FuncFetchAddDetail_H(strUnqID, dscustom.Tables("DEP_tApplntNomneeDetl").Rows(k).Item("NominID"), "NOM", "")
                                If straddresult(0) = "-1" Then
                                    dsaddresult = New DataSet
                                    dsaddresult = objTTDepr.FnXMLToDS(straddresult(1), "")
                                    NomnDt.Rows(k).Item("NomAddr") = objTTDepr.FnXMLInAttrFrmt(dsaddresult)
                                End If
                            Next
                            ' Renamed ITEMDET inside a DataSet named NewDataSet, the nominee table
                            ' is serialized into TBLCONTROL.NominDtls_GrdXml. FnReject later
                            ' strips NomAddr from this same XML.
                            NomnDt.TableName = "ITEMDET"
                            tmpnom = New DataSet("NewDataSet")
                            tmpnom.Tables.Add(NomnDt)
                            tblControl.Rows(0).Item("NominDtls_GrdXml") = objTTDepr.FnXMLInAttrFrmt(tmpnom)
                        End If
                        ' "N" reads the address of the customer (cusID, "Cus"). Any other value
                        ' reads the account-level address keyed by BrID|PrdID|AcctID ("DepCus").
                        If dscustom.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctLvlAddr") = "N" Then
                            straddresult = objAdds.FuncFetchAddDetail_H(strUnqID, strcusId, "Cus", "")
                        Else
                            straddresult = objAdds.FuncFetchAddDetail_H(strUnqID, strScrMVal, "DepCus", strPrdID)
                        End If
                        ' Either branch leaves straddresult(0) at "-1", so the assembly at 315
                        ' runs whether or not an address was found. On a miss, ApplnAddr keeps the
                        ' request's value.
                        If straddresult(0) = "-1" Then
                            dsaddresult = New DataSet
                            dsaddresult = objTTDepr.FnXMLToDS(straddresult(1), "")
                            tblControl.Rows(0).Item("ApplnAddr") = objTTDepr.FnXMLInAttrFrmt(dsaddresult)
                        Else
                            straddresult(0) = "-1"
                        End If
                        Dim dslnkresult As DataSet
                        dslnkresult = New DataSet
                        Dim strDepTyp As String
                        dslnkresult = objDAL.FnselLnkID(strUnqID, strKeyID)
                        ' The deposit type is the first column of the first row of the link
                        ' lookup. An empty result table makes this line throw.
                        strDepTyp = dslnkresult.Tables(0).Rows(0).Item(0)
                        strAccparam = objparam.FnGetHisAcctIntParam(strUnqID, strBrID, strPrdID, strDepTyp, strAcctID)
                        ' Interest parameters are stored in element format under TBLCONTROL.param.
                        ' As with the address, a failed lookup is forced to "-1" and leaves param
                        ' unchanged.
                        If strAccparam(0) = "-1" Then
                            dsacctint = objTTDepr.FnXMLToDS(strAccparam(1), "")
                            dsacctint.Tables(0).TableName = "ITEMDET"
                            tblControl.Rows(0).Item("param") = objTTDepr.FnXMLInEltFrmt(dsacctint)
                        Else
                            strAccparam(0) = "-1"
                        End If
                        ' All fetched charge IDs (first column) are joined with "|" and appended
                        ' to ChargeId on the request's first charge row. For example, charges C1,
                        ' C2 and C3 give "C1|C2|C3", because only the last row gets no separator.
                        For k = 0 To dscustom.Tables("Dep_tAcctCharges").Rows.Count - 1
                            If (dscustom.Tables("Dep_tAcctCharges").Rows.Count - 1 = k) Or (dscustom.Tables("Dep_tAcctCharges").Rows.Count = 1) Then
                                AcctChrgDt.Rows(0).Item("ChargeId") += dscustom.Tables("Dep_tAcctCharges").Rows(k).Item(0)
                            Else
                                AcctChrgDt.Rows(0).Item("ChargeId") += dscustom.Tables("Dep_tAcctCharges").Rows(k).Item(0) + "|"
                            End If
                        Next
                        AcctChrgDt.TableName = "Dep_tAcctCharges"
                        If straddresult(0) = "-1" Then
                            ' dsOM is rebuilt as a DETAIL DataSet of ten tables. Each table was
                            ' produced by Copy, so none belongs to another DataSet; Tables.Add
                            ' would throw for a table still owned by another DataSet.
                            dsOM = New DataSet
                            dsOM.Tables.Add(DepMstDt)
                            dsOM.Tables.Add(CusMstDt)
                            dsOM.Tables.Add(tblControl)
                            dsOM.Tables.Add(tblAcctGuard)
                            dsOM.Tables.Add(tmpnomnee)
                            dsOM.Tables.Add(AcctNomDt)
                            dsOM.Tables.Add(tblNomineeGuard)
                            dsOM.Tables.Add(AcctChrgDt)
                            dsOM.Tables.Add(tblControlDef)
                            dsOM.Tables.Add(tblOMTask)
                            dsOM.DataSetName = "DETAIL"
                            FntaskgroupPB(dsOM)
                            ' The account type picks the task name and which screen controls are
                            ' passed to FnTaskGroup, all with the same flag values. SLF handles
                            ' one control, MINACCT handles six, and any other type handles seven.
                            If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "SLF" Then

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                                FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                            Else
                                If UCase(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType")) = "MINACCT" Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "MinorAccount")
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "CHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "CHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                Else
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Hide Grid")
                                    FnTaskGroup(dsOM, "LTXTGuardnReln", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTRelnID", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIsMinor", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LCHKIfExists", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeGuardianDetails", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_NomineeDetails", "n", "n", "n", "y", "n", Nothing, True)
                                    FnTaskGroup(dsOM, "LTXTGN_MinorApplicantDetails", "n", "n", "n", "y", "n", Nothing, True)
                                End If
                            End If

                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                            ' The record status lookup supplies SendToEdit, LstModBy and LstModDt
                            ' from its first row, copied into the matching entity variables. A
                            ' status other than "-1" leaves those variables as they were.
                            strrecstatus = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID"))

                            If strrecstatus(0) = "-1" Then
                                dsrecstatus = objTTDepr.FnXMLToDS(strrecstatus(1), "")
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrecstatus.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrecstatus.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrecstatus.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            FetchRetVal(0) = "-1"
                            FetchRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
            Else
                FetchRetVal(0) = "0"
                FetchRetVal(1) = XMLstr
            End If

            ' Any result other than "-1" adds V017, whether from an empty key, a failed fetch or
            ' an unhandled mode.
            If Not FetchRetVal(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
            End If
            ' The response is always rebuilt from the current dsOM and StrErrMsg, replacing the
            ' XML set at 365 or 371.
            FetchRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return FetchRetVal
        Catch ex As Exception
            ' The connection is closed only when an exception comes after the flag was set at 212.
            ' There is no rollback here because this method begins no transaction.
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally

        End Try

    End Function
End Class
End Namespace
