Imports THEMEPROCBS
Imports THEMEPROCBSFRW

Namespace OM_Deposit
Public Class OM_ChangeDDCID
    Private XMLSchema As String
    Private ColnEntVar() As Collection
    Private strLang As String
    ''' <summary>
    ''' Transaction marker read by the Catch blocks of FnDeleteFrmDB and FnFetchHDU. FnDeleteFrmDB
    ''' sets it to "Y", and FnApprove and FnReject assign it Boolean values. It stays "N" until one
    ''' of them runs.
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private strKeyID As String
    ''' <summary>
    ''' strScrMVal is the record key that the unauthorised-record and draft calls receive.
    ''' FnAssgnEvToStr builds it as BrID|PrdID|AcctID (for example "B1|P2|A3"). FnSetDraft rebuilds
    ''' it as BrID|DDCID.
    ''' </summary>
    Private strScrMVal, strConn As String
    Private StrErrMsg As String
    Private strScrID, strUsrID, strOPRTN, strMnuID, strLogDt As String
    ''' <summary>
    ''' Key under which objTxn opens, commits, rolls back and closes the connection. Every method
    ''' passes this key, or a parameter holding it, to objTxn. Built by concatenating user id, menu
    ''' id and a date-time string.
    ''' </summary>
    Private strUnqID As String
    Private strTblName As String
    ''' <summary>
    ''' strpkid holds the HDU_PK_ID of the control definition row. FnFetchHDU uses it to fetch the
    ''' draft or unauthorised record, and FnChkRtnDS writes it back into the restored dataset.
    ''' </summary>
    Private strkyflds, strpkid As String
    Private strdispflds As String
    Private strdrft() As String
    Private dsdrft As New DataSet
    Private strhis() As String
    Private stroprbrid As String
    ''' <summary>
    ''' dsobj is the working screen dataset. Nearly every method reparses the incoming XML into it,
    ''' and it is what gets serialised back to the caller.
    ''' </summary>
    Private dsobj As New DataSet
    Private ds As New DataSet
    Private dshis As New DataSet
    Private strDatetime As String
    Private strunqdt As String
    ''' <summary>
    ''' Shared three-element result array. FnFetchDetls, FnApprove, FnReject and FnCallFrmUIEvent
    ''' read and write this field. FnView and FnDeleteFrmDB declare locals of the same name that
    ''' hide it.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strretval As String
    Private sedit As String
    Private LogDt As String
    Private dt As New DataTable
    ''' <summary>
    ''' Set while FnUpdMstDDCID holds an open transaction. Its Finally block rolls back if the flag
    ''' is still True.
    ''' </summary>
    Private TxnFlag As Boolean = False
    Public Property ParentScrId() As String
    Public Property ParentMnuId() As String
    ''' <summary>
    ''' ParentMnuId is read through its backing field _ParentMnuId in FnUpdMstDDCID. When it is
    ''' non-empty, the pending record is also filed under the parent menu.
    ''' </summary>
    Public Property ParentXML() As String

    Private objAdds As New DAL_Address
    Private objBSyGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private objDALBSy As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objBL As New DEPOSITS_BL.BL_ChangeDDCID
    Private objDAL As New DEPOSITS_DAL.DAL_ChangeDDCID
    Private objIRC As New clsIRC_IntRoutine
    ''' <summary>
    ''' Connection and transaction manager. Calls are addressed by the unique id string rather than
    ''' by a connection object, so begin, commit, rollback and close must all use the same key.
    ''' </summary>
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Private objBConfg As New FRW.CBS_Config.CBS_Config
    Private objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Handles pending (unauthorised) records: fetch, insert, update, approve, reject and delete,
    ''' keyed by menu id, strScrMVal and branch.
    ''' </summary>
    Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Private objTTDepr As New FRW.TTDeveloper.StrManip
    Private objbr As New BRValidation.ClsBRValidation
    Private objDrafts As New FRW.TTDraft.DAL_Draft
    Private objparam As New clsintparam
    Private objViewReport As New OM_Reports.Report
    Private objReports As New DAL_Reports.DAL_ViewReport

    ''' <summary>
    ''' ScrXmlCaption and ScrXmlSchema both read and write the single field XMLSchema. Setting
    ''' either one replaces the value the other returns.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Loads state through FnAssgnEvToStr before opening the connection, because strUnqID and
    ''' strConn only exist after that call. Every listed tag is routed to FnView. The connection is
    ''' closed in Finally whether the fetch succeeds or throws.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim StrErr(2) As String
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The first Case already lists "G", so a "G" tag is dispatched to FnView by that
            ' branch.
            Select Case strOPRTN
                Case "V", "U", "M", "H", "G"
                    StrErr = FnView(strUnqID, XMLStr)
                Case "G"
                    strpkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strdrft = objDrafts.FnGetDraft(strUnqID, strpkid)
                    ds = objTTDepr.FnXMLToDS(strdrft(1), "")
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            dsdrft = objTTDepr.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                            dsdrft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strpkid
                            StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdrft, StrErrMsg)
                            StrErr(0) = -1
                        End If
                    End If
            End Select
            Return StrErr
        Catch
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Entry point for saves. FnAssgnEvToStr must run first to set strOPRTN, strUnqID and strLogDt.
    ''' Confirm-type tags (NC, MC, A, GC, R) go to FnConfirm, and draft tags (NF, GF) go to
    ''' FnSetDraft. Any other tag returns an array of three Nothing elements.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim StrErr(2) As String
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objTxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    StrErr = FnConfirm(strUnqID, XMLStr, strLogDt, strUsrID, sedit, False)
                Case "NF", "GF"
                    StrErr = FnSetDraft(strUnqID, XMLStr)
            End Select
            Return StrErr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Only round-trips the screen XML: it parses it into dsobj and ColnEntVar, then serialises it
    ''' back into element 1 of the shared StrLclRet. Element 0 keeps whatever an earlier call left
    ''' there. The connection is closed from both Catch and Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            dsobj = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen. Only the menu id is refreshed here. strUsrID and strDatetime keep
    ''' the values from any earlier FnAssgnEvToStr call on this instance, so strUnqID depends on
    ''' that prior state.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim StrErr(2), StrScrData() As String
            dsobj = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            StrScrData = objDAL.FnGetPrdID(strUnqID, strMnuID)
            ' Defaults the header branch and business date, and the hidden operating branch, from
            ' the environment values "evBrId" and "evBusnsDt". This requires the DEP_tInstLdgrHdr
            ' and TBLCONTROL tables to have a first row.
            dsobj.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("TBLCONTROL").Rows(0)("HdnOprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsobj.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrErr(0) = "-1"
            StrErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrErr
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Reads its environment values directly instead of calling FnAssgnEvToStr. Its connection key
    ''' therefore uses evLogDt unchanged, whereas FnAssgnEvToStr uses evDateTime with spaces
    ''' removed.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim blnClnFlg, ExecMode As String
        Dim StrErr(2), StrLclRet(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID & strMnuID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Read-committed transaction. strTxnFlg = "Y" tells the Catch block that a rollback is
            ' needed.
            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            objBL.ScrXmlSchema = XMLSchema
            objBL.ScrXmlCaption = ExecMode

            ' Key validation must return "-1" before the update runs. Any other value rolls back
            ' and reports "0".
            StrLclRet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
            If StrLclRet(0) = "-1" Then
                objDAL.ScrXmlSchema = XMLSchema
                ' Commit happens only when both the key validation and FnUpdDDCID return "-1".
                ' Element 1 passes on the message of whichever call ran last.
                StrLclRet = objDAL.FnUpdDDCID(strUnqID, blnClnFlg, strLogDt, strUsrID, ExecMode, False)
                If StrLclRet(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    StrErr(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    StrErr(0) = "0"
                End If
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErr(0) = "0"
            End If
            StrErr(1) = StrLclRet(1)
            Return StrErr

        Catch
            ' Rolls back only when the transaction was started. The Finally block then closes the
            ' connection again.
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
    ''' Writes one control-behaviour row into TBLOMTASK in dsTask. The target is the last existing
    ''' row, or a newly appended row when IsNewDataRow is True. Each flag argument left at Nothing
    ''' becomes an empty string in its column.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim intLclCntr As Integer
        Try
            ' Index of the last row. For example, with 3 rows this is 2. If the table is empty and
            ' IsNewDataRow is False, the index is -1 and Rows(-1) throws.
            intLclCntr = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intLclCntr = intLclCntr + 1
                ' With 3 rows, the index becomes 3, and 3 <= 3 appends a fourth row at index 3.
                ' The check means a row is added only when the index has run past the end.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intLclCntr Then
                    Dim dr1 As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr1)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("CTLID") = CtlID
            ' A Char left at Nothing equals Chr(0). Passing Chr(0) explicitly therefore also
            ' stores "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("CLEARCTL") = ""
            End If

            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intLclCntr)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Dispatches on the field strOPRTN, not on a parameter. View and modify (V, M) need key
    ''' validation before details are fetched. G, U and H go to FnFetchHDU, which only acts on G and
    ''' U, so an H tag returns an array of Nothing elements.
    ''' </summary>
    Public Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim StrLclRet(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = XMLSchema
                    StrLclRet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = FnFetchDetls(strUnqID, XMLStr)
                    End If
                Case "G", "U", "H"
                    objBL.ScrXmlSchema = XMLSchema
                    StrLclRet = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return StrLclRet
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds the view or modify screen. For M it first checks for a pending unauthorised record.
    ''' Otherwise it reads the DDCID from the database, or for V it replaces the whole header table.
    ''' For both M and V it then copies the record's modification status into the environment
    ''' collection.
    ''' </summary>
    Public Function FnFetchDetls(ByVal strunqid As String, ByVal xmlstr As String) As String()
        Dim dsView As DataSet
        Dim StrLcRet(2) As String
        Dim XmlStrMod As String
        Dim strStDNoFinPrd, strBrId, strPrdId, strAcctId, strInsGrpId, strAcctBusnsDt As String
        Dim dsKeyVals, dsStatus, dsViewRep As DataSet
        Dim dscopy As DataSet
        Dim dtCopy As DataTable
        Dim StrRecStatus(2) As String
        Dim StrLclMsg() As String
        Try
            dscopy = New DataSet
            StrLcRet = New String(2) {}
            StrLclMsg = New String(2) {}
            dsKeyVals = New DataSet
            dtCopy = New DataTable("DEP_tInstLdgrHdr")
            dsView = New DataSet
            With objDAL
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)

                strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                dtCopy = dsobj.Tables("DEP_tInstLdgrHdr").Copy
                stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The five header values are passed to FnFetchDDCDetls, FnViewDDCDetls and
                ' FnFetchRecStatus as BrID, PrdID, AcctID, BusnDt, InsGrpID. This is the same
                ' order FnChkRtnDS uses, whatever the local variable names suggest.
                strAcctId = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0)("BrID")
                strInsGrpId = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0)("PrdID")
                strPrdId = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0)("AcctID")
                strStDNoFinPrd = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0)("InsGrpID")
                strAcctBusnsDt = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0)("BusnDt")

                If strOPRTN = "M" Then
                    ' The result goes into the shared field StrLclRet, not the local StrLcRet. The
                    ' final status block reads that field.
                    StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, strBrId)
                    ' Result "6" only appends P010. The final block then turns it into status "0",
                    ' so both P010 and P009 are sent back.
                    If StrLclRet(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"), "")
                    ElseIf StrLclRet(0) <> "0" Then
                        dshis = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                        dsobj = objTTDepr.FnXMLToDS(dshis.Tables(0).Rows(0).Item(0), "")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"), "")
                    Else

                        ' "0" from FnFetchFrmUnAuth leads to a read of the stored DDCID. Only that
                        ' one column is copied into the header row already on the screen.
                        StrLclRet = objDAL.FnFetchDDCDetls(strunqid, strAcctId, strInsGrpId, strPrdId, strAcctBusnsDt, strStDNoFinPrd)
                        If StrLclRet(0) = "-1" Then
                            dsView = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                            dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID") = dsView.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID")
                        End If
                    End If
                ElseIf strOPRTN = "V" Then
                    StrLclRet = objDAL.FnViewDDCDetls(strunqid, strAcctId, strInsGrpId, strPrdId, strAcctBusnsDt, strStDNoFinPrd)
                    If StrLclRet(0) = "-1" Then
                        dsView = objTTDepr.FnXMLToDS(StrLclRet(1), "")
                        ' The fetched table is copied and renamed before being swapped in, so
                        ' dsobj keeps a DEP_tInstLdgrHdr table taken from the database result.
                        Dim dt As DataTable = dsView.Tables("DEP_tInstLdgrHdr").Copy
                        dt.TableName = "DEP_tInstLdgrHdr"
                        dsobj.Tables.Remove("DEP_tInstLdgrHdr")
                        dsobj.Tables.Add(dt)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    End If
                End If
                If strOPRTN = "M" Or strOPRTN = "V" Then
                    StrRecStatus = objDAL.FnFetchRecStatus(strunqid, strAcctId, strInsGrpId, strPrdId, strAcctBusnsDt, strStDNoFinPrd)
                    If StrRecStatus(0) = "-1" Then
                        dsStatus = objTTDepr.FnXMLToDS(StrRecStatus(1), "")

                        ' The SendToEdit, LstModBy and LstModDt columns of the status row are
                        ' exposed to the screen as evRecModifiedStatus, evModifiedBy and
                        ' evModifiedDate.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0)("SendToEdit"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0)("LstModBy"))
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0)("LstModDt"))
                    End If

                End If

            End With

            ' Only "-1" and "6" produce output. Any other code leaves StrLcRet with Nothing in
            ' both elements.
            If StrLclRet(0) = "-1" Then
                StrLcRet(0) = "-1"
                StrLcRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            ElseIf StrLclRet(0) = "6" Then
                StrLcRet(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                StrLcRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            End If
            Return StrLcRet


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches a held record by strpkid: a draft for G, an unauthorised record for U. FnChkRtnDS
    ''' then unwraps it. Other tags, and fetch results other than "-1", return the fetch result
    ''' unchanged or an empty array.
    ''' </summary>
    Public Function FnFetchHDU(ByVal strunqid As String, ByVal xmlstr As String) As String()
        Dim StrLcRet(1) As String
        Dim XmlStrMod As String
        Try
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            If strOPRTN = "G" Then
                StrLcRet = objDrafts.FnGetDraft(strunqid, strpkid)
                If StrLcRet(0) = "-1" Then
                    StrLcRet = FnChkRtnDS(strunqid, objTTDepr.FnXMLToDS(StrLcRet(1), ""), xmlstr, strOPRTN)
                End If
            ElseIf strOPRTN = "U" Then
                StrLcRet = objuna.FnGETUnAuth(strunqid, strpkid)
                If StrLcRet(0) = "-1" Then
                    StrLcRet = FnChkRtnDS(strunqid, objTTDepr.FnXMLToDS(StrLcRet(1), ""), xmlstr, strOPRTN)
                End If
            End If
            Return StrLcRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strunqid)
            End If
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Saves the screen as a draft. An empty HDU_PK_ID inserts a new draft, and a non-empty one
    ''' updates the draft with that id. The outcome decides commit or rollback and whether P005 or
    ''' Err004 is appended.
    ''' </summary>
    Private Function FnSetDraft(ByVal strUnqID As String, ByVal Xmlstr As String) As String()
        Dim StrErr(2), StrLclRet() As String
        Dim strXML, strpk, strBrId As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strXML = objTTDepr.FnDSToXML(dsobj)
            ' Draft key is BrID|DDCID, for example "B1|D7". This replaces the BrID|PrdID|AcctID
            ' form that FnAssgnEvToStr set.
            strScrMVal = dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("DDCID")
            strpk = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strpk = "" Then
                    StrLclRet = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strBrId, "", strXML, strUsrID, strLogDt)
                Else
                    StrLclRet = .FnUpdateDraft(strUnqID, strpk, "", strXML, strUsrID, strLogDt)
                End If
            End With
            If StrLclRet(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strLang, "MSG"), "")
            End If
            ' The serialised screen overwrites element 1 of the draft result. Element 0 still
            ' carries the draft call's status.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unwraps a stored record. The first cell of DS's first table is XML for the real screen
    ''' dataset, and this method parses it into dsobj. It then restores HDU_PK_ID and the operating
    ''' branch and reloads the modification status. If the outer DS has no table or no row, both
    ''' returned elements stay Nothing.
    ''' </summary>
    Public Function FnChkRtnDS(ByVal strUnqID As String, ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Dim strXML, XmlstrMod, strConn, strUnAuthStr, blnClnFlg As String
        Dim dsStch, dsStatus As New DataSet
        Dim StrLclRet(2), DTT(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    strXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsobj = New DataSet
                            dsobj = DS.Copy
                            ' The stored copy may carry an outdated or empty key, so the current
                            ' strpkid is written back. This keeps later draft updates and deletes
                            ' pointing at the same record.
                            dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strpkid
                            DTT(0) = ("-1")
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "N", "N")
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrID") = stroprbrid
                            ' Status lookup uses the header columns in the order BrID, PrdID,
                            ' AcctID, BusnDt, InsGrpID. Only a "-1" result updates the environment
                            ' values.
                            StrLclRet = objDAL.FnFetchRecStatus(strUnqID, dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BrID"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("PrdID"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("AcctID"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("BusnDt"), dsobj.Tables("DEP_tInstLdgrHdr").Rows(0).Item("InsGrpID"))
                            If StrLclRet(0) = "-1" Then
                                dsStatus = objTTDepr.FnXMLToDS(StrLclRet(1), "")

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStatus.Tables(0).Rows(0)("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStatus.Tables(0).Rows(0)("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStatus.Tables(0).Rows(0)("LstModDt"))
                            End If
                            DTT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Else
                            DTT(0) = "0"
                            DTT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        End If
                    Else
                        DTT(0) = "0"
                        DTT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    End If
                End If
            End If
            Return DTT
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs record-level validation first, and a "0" result stops there. Otherwise only MC, A, R
    ''' and GC continue to FnUpdMstDDCID, so NC returns just the validation result.
    ''' </summary>
    Public Function FnConfirm(ByVal StrUnqID As String, ByVal xmlstr As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strEDIT As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StrLcRet(2) As String
        Dim ExecMode As String
        Try

            objBL.ScrXmlSchema = XMLSchema
            objBL.ScrXmlCaption = ExecMode
            StrLcRet = objBL.FnRecordValdtion(StrUnqID, xmlstr)
            If StrLcRet(0) <> "0" Then
                If strOPRTN = "MC" Or strOPRTN = "A" Or strOPRTN = "R" Or strOPRTN = "GC" Then
                    StrLcRet = FnUpdMstDDCID(StrUnqID, xmlstr, AllowOverride)
                End If
            End If
            Return StrLcRet
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Applies a confirmed change inside its own transaction. MC/GC either update directly
    ''' (auto-approval) or also file a pending record. A applies an approved pending record. R
    ''' applies a rejection. Finally rolls back if TxnFlag is still set and always closes the
    ''' connection for strunqid.
    ''' </summary>
    Public Function FnUpdMstDDCID(ByVal strunqid, ByVal xmlstr, Optional ByVal allowoverride = False) As String()
        Dim StrHis(0), StrLcRet(), DTT() As String
        Dim XML, HisDesc, StrHisXml, StrErrCode As String
        Dim dsYr, dsViw As DataSet
        Dim ExecMode, strPO, blnClnFlg, XmlstrMod As String
        Dim strAcctBusnsDt, RecModStat, RecApprStat, ModBy, ModDt, ApprBy, ApprDt As String
        Dim strBrId As String
        Try
            Dim strStDNoFinPrd As String
            Dim DT As DataTable
            ReDim StrLcRet(2)
            ReDim DTT(1)
            ReDim StrLcRet(2)
            dsYr = New DataSet
            ' The parameters are untyped, so xmlstr is cast to String for the parser.
            objXMLMsg.FuncGetXMLString(CType(xmlstr, String), ColnEntVar, dsobj, StrErrMsg, XMLSchema)
            strBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' The log date is taken from evDateTime here, overriding any value passed to the
            ' caller.
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")


            ' Key of the draft deleted after a successful GC confirmation.
            strKeyID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


            If strOPRTN = "MC" Or strOPRTN = "GC" Then
                sedit = "Y"

                ' The approval check runs before the transaction opens. A "0" result takes the
                ' auto-approval path.
                DTT = objuna.FnChkApprv(strunqid, strMnuID)
                objTxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                If DTT(0) = "0" Then
                    sedit = "N"

                    RecApprStat = "Y"
                    RecModStat = 1

                    ' Rebuilds dsobj straight from the raw XML. The audit columns are then added
                    ' to its first table, with "AUTO" as approver and modifier.
                    dsobj = objTTDepr.FnXMLToDS(xmlstr, "")


                    FnAssignToDS(dsobj, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsobj, "LSTAPPRVDBY", "AUTO")
                    FnAssignToDS(dsobj, "LSTMODBY", "AUTO")
                    FnAssignToDS(dsobj, "LSTMODDT", strLogDt)

                    XML = objTTDepr.FnDSToXML(dsobj)

                    StrLcRet = objDAL.FnUpdDDCID(strunqid, XML, strLogDt, strUsrID, sedit, False)

                Else
                    ' "0" is treated as no pending record under this key, so a new one is inserted
                    ' after the update. Any other result means one exists, and it is updated
                    ' instead.
                    StrLcRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid)

                    If StrLcRet(0) = "0" Then
                        sedit = "Y"
                        RecModStat = 0

                        RecApprStat = "N"
                        FnAssignToDS(dsobj, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsobj, "LSTAPPRVDBY", strUsrID)
                        FnAssignToDS(dsobj, "LSTMODBY", strUsrID)
                        FnAssignToDS(dsobj, "LSTMODDT", strLogDt)
                        XML = objTTDepr.FnDSToXML(dsobj)
                        StrLcRet = objDAL.FnUpdDDCID(strunqid, XML, strLogDt, strUsrID, sedit, False)
                        If StrLcRet(0) = "-1" Then
                            ' When a parent menu is set and holds no pending record, the record is
                            ' inserted under the parent and then under this menu. If the parent
                            ' already holds one, only this menu gets an insert. Each insert must
                            ' return "-1" for a commit.
                            If (_ParentMnuId <> "") Then
                                StrLcRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stroprbrid)
                                If StrLcRet(0) = "0" Then
                                    StrLcRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, XML)
                                    If StrLcRet(0) = "-1" Then
                                        StrLcRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, XML)
                                        If StrLcRet(0) <> "-1" Then
                                            strretval = "0"
                                        End If
                                    Else
                                        strretval = "0"
                                    End If
                                Else
                                    StrLcRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, XML)
                                    If StrLcRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLcRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, strUsrID, strLogDt, XML)
                                If StrLcRet(0) <> "-1" Then
                                    strretval = "0"
                                End If

                            End If
                        End If
                    Else
                        ' sedit keeps the "Y" set at the start of this branch.
                        FnAssignToDS(dsobj, "LSTAPPRVDDT", strLogDt)
                        FnAssignToDS(dsobj, "LSTAPPRVDBY", strUsrID)
                        FnAssignToDS(dsobj, "LSTMODBY", strUsrID)
                        FnAssignToDS(dsobj, "LSTMODDT", strLogDt)
                        XML = objTTDepr.FnDSToXML(dsobj)

                        StrLcRet = objDAL.FnUpdDDCID(strunqid, XML, strLogDt, strUsrID, sedit, False)
                        If StrLcRet(0) = "-1" Then
                            StrLcRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid, strdispflds, XML, strUsrID, strLogDt)
                        End If

                    End If
                End If
                    ' After a successful GC confirmation the draft is removed. Its result decides
                    ' the commit.
                    If strOPRTN = "GC" And StrLcRet(0) = "-1" Then
                        StrLcRet = objDrafts.FnDeleteDraft(strunqid, strKeyID)
                    End If
                    If StrLcRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTTDepr.FNReadResource("P001", strLang, "MSG"), "")
                        StrLcRet(1) = StrErrMsg
                    End If
                    If StrLcRet(0) = "-1" Then

                        objTxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objTxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                ' This branch returns here, so the shared P004/E001 block below is reached only by
                ' R and by any tag not handled above.
                StrLcRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                Return StrLcRet


            ElseIf strOPRTN = "A" Then

                sedit = "N"

                objTxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                DTT = objuna.FnApprove(strunqid, strMnuID, strScrMVal, strBrId, strUsrID, strLogDt)

                ' "1" means approved. The approved record's XML sits in the first cell of the
                ' returned dataset's first table, and that record becomes dsobj before the update.
                If DTT(0) = "1" Then
                    ds = objTTDepr.FnXMLToDS(DTT(1), "")
                    dsobj = objTTDepr.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                    objDAL.ScrXmlSchema = XMLSchema
                    XML = objTTDepr.FnDSToXML(dsobj)

                    StrLcRet = objDAL.FnUpdDDCID(strunqid, XML, strLogDt, strUsrID, sedit, False)
                    ' The pending record is removed after the update, but only the update's own
                    ' result decides commit or rollback here.
                    If StrLcRet(0) = "-1" Then
                        StrHis = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stroprbrid)
                    End If
                    If StrLcRet(0) = "-1" Then
                        StrErrCode = "P003"
                    Else
                        StrErrCode = "E001"
                    End If

                ElseIf DTT(0) = "2" Then
                    StrErrCode = "P014"
                ElseIf DTT(0) = "3" Then
                    StrErrCode = "P007"
                ElseIf DTT(0) = "4" Then
                    StrErrCode = "V040"
                ElseIf DTT(0) = "5" Then
                    StrErrCode = "P008"
                End If


                If StrLcRet(0) = "-1" Then

                    objTxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                Else
                    objTxn.FuncRollbackTransaction(strunqid)
                    TxnFlag = False
                    StrLcRet(0) = "0"
                End If

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErrCode, "PROCESS", objTTDepr.FNReadResource(StrErrCode, strLang, "MSG"), "")

                StrLcRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                Return StrLcRet


            ElseIf strOPRTN = "R" Then
                sedit = "R"
                RecModStat = 0

                strConn = objBConfg.GetCnStr
                objTxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ' Only a "-1" from the rejection leads to the update with sedit "R". Otherwise
                ' StrLcRet(0) stays Nothing and the block below rolls back with E001.
                DTT = objuna.FnReject(strunqid, strMnuID, strScrMVal, stroprbrid)

                If DTT(0) = "-1" Then
                    objDAL.ScrXmlSchema = XMLSchema
                    XML = objTTDepr.FnDSToXML(dsobj)
                    StrLcRet = objDAL.FnUpdDDCID(strunqid, XML, strLogDt, strUsrID, sedit, False)

                End If

            End If

            If StrLcRet(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                StrLcRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                objTxn.FuncCommitTransaction(strunqid)
                TxnFlag = False

            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTTDepr.FNReadResource("E001", strLang, "MSG"), "")
                StrLcRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                objTxn.FuncRollbackTransaction(strunqid)
                TxnFlag = False
            End If

            Return StrLcRet

        Catch
            Throw
        Finally
            ' Covers exceptions and any path that left the transaction open. The connection is
            ' closed in every case.
            If TxnFlag = True Then
                objTxn.FuncRollbackTransaction(strunqid)
            End If
            objTxn.FuncCloseConnection(CStr(strunqid))
        End Try

    End Function


    ''' <summary>
    ''' Approves the pending record for the current menu, key and branch, then applies it through
    ''' FnUpdMstDDCID and deletes it. The update and the delete must both return "-1" for a commit.
    ''' FnUpdMstDDCID branches on the field strOPRTN, so the tag set by the caller decides its path.
    ''' </summary>
    Public Function FnApprove(ByVal StrUnqID As String, ByVal StrscrXML As String, ByVal strLogDt As String, ByVal strUsrID As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim DtA As DataTable
        Dim ObjRe, strRe, strSendA, RecModStat, RecApprStat As String
        Dim dsYrA, ds As DataSet

        Dim StrError As String
        Try
            strSendA = "N"
            RecApprStat = "Y"
            dsYrA = New DataSet
            ds = New DataSet
            objTxn.FuncBeginTransaction(StrUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = True

            Dim StrLcUnathtr(), StrHis() As String
            StrLcUnathtr = objuna.FnApprove(StrUnqID, strMnuID, strScrMVal, stroprbrid, strUsrID, strLogDt)
            If StrLcUnathtr(0) = "1" Then
                dsobj = objTTDepr.FnXMLToDS(StrLcUnathtr(1), "")
                ' The approved record's XML is unwrapped from the first cell into ds. It is then
                ' serialised with the environment collection so FnUpdMstDDCID can parse it like
                ' screen input.
                ds = objTTDepr.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                objDAL.ScrXmlSchema = XMLSchema
                strRe = objTTDepr.FnDSToXML(ds)
                objDAL.ScrXmlSchema = XMLSchema
                strRe = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                StrLclRet = FnUpdMstDDCID(StrUnqID, strRe, False)
                StrHis = objuna.FnDeleteUnAuth(StrUnqID, strMnuID, strScrMVal, stroprbrid)
                If StrHis(0) = "-1" Then
                    StrError = "P003"
                Else
                    StrError = "E001"
                End If
                If StrLclRet(0) = "-1" And StrHis(0) = "-1" Then
                    objTxn.FuncCommitTransaction(StrUnqID)
                    strTxnFlg = False
                Else
                    objTxn.FuncRollbackTransaction(StrUnqID)
                    strTxnFlg = False
                End If

            ElseIf StrLcUnathtr(0) = "2" Then
                StrError = "P014"
            ElseIf StrLcUnathtr(0) = "3" Then
                StrError = "P007"
            ElseIf StrLcUnathtr(0) = "4" Then
                StrError = "V040"
            ElseIf StrLcUnathtr(0) = "5" Then
                StrError = "P008"
            End If
            ' Any outcome other than P003 forces status "0". If approval returned a code outside
            ' 1–5, StrError stays Nothing before the message is appended.
            If StrError <> "P003" Then StrLclRet(0) = "0"

            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrError, "PROCESS", objTTDepr.FNReadResource(StrError, strLang, "MSG"), "")
            ' When approval did not return "1", ds is the empty dataset created at the start, so
            ' the screen part of the reply is empty.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrLclRet

        Catch ex As Exception
            If strTxnFlg = True Then
                objTxn.FuncRollbackTransaction(StrUnqID)
                strTxnFlg = False
            End If
            Throw
        Finally
            If strTxnFlg = True Then
                objTxn.FuncRollbackTransaction(StrUnqID)
                strTxnFlg = False
            End If

        End Try
    End Function

    ''' <summary>
    ''' Rejects the pending record, then runs FnUpdMstDDCID with the current screen. Both calls must
    ''' return "-1" for P004 and a commit. Any other result gives E001 and a rollback.
    ''' </summary>
    Public Function FnReject(ByVal StrUnqID As String, ByVal StrscrXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strEDIT As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StrErr() As String
        Dim strError As String
        Dim strRe, strSendA, strSendR, RecApprStat As String
        Try
            RecApprStat = "N"
            strSendR = "R"
            strError = "-1"
            strConn = objBConfg.GetCnStr
            objTxn.FuncBeginTransaction(StrUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = True

            StrLclRet = objuna.FnReject(StrUnqID, strMnuID, strScrMVal, stroprbrid)
            If StrLclRet(0) <> "-1" Then
                strError = "0"
            Else
                objDAL.ScrXmlSchema = XMLSchema
                strRe = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                StrLclRet = FnUpdMstDDCID(StrUnqID, strRe, False)
                If StrLclRet(0) <> "-1" Then
                    strError = "0"
                End If
            End If
            If strError = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                StrLclRet(1) = StrErrMsg

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                objTxn.FuncCommitTransaction(StrUnqID)
                strTxnFlg = False
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTTDepr.FNReadResource("E001", strLang, "MSG"), "")
                StrLclRet(1) = StrErrMsg

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                objTxn.FuncRollbackTransaction(StrUnqID)
                strTxnFlg = False
            End If
            ' This serialisation replaces both earlier assignments to element 1 in the branches
            ' above.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            If strTxnFlg = True Then
                objTxn.FuncRollbackTransaction(StrUnqID)
                strTxnFlg = False
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds ItmName as a String column to the first table only, and fills every row with ItmVal. An
    ''' empty ItmVal leaves the new column DBNull. If the column already exists, Columns.Add throws.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim j As Integer
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For j = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(j).Item(ItmName) = ItmVal.ToString
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the request: it parses the XML into Coln and DS and reads the environment values into
    ''' fields. Most later methods depend on this call having run on the instance. DS is ByRef and
    ''' replaced, so the caller's dsobj becomes this new dataset.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim strAcctId, strBrId, strPrdId As String
        Try
            DS = New DataSet
            Dim dsTmp, dsScrInfo As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            ' A second parse of the same XML, returning the environment values as a table (dsTmp).
            ' Its first row supplies user, screen, operation tag, menu, date-time, language and
            ' branch.
            objXMLMsg.FuncGetXMLString(strXML, dsTmp, dsScrInfo, StrErrMsg)
            strUsrID = dsTmp.Tables(0).Rows(0).Item("evUsrId")
            strScrID = dsTmp.Tables(0).Rows(0).Item("evScrId")
            strOPRTN = dsTmp.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsTmp.Tables(0).Rows(0).Item("evMnuId")
            strLogDt = dsTmp.Tables(0).Rows(0).Item("evDateTime")
            strDatetime = dsTmp.Tables(0).Rows(0).Item("evDateTime")
            strunqdt = dsTmp.Tables(0).Rows(0).Item("evDateTime")
            ' Spaces are removed from the date-time for the connection key. For example, user
            ' "U1", menu "M2" and date-time "12 34" give strUnqID "U1M21234".
            strunqdt = Replace(strunqdt, " ", "", 1, -1)
            strTblName = DS.Tables(0).TableName
            ' Reading ColumnName through Columns("BrID") and the others requires those three
            ' columns in the first table. A missing column returns Nothing and the property access
            ' throws.
            strkyflds = DS.Tables(0).Columns("BrID").ColumnName & "|" & DS.Tables(0).Columns("PrdID").ColumnName & "|" & DS.Tables(0).Columns("AcctID").ColumnName
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") & "|" & DS.Tables(strTblName).Rows(0).Item("PrdID") & "|" & DS.Tables(strTblName).Rows(0).Item("AcctID")
            strXML = objTTDepr.FnDSToXML(DS)
            strConn = objBConfg.GetCnStr
            strUnqID = strUsrID + strMnuID + strunqdt

            strpkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            strLang = dsTmp.Tables(0).Rows(0).Item("evUsrBrwLang")
            stroprbrid = dsTmp.Tables(0).Rows(0).Item("evBrId")
            ' The first cell of the first table's first row becomes the display-field value that
            ' is passed when pending records are inserted or updated.
            strdispflds = DS.Tables(0).Rows(0).Item(0)
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class

End Namespace
