' Drives one certificate-status screen for deposit accounts. Each public method takes the screen's
' request XML and parses it into an entity collection and a DataSet. It answers with a string
' array: element 0 is a status, "-1" for success and "0" or another code otherwise, and element 1
' is the screen XML with the collected messages. FnSetToDB writes under a transaction and, by the
' operation tag, approves at once, queues a pending entry through objuna, saves a draft, rejects
' or approves. FnFetchFrmDB reads a record, draft or pending entry back for display, and
' FnDeleteFrmDB removes one. Request state lives in shared fields that each call overwrites, so
' one instance serves one request at a time.
Imports System.Data.SqlClient
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW
Imports OM_Reports.Reports

Namespace DEPOSITS_OM

Public Class OM_DupCertissue
    ''' <summary>
    ''' The collaborators are created with the instance and reused by every call. objdal receives
    ''' the certificate insert, update, select and delete calls, objuna the pending-entry calls and
    ''' objdraft the draft calls. objtxn holds the connection and transaction registered under
    ''' struniqueid.
    ''' </summary>
    Dim objdal As New THEMEPROCBS.DEPOSITS_DAL.DAL_CertStatus
    Dim objxml As New TTXMLMessage.clsXMLMessage
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS()
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN()
    Dim objtheysdll As New TTDeveloper.StrManip
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objbl As New THEMEPROCBS.BL_CertStatus
    Dim objtxn As New DAComCon
    Dim objtll As New TTDeveloper.StrManip
    Dim objconfig As New CBS_Config.CBS_Config
    Dim objadd As New THEMEPROCBS.DAL_Address
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    '-----------------------------------------------------------------------
    Dim strAcctype As String
    ''' <summary>
    ''' strerrmsg collects message entries through FuncAppendMessage across the steps of one call,
    ''' and FuncSetXMLString embeds it in the XML that is returned.
    ''' </summary>
    Dim strerrmsg As String ' To Hold Error Message
    ''' <summary>
    ''' The schema is set through ScrXmlSchema before a call, passed to every parse and handed on to
    ''' objbl and objdal. The caption source supplies field captions, such as the one inside message
    ''' P010.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim HDNAdds As String

    '----------------------------------------------
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Both arrays are declared with upper bound 2, so each has three elements, but only element 0
    ''' (status) and element 1 (XML or message text) are filled. StrLclRet is also what FnSetToDB
    ''' and FnFetchFrmDB return, so its contents carry over from one call to the next.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim strcashname As String
    ''' <summary>
    ''' Joins user id, menu id and request time; for example "U1" &amp; "M9" &amp; "T1" gives
    ''' "U1M9T1". objtxn finds this request's connection and transaction by this value, so every
    ''' create, begin, commit, rollback and close must pass the same string.
    ''' </summary>
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Record key handed to objuna, built as BrID|PrdID|AcctID|ReceiptID; for example "01", "FD",
    ''' "1001" and "R5" give "01|FD|1001|R5".
    ''' </summary>
    Dim strScrMnVal As String
    Dim strLang As String
    Dim strscreen As String
    Dim strKeyFld As String
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strprid, strproductid As String
    Dim strtxnflag As String
    Dim straddxml, stradd As String
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colmaster As Collection
    Dim colln As Collection
    Dim Strgrid, straddr, straddress As String
    Dim strXmladd As String
    Dim straccid, strsubid, strbrid As String
    Dim intj As Integer
    Dim objAddrDCol As DataColumn
    Dim dss As DataSet
    Dim DsMst As New DataSet
    Dim strGrdDtls As String
    Dim StrMsgParam As String
    Dim strMenuID As String
    Dim strJointID As String
    Dim objds, dsnew As New DataSet
    Dim dsobj As DataSet
    Dim objds1, dsapp, dsby As New DataSet
    Dim dsdraft, ds, dscashname, dsHis, dssel, ds1 As New DataSet
    Dim dssupd As DataSet
    Dim dsgur, dsadd As New DataSet
    Dim drflds As DataRow
    Dim dsgrid As New DataSet
    Dim dsom As New DataSet
    Dim dsGrdDtls, dsGrdTp As New DataSet
    Dim dstmp As New DataSet
    Dim dsaddss As New DataSet
    Dim dsAddrs As DataSet
    Dim strhis, strguardid As String
    Dim strDatetime As String
    Dim StrchkApp(2) As String
    Dim intgridcount As Integer
    Dim stroprbrid As String
    Dim inti As Integer
    Dim strpReceipt As String
    '----------------------------------------------
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    '----------------------------------------------
    Private _ParentScrId As String
    Private _ParentMnuId As String
    Private _ParentXML As String
    '------------------------------------------------
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        ' To save the record in DB
        Try

            ' Writes the record according to evOprtnTag and returns the status array;
            ' allowoverride is passed straight to objdal. For NC, GC and MC, validation runs
            ' before any transaction begins, so a failed validation returns without touching the
            ' database. Each branch that begins a transaction ends it with one commit or rollback,
            ' chosen by whether StrLclRet(0) is "-1".
            colparam = New Collection
            Dim strall As String
            ' Cleared first so that the Catch block rolls back only when this call reached
            ' BeginTransaction. A "Y" left over from an earlier call would otherwise roll back a
            ' transaction that this call never began.
            strtxnflag = ""
            Dim bool As Boolean
            Dim strapprv, strRej, strSndtoEdt, strAppvalue, strRejvalue, strSndtoEdtvalue As String
            dsby = New DataSet

            ' Fills colnEntVar with the ev... entity values and ds with the screen tables. Every
            ' later read of ds.Tables(0).Rows(0) needs the detail table to come first and to hold
            ' at least one row.
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, Me._ScrXmlSchema)

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime

            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr

            ' The connection is opened before the mode is known, and the Finally block closes it
            ' whichever branch runs.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' HDU_PK_ID in TBLCONTROLDEF carries the id of the draft the screen was opened from.
            ' GC deletes that draft by this id, and NF/GF use it to choose between inserting and
            ' updating a draft.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            straccid = ds.Tables(0).Rows(0)("AcctID")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strbrid = ds.Tables(0).Rows(0)("BrID")
            ' First key, built from the values in the request. NC and GC rebuild it after the
            ' receipt id may have been replaced; MC, R and A keep this one.
            strScrMnVal = ds.Tables(0).Rows(0)("BrID") + "|" + ds.Tables(0).Rows(0)("PrdID") + "|" + ds.Tables(0).Rows(0)("AcctID") + "|" + ds.Tables(0).Rows(0)("ReceiptID")
            strXml = objtll.FnDSToXML(ds)
            ' dsom is a separate copy that receives the flag and audit columns added by
            ' FnAssignToDS. ds therefore keeps only the screen's own columns, for the reply and
            ' for the pending-entry XML.
            dsom = ds.Copy()
            ' NC and GC insert a new record; GC also deletes the draft the screen came from once
            ' the insert path has run.
            If strmode = "NC" Or strmode = "GC" Then
                objbl.ScrXmlSchema = Me._ScrXmlSchema
                objbl.ScrXmlCaption = Me._ScrXmlCaption

                ' objbl validates the whole record. A "0" result carries its messages in element
                ' 1; they become strerrmsg and are wrapped into the returned screen XML before
                ' leaving, with no transaction open.
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    FnSetToDB = StrLclRet
                    Exit Function
                End If

                '---------------------------------------------------------------------------------------
                '--- Conn. String ---
                strconn = objconfig.GetCnStr
                '--- Fn. to Begin Transaction ---
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                ' Marks the open transaction so that the Catch block knows to roll it back.
                strtxnflag = "Y"
                '----------------------------------------------------------------

                strpReceipt = ds.Tables(0).Rows(0)("ReceiptID")

                ' FnSetID asks the sequence whether the entered receipt id may stand. If another
                ' id comes back, for example "R6" for an entered "R5", both ds and dsom take "R6"
                ' and message P010 reports the new value.
                strid = FnSetID(struniqueid, strpReceipt, "ReceiptID", "")

                If strpReceipt <> strid Then
                    ds.Tables(0).Rows(0)("ReceiptID") = strid
                    dsom.Tables(0).Rows(0)("ReceiptID") = strid
                    ' The ReceiptID caption is read once, joined to itself with "|", and filled
                    ' into the P010 resource text; the new id is appended after that text.
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(Me._ScrXmlCaption, "DEP_tDupCertDetl", "ReceiptID")
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objtll.FNReadResource("P010", strLang, "MSG"))
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & strid, "")

                End If
                ' Rebuilt so that the key used for pending entries matches the receipt id actually
                ' stored.
                strScrMnVal = ds.Tables(0).Rows(0)("BrID") + "|" + ds.Tables(0).Rows(0)("PrdID") + "|" + ds.Tables(0).Rows(0)("AcctID") + "|" + ds.Tables(0).Rows(0)("ReceiptID")
                objdal.ScrXmlSchema = Me._ScrXmlSchema

                ' FnChkApprv chooses the path. "0" stores the record as approved at once; any
                ' other value inserts it for editing and queues a pending entry.
                StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)

                If StrchkApp(0) = "0" Then
                    strall = "Y"

                    ' Each FnAssignToDS call adds a new column to dsom's first table, so none of
                    ' these names may already exist there. The immediate path records approver
                    ' "AUTO" and sets the approval date equal to the creation date.
                    Call FnAssignToDS(dsom, "Approve", "Y")
                    Call FnAssignToDS(dsom, "Reject", "N")
                    Call FnAssignToDS(dsom, "SendToEdit", "N")
                    Call FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                    Call FnAssignToDS(dsom, "CrtdDt", strCrtdDt)
                    Call FnAssignToDS(dsom, "LstApprvdDt", strCrtdDt)
                    Call FnAssignToDS(dsom, "LstApprvdBy", "AUTO")

                    ' The last two arguments are "Y","Y" here against "N","N" on the queued path.
                    ' strerrmsg is replaced by the message text the DAL returns in element 1.
                    StrLclRet = objdal.FnsDEPInscertStatus(struniqueid, objxml.FuncSetXMLString((colnEntVar), dsom, strerrmsg), allowoverride, strall, "Y")
                    strerrmsg = StrLclRet(1)
                Else
                    ' Queued path: the record is inserted with SendToEdit "Y" and Approve "N", and
                    ' a pending entry is written only when that insert returned "-1".
                    Call FnAssignToDS(dsom, "Approve", "N")
                    Call FnAssignToDS(dsom, "Reject", "N")
                    Call FnAssignToDS(dsom, "SendToEdit", "Y")
                    Call FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                    Call FnAssignToDS(dsom, "CrtdDt", strCrtdDt)

                    StrLclRet = objdal.FnsDEPInscertStatus(struniqueid, objxml.FuncSetXMLString((colnEntVar), dsom, strerrmsg), allowoverride, "N", "N")
                    strerrmsg = StrLclRet(1)
                    If StrLclRet(0) = "-1" Then

                    'TO Insert record in Un_auth DB
                    strScrChangXML = objtll.FnDSToXML(ds)
                    ' With a parent menu set, the parent's pending entry for the same key is
                    ' created first from _ParentXML when none exists ("0"), and this menu's entry
                    ' follows only if that insert succeeded. When the parent already has an entry,
                    ' only this menu's entry is inserted.
                    If _ParentMnuId <> "" Then
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                        If StrLclRet(0) = "0" Then
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, _ParentXML)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                        End If
                    Else
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                    End If
                    End If

                End If
                ' The draft is deleted by its id. The result goes to StrRet, so it does not take
                ' part in the commit decision below.
                If strmode = "GC" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If

                ' The commit follows whichever call last set StrLclRet: the DAL insert on the
                ' immediate path, or the last pending-entry call on the queued path.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)

                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

            ElseIf strmode = "MC" Then
                ' MC validates the same way as NC, then updates the record instead of inserting
                ' it.
                objbl.ScrXmlSchema = Me._ScrXmlSchema
                objbl.ScrXmlCaption = Me._ScrXmlCaption
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    FnSetToDB = StrLclRet
                    Exit Function
                End If

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                strtxnflag = "Y"

                '------------------------------------------------------------------------------
                StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)
                If StrchkApp(0) = "0" Then
                    ' Immediate path for a change: modification audit fields and approval flags
                    ' are added to dsom before the update.
                    Call FnAssignToDS(dsom, "LSTMODDT", strCrtdDt)
                    Call FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)
                    Call FnAssignToDS(dsom, "Approve", "Y")
                    Call FnAssignToDS(dsom, "SendToEdit", "N")
                    StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, _
                                                            objxml.FuncSetXMLString((colnEntVar), dsom, strerrmsg), _
                                                            allowoverride, _
                                                            "N", _
                                                            "Y")

                Else
                    ' Taken from ds, without the flag columns, so the pending entry holds exactly
                    ' what the screen sent.
                    strscreenxml = objtll.FnDSToXML(ds)
                    ' "0" means no entry waits for this menu and key: the record is updated and a
                    ' new entry is queued. Any other result means one already waits, so only that
                    ' entry's XML is replaced and the record is not updated.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    If StrRet(0) = "0" Then
                        StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, objxml.FuncSetXMLString((colnEntVar), dsom, strerrmsg), allowoverride, "Y", "N")
                        If StrLclRet(0) = "-1" Then
                        ' Same parent-first order as on the insert path.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                        End If
                        End If
                    Else
                        '------------------------------------------------------------------------------
                        'Update record in Unauthorised Table
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strCrtdDt)

                    End If


                End If

                If strmode = "MC" Then
                    If StrLclRet(0) = "-1" Then
                        ' P001 on success, Err001 otherwise. Element 1 is rebuilt here because
                        ' this branch leaves through the Exit Function below and never reaches the
                        ' shared assignment after the mode branches.
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    End If

                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                FnSetToDB = StrLclRet
                Exit Function

            ElseIf strmode = "NF" Or strmode = "GF" Then
                ' NF and GF only save the screen as a draft; no validation and no certificate
                ' write take place.
                strconn = objconfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                strtxnflag = "Y"

                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' An empty HDU_PK_ID means the screen was not opened from a draft, so a new draft
                ' is inserted under the menu and key. Otherwise the draft with that id is
                ' overwritten.
                If strPKID = "" Then

                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strCrtdDt)

                Else

                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strCrtdDt)

                End If
                If StrLclRet(0) = "-1" Then
                    ' P005 on success, Err001 otherwise. The status decides the commit just below.
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "Process", objtll.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

            ElseIf strmode = "R" Then
                strconn = objconfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                strtxnflag = "Y"
                ' FnReject is applied to the pending entry first. Only a non-"0" result goes on to
                ' update the record, with flag "R" and SendToEdit "N", from a copy of dsom. A "0"
                ' keeps that status, so the branch ends with Err001 and a rollback.
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                Dim allowOverride1, SendtoEdt As String
                allowOverride1 = "R"
                SendtoEdt = "N"
                If StrLclRet(0) <> "0" Then
                    Dim dsreject1 As New DataSet
                    Dim dsreject2 As New DataSet
                    dsreject1 = dsom.Copy
                    StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, _
                                                           objxml.FuncSetXMLString((colnEntVar), dsreject1, strerrmsg), _
                                                           allowoverride, _
                                                           allowOverride1, _
                                                           SendtoEdt)
                End If
                'trcert certificate status update
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objtll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

            ElseIf strmode = "A" Then
                ' Approve. FnApprove returns "1" together with the queued entry. Codes "2" to "5"
                ' are refusals, answered "0" and rolled back with P014, P007, Prc008 and P008.
                strconn = objconfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                strtxnflag = "Y"

                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then
                    Dim DsUnAuth As New DataSet
                    Dim dsapprv As New DataSet
                    ' Element 1 of FnApprove's reply is XML whose first row holds the stored
                    ' screen XML in column 0. The loop starts at index 1, so every other column is
                    ' added to dsom as an extra column; a reply table of three columns adds
                    ' columns 1 and 2.
                    DsUnAuth = objtll.FnXMLToDS(StrLclRet(1), "")

                    dsapprv = objtll.FnXMLToDS(DsUnAuth.Tables(0).Rows(0).Item(0), "")
                    ' ds and dsom are both replaced by the stored screen, so the update and the
                    ' reply reflect what was queued, not what the approving screen sent.
                    ds = dsapprv.Copy
                    dsom = dsapprv.Copy
                    Dim k As Integer
                    For k = 1 To DsUnAuth.Tables(0).Columns.Count - 1


                        Call FnAssignToDS(dsom, DsUnAuth.Tables(0).Columns(k).ToString, DsUnAuth.Tables(0).Rows(0).Item(k))
                    Next
                    Call FnAssignToDS(dsom, "Approve", "Y")
                    Call FnAssignToDS(dsom, "Reject", "N")
                    Call FnAssignToDS(dsom, "SendToEdit", "N")
                    objdal.ScrXmlSchema = Me._ScrXmlSchema
                    Dim allowOverride1, SendtoEdt As String
                    allowOverride1 = "N"
                    SendtoEdt = "Y"

                    StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, _
                                                           objxml.FuncSetXMLString((colnEntVar), dsom, strerrmsg), _
                                                           allowoverride, _
                                                           allowOverride1, _
                                                           SendtoEdt)
                    If StrLclRet(0) = "-1" Then

                        ' The pending entry is removed after a successful update; the commit below
                        ' rests on the update's status alone.
                        objuna.FnDeleteUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                    End If
                    If StrLclRet(0) = "-1" Then
                        ' P003 reports the approval; Err014 reports a failed update.
                        strMsgID = "P003"

                    Else
                        strMsgID = "Err014"
                    End If

                ElseIf StrLclRet(0) = "2" Then

                    strMsgID = "P014"
                    StrLclRet(0) = "0"
                ElseIf StrLclRet(0) = "3" Then

                    strMsgID = "P007"
                    StrLclRet(0) = "0"
                ElseIf StrLclRet(0) = "4" Then

                    strMsgID = "Prc008"
                    StrLclRet(0) = "0"
                ElseIf StrLclRet(0) = "5" Then

                    strMsgID = "P008"
                    StrLclRet(0) = "0"


                End If

                ' The approval branch appends its chosen message once here, for every outcome it
                ' handled above.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            End If
            ' Shared final step for NC, GC, NF, GF, R and A: element 1 becomes the current ds
            ' together with all collected messages.
            StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)

        Catch ex As Exception
            ' The rollback runs only if this call began a transaction. The exception is then
            ' rethrown as it is, and the Finally block closes the connection again.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
        Return StrLclRet
    End Function
    ''' <summary>
    ''' Loads data for display according to evOprtnTag, using a connection but no transaction. Most
    ''' branches leave through Exit Function with element 1 set. A branch that falls through returns
    ''' StrLclRet as its last call left it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsMst1 As DataSet
            Dim DtTable As New DataTable
            Dim DtTable1 As New DataTable
            Dim DtTable2 As New DataTable

            colparam = New Collection
            colmaster = New Collection
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, Me._ScrXmlSchema)
            strconn = objconfig.GetCnStr
            '..Vars for Unauth purposes...
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Same key layout as in FnSetToDB, built from the receipt id in the request.
            strScrMnVal = ds.Tables(0).Rows(0)("BrID") + _
                          "|" + ds.Tables(0).Rows(0)("PrdID") + _
                          "|" + ds.Tables(0).Rows(0)("AcctID") + _
                          "|" + ds.Tables(0).Rows(0)("ReceiptID")
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strTblName = ds.Tables(0).TableName
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            '-------------------------------------------------------------------------
            strbrid = ds.Tables(0).Rows(0)("BrID")
            strprid = ds.Tables(0).Rows(0)("PrdID")
            straccid = ds.Tables(0).Rows(0)("AcctID")


            ' This local holds the request's receipt id and hides the field of the same name
            ' inside this method.
            Dim strid As String = ds.Tables(0).Rows(0)("ReceiptID")
            dss = New DataSet
            DsMst = New DataSet

            ' M checks the key first; the pending queue then decides whether the stored record or
            ' a waiting entry is shown.
            If strmode = "M" Then
                objbl.ScrXmlCaption = Me._ScrXmlCaption
                objbl.ScrXmlSchema = Me._ScrXmlSchema
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    StrLclRet(0) = "0"
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                End If
                ' "0" means nothing is pending, so the stored record is read. "6" answers with
                ' P009 and echoes the request. Any other value means an entry waits, and its
                ' stored screen XML is shown instead.
                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                If StrLclRet(0) = "0" Then
                    Dim allowmodes As String = "N"
                    StrLclRet = objdal.FnsDEPselCertStatus(struniqueid, strbrid, strprid, straccid, strid)
                    If StrLclRet(0) = "-1" Then
                        dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                        ' The three control tables are copied because a DataTable can belong to
                        ' only one DataSet; adding the request's own tables to dssel would throw.
                        DtTable = ds.Tables("TBLCONTROLDEF").Copy
                        DtTable1 = ds.Tables("TBLOMTASK").Copy
                        DtTable2 = ds.Tables("TBLCONTROL").Copy
                        dssel.Tables.Add(DtTable)
                        dssel.Tables.Add(DtTable1)
                        dssel.Tables.Add(DtTable2)
                    End If
                    If StrLclRet(0) <> "-1" Then
                        ' After a failed read, control skips the other outcomes and returns the
                        ' DAL's status and text as they stand.
                        GoTo Fetchdone
                    End If
                    ' Same DataSetName that FnInitPage gives its reply.
                    dssel.DataSetName = "DETAIL"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "Y", "N", "N")

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                ElseIf StrLclRet(0) = "6" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                ElseIf StrLclRet(0) <> "0" Then

                    dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                    ' The queue reply wraps the entry: column 0 of its first row is itself screen
                    ' XML and is parsed a second time. If that screen has no rows, nothing is
                    ' returned here and the method falls through to its end.
                    DsMst = objtheysdll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                    If DsMst.Tables(0).Rows.Count > 0 Then

                        objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "", "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, DsMst, strerrmsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                End If
Fetchdone:
            ElseIf strmode = "G" Then

                ' The draft row holds the saved screen XML in column 0. If no draft row is found,
                ' the request's screen XML is returned.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")

                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ds = dsdraft.Copy()
                    ' The stored HDU_PK_ID is overwritten with the id that was requested, so a
                    ' later NF/GF save updates this draft and GC deletes it.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                Else
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If

            ElseIf strmode = "U" Then
                ' An HDU_PK_ID of "-1" is answered with V017 and status "0" before the queue is
                ' read.
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If

                ' The pending entry is read by its id; column 0 of its first row holds the screen
                ' XML returned.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objtll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "", "")
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                FnFetchFrmDB = StrLclRet

            ElseIf strmode = "N" Then
                objbl.ScrXmlSchema = Me._ScrXmlSchema
                objbl.ScrXmlCaption = Me._ScrXmlCaption
                ' N checks the key, then prefills the screen from objdal.FnGetData. The reply must
                ' contain table LON_tInstEnt with at least one row.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    StrRet = objdal.FnGetData(struniqueid, strbrid, straccid, strprid)
                    Dim dsCopy As New DataSet
                    dsCopy = objtheysdll.FnXMLToDS(StrRet(1), "")

                    ' Fields are copied one by one into the request's first row, so the reply
                    ' keeps the request's other tables and the values the user already entered.
                    ds.Tables(0).Rows(0)("ReceiptID") = dsCopy.Tables("LON_tInstEnt").Rows(0)("ReceiptID")
                    ds.Tables(0).Rows(0)("CertType") = dsCopy.Tables("LON_tInstEnt").Rows(0)("CertType")
                    ds.Tables(0).Rows(0)("CertIssDt") = dsCopy.Tables("LON_tInstEnt").Rows(0)("CertIssDt")
                    ds.Tables(0).Rows(0)("TXTCorearName") = dsCopy.Tables("LON_tInstEnt").Rows(0)("TXTCorearName")
                    ds.Tables(0).Rows(0)("ReceiptID") = dsCopy.Tables("LON_tInstEnt").Rows(0)("ReceiptID")
                    ds.Tables(0).Rows(0)("TXTReson") = dsCopy.Tables("LON_tInstEnt").Rows(0)("TXTReson")
                    ds.Tables(0).Rows(0)("TTDUndeliverdt") = dsCopy.Tables("LON_tInstEnt").Rows(0)("TTDUndeliverdt")
                    ds.Tables(0).Rows(0)("ReceiptNo") = dsCopy.Tables("LON_tInstEnt").Rows(0)("ReceiptNo")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    StrLclRet(0) = "-1"
                End If
                FnFetchFrmDB = StrLclRet
                Exit Function

            ElseIf strmode = "V" Then
                objbl.ScrXmlCaption = Me._ScrXmlCaption
                objbl.ScrXmlSchema = Me._ScrXmlSchema
                ' V works like M without the pending queue: only the stored record is shown, and a
                ' failed read gives P019.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If
                Dim rowcount As Integer
                dss = New DataSet
                DsMst = New DataSet
                Dim allowmodes As String = "N"
                StrLclRet = objdal.FnsDEPselCertStatus(struniqueid, strbrid, strprid, straccid, strid)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    DtTable = ds.Tables("TBLCONTROLDEF").Copy
                    DtTable1 = ds.Tables("TBLOMTASK").Copy
                    DtTable2 = ds.Tables("TBLCONTROL").Copy
                    dssel.Tables.Add(DtTable)
                    dssel.Tables.Add(DtTable1)
                    dssel.Tables.Add(DtTable2)
                End If
                If StrLclRet(0) = "-1" Then
                    dssel.DataSetName = "DETAIL"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "Y", "N", "N")

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString((colnEntVar), ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If
            ElseIf strmode = "H" Then
                Dim DsMst3 As New DataSet
                DsMst1 = New DataSet
                ' H reads by HDU_PK_ID rather than by key; a failed read falls through with the
                ' DAL's status.
                StrLclRet = objdal.FnsDEPselCertStatus_H(struniqueid, strPKID)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    DtTable = ds.Tables("TBLCONTROLDEF").Copy
                    DtTable1 = ds.Tables("TBLOMTASK").Copy
                    DtTable2 = ds.Tables("TBLCONTROL").Copy
                    dssel.Tables.Add(DtTable)
                    dssel.Tables.Add(DtTable1)
                    dssel.Tables.Add(DtTable2)
                End If
                If StrLclRet(0) = "-1" Then
                    dssel.DataSetName = "DETAIL"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "Y", "N", "N")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                End If
            End If
        Catch ex As Exception
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
        FnFetchFrmDB = StrLclRet
    End Function
    ''' <summary>
    ''' Prepares an empty screen: the operating branch and business date from the entity values go
    ''' into TBLCONTROL, and the branch is copied into the detail row's BrID. No database call is
    ''' made, and a run that raises no exception returns status "-1" in a local array that leaves
    ''' the shared StrLclRet untouched.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsMst3 As New DataSet
            Dim StrLclRet(2) As String

            DsMst3.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strxml, colnEntVar, DsMst3, strerrmsg, Me._ScrXmlSchema)

            ' Both TBLCONTROL and DEP_tDupCertDetl need a row after parsing, or these assignments
            ' throw.
            DsMst3.Tables("TBLCONTROL").Rows(0).Item("opbrid") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            DsMst3.Tables("TBLCONTROL").Rows(0).Item("Busnsdate") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            DsMst3.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") = DsMst3.Tables("TBLCONTROL").Rows(0).Item("opbrid")

            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, DsMst3, strerrmsg)
            StrLclRet(0) = "-1"
            FnInitPage = StrLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Returns the parsed request as screen XML with status "-1", passed through the shared StrRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, _
         ByVal ctrlname As String, _
         ByVal Eventname As String, _
         Optional ByVal AllowOverride As Boolean = False)
        Try
            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, Me._ScrXmlSchema)
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            StrRet(0) = "-1"
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrRet
        Catch ex As Exception
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)

        End Try

    End Function
    ''' <summary>
    ''' Builds the same request id as the other methods and asks objsys for the list named by
    ''' strpurpose. Unlike them, it returns a plain XML string instead of a status array.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
        Try
            ds = New DataSet
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, Me._ScrXmlSchema)

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            objsys.FuncInitComp()
            ds = objsys.FnRtnListItem(struniqueid, strpurpose, Nothing, Nothing)
            Return objtheysdll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a String column named ItmName to the first table of DSet and writes ItmVal into every
    ''' row. An empty ItmVal leaves the new column null in all rows. A name already in the table
    ''' makes Columns.Add throw, so each name can be assigned only once per DataSet.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        'Assigns given DataColumn Item to given Dataset
        '---
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim intr As Integer
            For intr = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intr).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    '...Delete Records
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False)
        ' Deletes the record named in the request under its own transaction and returns "-1" or
        ' "0" with the reply XML. strfkey leaves out the receipt id; for example "01", "FD",
        ' "1001" give "01|FD|1001". On failure, the DAL's element 1 becomes the message text.
        Dim strRet(2), strLocRet(2) As String 'Added Later for Delete
        strRet(0) = "-1"
        strLocRet(0) = "-1"
        Dim brflg As Boolean
        Dim inti As Integer
        Dim inintrval As Integer
        Dim astrGrid As String()
        Dim bstr As String
        Dim actype As String
        Dim strAcconDet As String
        Dim strCust As String
        Dim strLoan As String
        Dim dsmain As New DataSet
        Try
            objxml.FuncGetXMLString(XMLStr, colnEntVar, dsom, strerrmsg, Me._ScrXmlSchema)

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            Dim strfkey As String

            strfkey = dsom.Tables("DEP_tDupCertDetl").Rows(0)("BrID") + "|"
            strfkey = strfkey + dsom.Tables("DEP_tDupCertDetl").Rows(0)("PrdID") + "|"
            strfkey = strfkey + dsom.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")

            strconn = objconfig.GetCnStr
            Dim brid = dsom.Tables("DEP_tDupCertDetl").Rows(0)("BrID")
            Dim prdid = dsom.Tables("DEP_tDupCertDetl").Rows(0)("PrdID")
            Dim accid = dsom.Tables("DEP_tDupCertDetl").Rows(0)("AcctID")
            Dim receiptid = dsom.Tables("DEP_tDupCertDetl").Rows(0)("ReceiptID")
            xmlstr = objtll.FnDSToXML(dsom)

            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, 4096)
            ' brflg goes up once the transaction begins and down after the commit or rollback, so
            ' the Finally block rolls back only when an exception came in between.
            brflg = True
            Dim strret1 As String()

            Dim ds4 As New DataSet
            Dim astrGrid1 As String
            astrGrid1 = "-1"
            Dim dstran As DataSet
            dstran = New DataSet
            ' The request is parsed again so that TBLOMTASK can be dropped from a separate DataSet
            ' before the XML goes to objdal, leaving dsom whole for the reply.
            dstran = objtll.FnXMLToDS(xmlstr, "")
            dstran.Tables.Remove("TBLOMTASK")
            xmlstr = objtll.FnDSToXML(dstran)

            strRet = objdal.FnDelCertstatus(struniqueid, strMenuID, xmlstr, strmode, brid, prdid, accid, receiptid, strfkey, strLang)

            If strRet(0) = "-1" Then
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                strRet(0) = "-1"
                strRet(1) = objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg)
            Else
                strerrmsg = strRet(1)
                strRet(1) = objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg)
            End If
            If strRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
                brflg = False
                strLocRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
                brflg = False
                strLocRet(0) = "0"
            End If
            strLocRet(1) = strRet(1)
            Return strLocRet
        Catch ex As Exception
            Throw
        Finally
            If brflg Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
    ''' <summary>
    ''' Must be set before any call, because every parse reads it and validation and the DAL calls
    ''' receive it.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return Me._ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            Me._ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Read by objbl during validation and when FnSetToDB builds the P010 text.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return Me._ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            Me._ScrXmlCaption = Value
        End Set
    End Property
    '------------------------------------------------------------------------------------
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                ByVal CtlID As String, _
                                Optional ByVal yRnEnable As Char = Nothing, _
                                Optional ByVal yRnVisible As Char = Nothing, _
                                Optional ByVal yRnReadOnly As Char = Nothing, _
                                Optional ByVal yRnRowHide As Char = Nothing, _
                                Optional ByVal yRnClearCtl As Char = Nothing, _
                                Optional ByVal FocusToCtlID As String = Nothing, _
                                Optional ByVal IsNewDataRow As Boolean = False)
        ' Writes one TBLOMTASK row for control CtlID. With IsNewDataRow False the last row is
        ' overwritten, so the table needs at least one row. With True a row is appended and
        ' filled: with 2 rows the index becomes 2 and a third row is added. A flag left at Nothing
        ' writes "", as does a FocusToCtlID of Nothing or "".
        Dim intIdx As Integer
        Try
            intIdx = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                intIdx = intIdx + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intIdx Then
                    Dim drOMTask As DataRow
                    drOMTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drOMTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intIdx)("CTLID") = CtlID
            If yRnEnable <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intIdx)("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(intIdx)("ENABLE") = ""
            If yRnVisible <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intIdx)("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(intIdx)("VISIBLE") = ""
            If yRnReadOnly <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intIdx)("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(intIdx)("READONLY") = ""
            If yRnRowHide <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intIdx)("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(intIdx)("ROWHIDE") = ""
            If yRnClearCtl <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intIdx)("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(intIdx)("CLEARCTL") = ""
            If FocusToCtlID <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intIdx)("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(intIdx)("FOCUSTOCTRL") = ""
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next value for strPurpose from objseq and returns the Value column of the reply's
    ''' first row.
    ''' </summary>
    Public Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Dim strNewID As String

        Try
            Dim ds As New DataSet
            Dim dsGen As New DataSet

            With objseq
                dsGen = objtll.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                If dsGen.Tables.Count > 0 AndAlso dsGen.Tables(0).Rows.Count > 0 Then
                    strNewID = dsGen.Tables(0).Rows(0)("Value")
                    Return strNewID
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to objseq.SetNextValue. When the reply's Changed is anything but "0", the
    ''' reply's Value is returned; otherwise the current value is kept, so "R5" with Changed "0"
    ''' returns "R5".
    ''' </summary>
    Public Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Dim strNewID As String

        Try
            Dim ds As New DataSet
            Dim dsChk As New DataSet

            dsChk = objtll.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsChk.Tables(0).Rows(0)("Changed") <> "0" Then
                strNewID = dsChk.Tables(0).Rows(0)("Value")
            Else
                strNewID = strCurVal
            End If
            Return strNewID
        Catch ex As Exception
            Throw
        End Try
    End Function
    '...Property For Unauthorised Screens
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, the queued paths of FnSetToDB create the parent menu's pending entry for the key
    ''' before this menu's own entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as the content of the parent menu's pending entry when FnSetToDB creates one.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    '-------------------------------------------------
End Class
End Namespace
