' Loads, saves, approves and deletes one record of table DEP_tDupCertDetl, keyed by BrID, PrdID,
' AcctID and ReceiptID, and routes each request by the operation tag evOprtnTag. Each request
' arrives as screen XML and is unpacked into an entitlement collection and a DataSet. The work
' then goes to a business validator, a certificate DAL, a draft store and a pending-record store.
' FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB open, commit, roll back and close their database work
' through one DAComCon object, under a key built from user id, menu id and date-time. Writes
' either go straight to the record marked auto-approved or are parked as pending copies, which the
' approve and reject modes later apply or discard. Results come back as a three-slot string array:
' slot 0 is "-1" on success and slot 1 is screen XML with appended messages. ds, dsom, struniqueid
' and strerrmsg live in instance fields, so calls on one instance share that state.
Imports OM_DEPOSITS.DEPOSITS_OM
Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports ttdataaccess.fwconstant
Namespace DEPOSITS_OM
Public Class OM_PREmeturetitycalcualtion
    ''' <summary>
    ''' Data-access object for the status record; it is given ScrXmlSchema before the NC/GC and
    ''' approve writes so it reads the same screen schema.
    ''' </summary>
    Dim objdal As New DAL_PREmeturetitycalculation
    Dim objxml As New TTXMLMessage.clsXMLMessage
    Dim objsys As New clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New clsTHEMEPROCBSGEN
    Dim objtheysdll As New TTDeveloper.StrManip
    Dim objdraft As New TTDraft.DAL_Draft



    ''' <summary>
    ''' Pending-record store. A slot 0 of "0" from FnChkApprv sends a write down the auto-approve
    ''' path. Its Insert, Fetch, Update, Delete, Approve and Reject calls locate a pending copy by
    ''' menu id, strScrMnVal and operating branch.
    ''' </summary>
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objbl As New BL_PREmeturetitycalculation
    ''' <summary>
    ''' Connection and transaction manager; every call on it is keyed by struniqueid, so create,
    ''' begin, commit, rollback and close must all use the same key within one request.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objtll As New TTDeveloper.StrManip
    Dim objconfig As New CBS_Config.CBS_Config
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Sequence generator behind FnGenID and FnSetID.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator

    Dim strAcctype As String
    Dim strerrmsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim HDNAdds As String
    ''' <summary>
    ''' These arrays have three slots (indexes 0 to 2); slot 0 carries the status code and slot 1
    ''' the XML or message text.
    ''' </summary>
    Dim strscreenxml As String, strconn As String, strunqid As String, StrRet(2) As String
    Dim strdraft As String, strstatus As String, StrLclRet(2) As String
    Dim strchanges As String, strcashname As String, struniqueid As String, strmode As String
    Dim strCrtdBy As String, strCrtdDt As String
    Dim strScrChangXML As String, strScrMnVal As String
    Dim strLang As String, strscreen As String, strKeyFld As String, strPKID As String, strTblName As String, strid As String
    Dim strMsgID As String, strlinkid As String, strprid As String, strproductid As String, strtxnflag As String, straddxml As String
    ''' <summary>
    ''' colnEntVar receives the entitlement variables (evMnuId, evUsrId, evOprtnTag and the rest)
    ''' parsed out of each incoming XML by FuncGetXMLString.
    ''' </summary>
    Dim stradd As String, colnEntVar() As Collection, colparam As Collection, colmaster As Collection
    Dim colln As Collection
    Dim Strgrid As String, straddr As String, straddress As String, strXmladd As String, straccid As String
    Dim strsubid As String, strbrid As String, intj As Integer, strGrdDtls As String, StrMsgParam As String, strMenuID As String, strJointID As String
    Dim objAddrDCol As DataColumn
    ''' <summary>
    ''' ds holds the screen data as posted; dsom is a copy that gains extra status columns for the
    ''' DAL, so ds can be echoed back to the screen without them.
    ''' </summary>
    Dim dss As DataSet, DsMst As New DataSet, objds As New DataSet, dsnew As New DataSet, dsobj As DataSet, objds1 As New DataSet
    Dim dsapp As New DataSet, dsby As New DataSet, dsdraft As New DataSet, ds As New DataSet, dscashname As New DataSet
    Dim dsHis As New DataSet, dssel As New DataSet, ds1 As New DataSet, dssupd As DataSet, dsgur As New DataSet
    Dim dsadd As New DataSet, drflds As DataRow, dsgrid As New DataSet, dsom As New DataSet, dsGrdDtls As New DataSet, dsGrdTp As New DataSet
    Dim dstmp As New DataSet, dsaddss As New DataSet, dsAddrs As DataSet, strhis As String, strguardid As String, strDatetime As String
    Dim StrchkApp(2) As String, intgridcount As Integer, stroprbrid As String
    Dim inti As Integer, strpReceipt As String
    Private tranmode1 As Boolean, tranmode2 As Boolean
    ''' <summary>
    ''' Set through the properties near the end before FnSetToDB; when _ParentMnuId is non-empty, a
    ''' pending record for the parent menu is written ahead of this screen's own.
    ''' </summary>
    Private _ParentMnuId As String, _ParentScrId As String, _ParentXML As String
    ''' <summary>
    ''' Saves according to evOprtnTag. NC/GC submit a new record, MC submits a change, NF/GF save a
    ''' draft, R rejects and A approves a pending copy. allowoverride is handed unchanged to the DAL
    ''' status calls. Validation failures return early with the validator's messages; every other
    ''' path ends in commit or rollback decided by slot 0 being "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            colparam = New Collection
            Dim VAR As Integer

            ' Cleared first so the Catch block rolls back only when this call began a transaction,
            ' not because an earlier call on the instance left the flag set.
            strtxnflag = ""
            dsby = New DataSet
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, ScrXmlSchema)
            ''''* Entitlment Variable Initialization

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            ' Key for the connection and transaction: user "U1", menu "M7" and date-time "T9" give
            ' "U1M7T9". Two requests with the same three values share one key.
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ''''' start Connection
            strconn = objconfig.GetCnStr
            ' The connection opens before the mode switch, so even the early validation returns
            ' rely on Finally to close it.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)


            ' HDU_PK_ID identifies a draft or pending row; the GC path uses it to delete the draft
            ' once the record is saved.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            straccid = ds.Tables(0).Rows(0).Item("AcctID")


            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")


            strbrid = ds.Tables(0).Rows(0).Item("BrID")

            ' Four-part screen key: BrID "01", PrdID "P2", AcctID "A3" and ReceiptID "R4" give
            ' "01|P2|A3|R4". The pending store matches records by this string, so it is rebuilt
            ' after the receipt id may change.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID") + "|" + ds.Tables(0).Rows(0).Item("ReceiptID")
            strXml = objtll.FnDSToXML(ds)
            ' Copied before any flag column is added, so ds stays as posted.
            dsom = ds.Copy()
            ' NC and GC share this whole path; they differ only at L0, where GC also deletes its
            ' draft.
            If strmode = "NC" Or strmode = "GC" Then

                objbl.ScrXmlSchema = ScrXmlSchema
                objbl.ScrXmlCaption = ScrXmlCaption
                ' Business-rule validation runs before any transaction opens. On "0" the
                ' validator's text becomes the message list, and the posted screen is returned
                ' with it.
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                strconn = objconfig.GetCnStr
                ' The transaction begins only after validation passes; from here the Catch block
                ' will roll back.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"

                strpReceipt = ds.Tables(0).Rows(0).Item("ReceiptID")
                ' FnSetID returns the sequence's Value when the sequence reports Changed other
                ' than "0", otherwise the posted id. Example: posted "R4", Changed "1", Value "R5"
                ' rewrites both ds and dsom to "R5" and appends message P010 naming "R5".
                strid = FnSetID(struniqueid, strpReceipt, "ReceiptID")
                If strpReceipt <> strid Then
                    ds.Tables(0).Rows(0).Item("ReceiptID") = strid
                    dsom.Tables(0).Rows(0).Item("ReceiptID") = strid
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tDupCertDetl", "ReceiptID")
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objtll.FNReadResource("P010", strLang, "MSG"))
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & strid, "")
                End If


                ' Rebuilt so the pending key carries the receipt id actually stored.
                strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID") + "|" + ds.Tables(0).Rows(0).Item("ReceiptID")
                objdal.ScrXmlSchema = ScrXmlSchema
                StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)
                ' "0" takes the direct path: the record is written approved, with LstApprvdBy
                ' "AUTO" and the login date as approval date. Any other value writes it unapproved
                ' and parks a pending copy.
                If StrchkApp(0) = "0" Then
                    Dim strstatus As String
                    Dim strstatus1 As String
                    strstatus = "Y"
                    '' This Next Part Of the Code is Of New Record That is no approval require
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")
                    FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                    FnAssignToDS(dsom, "CrtdDt", strCrtdDt)
                    FnAssignToDS(dsom, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsom, "LstApprvdBy", "AUTO")

                    ' On this path the status arguments are "Y" and "Y", against "N" and "N" on
                    ' the pending path below; only the DAL's message text is kept, and slot 0
                    ' decides the commit at L0.
                    StrLclRet = objdal.FnsDEPinscertStatus(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, strstatus, "Y")
                    strerrmsg = StrLclRet(1)
                Else
                    FnAssignToDS(dsom, "Approve", "N")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "Y")
                    FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                    FnAssignToDS(dsom, "CrtdDt", strCrtdDt)
                    ' The record is first written unapproved with SendToEdit "Y". Only when that
                    ' write returns "-1" does the code go on to store the pending copy; otherwise
                    ' it jumps to L0 and rolls back.
                    StrLclRet = objdal.FnsDEPinscertStatus(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "N", "N")
                    strerrmsg = StrLclRet(1)
                    If StrLclRet(0) <> "-1" Then
                        GoTo L0
                    End If


                    strScrChangXML = objtll.FnDSToXML(ds)
                    ' With a parent menu set, the parent's pending record is looked up first. If
                    ' there is none ("0"), the parent XML is stored, and this screen's copy only
                    ' after that succeeds. If the parent already has one, only this screen's copy
                    ' is stored.
                    If _ParentMnuId <> "" Then
                        StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                        If StrLclRet(0) = "0" Then
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, _ParentXML)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                                If StrLclRet(0) <> "-1" Then
                                    GoTo L0
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                            If StrLclRet(0) <> "-1" Then
                                GoTo L0
                            End If
                        End If
                    Else
                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                        If StrLclRet(0) <> "-1" Then
                            GoTo L0
                        End If
                    End If
                End If
' Shared exit for NC and GC; slot 0 of "-1" here means every step reached succeeded.
L0:

                ' For GC the draft is removed by the key read at entry. This runs before the
                ' commit or rollback under the same unique key, and its result in StrRet does not
                ' affect that decision.
                If strmode = "GC" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            ElseIf strmode = "MC" Then
                objbl.ScrXmlSchema = ScrXmlSchema
                objbl.ScrXmlCaption = ScrXmlCaption
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)
                ' The direct path stamps LSTMODDT and LSTMODBY and updates the record as approved
                ' in one DAL call.
                If StrchkApp(0) = "0" Then
                    FnAssignToDS(dsom, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "SendToEdit", "N")
                    StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "N", "Y")
                Else
                    strscreenxml = objtll.FnDSToXML(ds)
                    ' With no pending change yet ("0"), the live record is first updated with
                    ' "Y","N", then the new pending copy is inserted, parent first when a parent
                    ' menu is set. With an existing one, FnUpdateUnAuth replaces its stored XML
                    ' instead.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    If StrRet(0) = "0" Then
                        StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "Y", "N")
                        If StrLclRet(0) <> "-1" Then
                            GoTo L1
                        End If

                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        GoTo L1
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    GoTo L1
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) <> "-1" Then
                                GoTo L1
                            End If
                        End If

                    Else
                        ' Replacing an existing pending copy leaves the live record untouched.
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strCrtdDt)

                    End If

                End If
' Shared exit for MC: success appends P001, failure Err001.
L1:
                If strmode = "MC" Then
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' MC returns "-1" when the work was committed, and the failing code with the
                ' Err001 message when it was rolled back.
                Return StrLclRet

                ''****Code for Save Happens Here
            ElseIf strmode = "NF" Or strmode = "GF" Then ''*** Code for Save as Draft

                ' A draft save runs no validation; it stores the whole screen XML as one draft
                ' row.
                strconn = objconfig.GetCnStr
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' An empty HDU_PK_ID means the screen has no draft yet, so one is inserted;
                ' otherwise the draft with that key is overwritten. Success appends P005, failure
                ' Err001.
                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                Else
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strCrtdDt)
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "Process", objtll.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If


            ElseIf strmode = "R" Then  '' Reject
                strconn = objconfig.GetCnStr
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' FnReject discards the pending copy. A result other than "0" goes on to update
                ' the record with status "R","N". A "0" skips that update, keeps slot 0 at "0" and
                ' so ends in Err001 and rollback.
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                Dim strstatus As String
                Dim strstatus1 As String
                strstatus = "R"
                strstatus1 = "N"
                If StrLclRet(0) <> "0" Then

                    ' These locals shadow the class fields of the same names inside this block
                    ' only.
                    Dim dsnew As New DataSet
                    Dim dsapp_By As New DataSet
                    dsnew = dsom.Copy()
                    StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg), allowoverride, strstatus, strstatus1)

                End If

                ' P004 reports a finished reject; the commit below follows the same slot 0.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objtll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)


                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)

                Else

                    objtxn.FuncRollbackTransaction(struniqueid)

                End If
            ElseIf strmode = "A" Then
                strconn = objconfig.GetCnStr
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' On "1", slot 1 holds XML whose first table's row 0 column 0 is the stored screen
                ' XML, and whose later columns carry extra field values.
                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strCrtdDt)

                ' FnApprove results: "1" returns the pending record to apply here. "2" to "5" are
                ' refusals, answered "0" and rolled back with P014, P007, Prc008 and P008.
                If StrLclRet(0) = "1" Then
                    Dim dsunaut As New DataSet
                    Dim dsunaut_rec As New DataSet
                    dsunaut = objtll.FnXMLToDS(StrLclRet(1), "")
                    dsunaut_rec = objtll.FnXMLToDS(dsunaut.Tables(0).Rows(0).Item(0), "")
                    ds = dsunaut_rec.Copy
                    dsom = dsunaut_rec.Copy
                    ' Column 0 is skipped because it is the nested XML; each later column becomes
                    ' a string column on dsom. For example, a column CrtdBy holding "U1" becomes a
                    ' CrtdBy field of "U1" for the DAL.
                    For VAR = 1 To dsunaut.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsom, dsunaut.Tables(0).Columns(VAR).ToString, dsunaut.Tables(0).Rows(0).Item(VAR))
                    Next
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")
                    objdal.ScrXmlSchema = ScrXmlSchema

                    Dim strstatus As String
                    Dim strstatus1 As String
                    strstatus = "N"
                    strstatus1 = "Y"

                    ' The record is updated with "N","Y", and the pending copy is deleted only
                    ' after that update returns "-1", so both steps share one commit or rollback.
                    StrLclRet = objdal.FnsDEPupdcertStatus(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, strstatus, strstatus1)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    End If

                    ' P003 marks a finished approval; Err014 covers a failure in either the update
                    ' or the delete.
                    If StrLclRet(0) = "-1" Then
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
                ' The chosen message id is resolved in the user's browser language before it is
                ' appended.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)

                Else

                    objtxn.FuncRollbackTransaction(struniqueid)

                End If
            End If
            ' NC/GC, NF/GF, R and A all end here; in approve mode ds is the pending record loaded
            ' above, so that is what the screen receives.
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrLclRet

        Catch ex As Exception
            ' Rolls back only when this call began a transaction; the exception is then rethrown
            ' unchanged.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            ' Runs on every exit, early returns included, so each call releases the connection
            ' keyed by struniqueid.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Loads screen data by evOprtnTag. M and V read the live record, with M preferring a pending
    ''' change. G reads a draft, U a pending record by key, N defaults from FnGetData, and H a
    ''' history row by key. Cases that find nothing fall through to l1 and echo the posted XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim VAR As Integer
            Dim dtout As New DataTable
            Dim dtctrl As New DataTable
            Dim dtomc As New DataTable
            colparam = New Collection
            colmaster = New Collection
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, ScrXmlSchema)
            strconn = objconfig.GetCnStr
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            ' Only a connection is opened; the reads below run without a transaction.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID") + "|" + ds.Tables(0).Rows(0).Item("ReceiptID")
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            strTblName = ds.Tables(0).TableName
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strbrid = ds.Tables(0).Rows(0).Item("BrID")
            strprid = ds.Tables(0).Rows(0).Item("PrdID")

            straccid = ds.Tables(0).Rows(0).Item("AcctID")
            Dim strcertid As String = ds.Tables(0).Rows(0).Item("ReceiptID")
            dss = New DataSet()
            Dim dss1 As DataSet
            dss1 = New DataSet()

            If strmode = "M" Then '*** Modify mode 
                objbl.ScrXmlCaption = ScrXmlCaption
                objbl.ScrXmlSchema = ScrXmlSchema
                ' Key validation gate: "0" returns the validator's messages with the posted
                ' screen.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    objbl.ScrXmlSchema = ScrXmlSchema
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    Return StrLclRet
                End If
                Dim strstatus As String
                strstatus = "N"

                ' The pending store is checked first, so a pending change is shown instead of the
                ' live row.
                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                If StrLclRet(0) = "0" Then

                    ' The live row is read, and the posted TBLCONTROLDEF, TBLOMTASK and TBLCONTROL
                    ' tables are copied onto it, because the reply XML needs them beside the data
                    ' tables. Copies are needed because a DataTable can belong to only one
                    ' DataSet.
                    StrLclRet = objdal.FnsDEPselCertStatus(struniqueid, strbrid, strprid, straccid, strcertid)
                    If StrLclRet(0) = "-1" Then
                        dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                        dtctrl = ds.Tables("TBLCONTROLDEF").Copy
                        dtomc = ds.Tables("TBLOMTASK").Copy
                        dtout = ds.Tables("TBLCONTROL").Copy

                        dssel.Tables.Add(dtctrl)
                        dssel.Tables.Add(dtomc)
                        dssel.Tables.Add(dtout)

                    End If
                    If StrLclRet(0) = "-1" Then


                        ' DataSetName "DETAIL" matches the root name FnInitPage gives this screen.
                        dssel.DataSetName = "DETAIL"

                        ' Record-status entitlements are written into colnEntVar with "Y","N","N"
                        ' for a live row, but with the operating branch and blanks for a pending
                        ' copy below.
                        objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "Y", "N", "N")

                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                        Return StrLclRet

                    End If
                ElseIf StrLclRet(0) = "6" Then

                    ' Result "6" from the pending store ends the fetch with message P009 and the
                    ' posted data.
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                    Return StrLclRet

                ElseIf StrLclRet(0) <> "0" Then

                    ' Any other non-zero result carries a pending copy: row 0 column 0 of the
                    ' outer XML is itself screen XML, so it is parsed twice. An empty inner table
                    ' falls through to l1.
                    dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                    dss1 = objtheysdll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    If dss1.Tables(0).Rows.Count > 0 Then

                        objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "", "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dss1, strerrmsg)

                        Return StrLclRet
                    End If

                End If


            ElseIf strmode = "G" Then '*** Grid mode

                ' The draft stored under HDU_PK_ID holds the whole screen XML in row 0 column 0.
                ' HDU_PK_ID is written back so a later NF/GF save updates the same draft instead
                ' of inserting a new one.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")

                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ds = dsdraft.Copy()
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ' When no draft is found, control jumps to l1 and the posted screen XML is
                    ' returned.
                    GoTo l1
                End If

            ElseIf strmode = "U" Then '*** View mode 
                ' HDU_PK_ID "-1" is answered with V017 and no lookup.
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                ' The pending record is read by its key and unwrapped through the same two levels
                ' of XML as in M mode.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objtll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "", "")

                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                Return StrLclRet


            ElseIf strmode = "N" Then '*** New mode

                objbl.ScrXmlSchema = ScrXmlSchema
                objbl.ScrXmlCaption = ScrXmlCaption
                ' After key validation, fields are pre-filled from FnGetData's LON_tInstEnt table.
                ' That table must have a first row, or the lookups raise.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    StrRet = objdal.FnGetData(struniqueid, strbrid, straccid, strprid)
                    Dim dsFetched As New DataSet
                    dsFetched = objtheysdll.FnXMLToDS(StrRet(1), "")
                    ' Values are copied field by field into the posted row, so the control tables
                    ' already in ds stay as they are.
                    ds.Tables(0).Rows(0).Item("ReceiptID") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("ReceiptID")
                    ds.Tables(0).Rows(0).Item("CertType") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("CertType")
                    ds.Tables(0).Rows(0).Item("CertIssDt") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("CertIssDt")
                    ds.Tables(0).Rows(0).Item("TXTCorearName") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("TXTCorearName")
                    ds.Tables(0).Rows(0).Item("ReceiptID") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("ReceiptID")
                    ds.Tables(0).Rows(0).Item("TXTReson") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("TXTReson")
                    ds.Tables(0).Rows(0).Item("TTDUndeliverdt") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("TTDUndeliverdt")
                    ds.Tables(0).Rows(0).Item("ReceiptNo") = dsFetched.Tables("LON_tInstEnt").Rows(0).Item("ReceiptNo")
                    StrLclRet(0) = "-1"

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                End If
                Return StrLclRet

            ElseIf strmode = "V" Then '* Verify Mode
                objbl.ScrXmlCaption = ScrXmlCaption
                objbl.ScrXmlSchema = ScrXmlSchema
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                If StrLclRet(0) = "0" Then

                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                dss = New DataSet()
                dss1 = New DataSet()
                Dim strstatus As String
                strstatus = "N"

                ' Verify reads only the live record and skips the pending store; when no row comes
                ' back, P019 is appended.
                StrLclRet = objdal.FnsDEPselCertStatus(struniqueid, strbrid, strprid, straccid, strcertid)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dtctrl = ds.Tables("TBLCONTROLDEF").Copy
                    dtomc = ds.Tables("TBLOMTASK").Copy
                    dtout = ds.Tables("TBLCONTROL").Copy

                    dssel.Tables.Add(dtctrl)
                    dssel.Tables.Add(dtomc)
                    dssel.Tables.Add(dtout)

                End If
                If StrLclRet(0) = "-1" Then


                    dssel.DataSetName = "DETAIL"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "Y", "N", "N")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    Return StrLclRet
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strmode = "H" Then

                ' History mode looks the row up by HDU_PK_ID instead of the four key fields.
                StrLclRet = objdal.FnsDEPselCertStatus_H(struniqueid, strPKID)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    dtctrl = ds.Tables("TBLCONTROLDEF").Copy
                    dtomc = ds.Tables("TBLOMTASK").Copy
                    dtout = ds.Tables("TBLCONTROL").Copy

                    dssel.Tables.Add(dtctrl)
                    dssel.Tables.Add(dtomc)
                    dssel.Tables.Add(dtout)

                End If
                If StrLclRet(0) = "-1" Then
                    dssel.DataSetName = "DETAIL"
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "Y", "N", "N")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    Return StrLclRet
                End If

            End If
' Fallback: returns the posted screen with any messages, and whatever slot 0 holds from the last
' call made above.
l1:
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch ex As Exception
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Prepares an empty screen. It stamps the operating branch and business date from the
    ''' entitlements into TBLCONTROL and defaults the record's BrID to that branch, e.g. evBrId "01"
    ''' gives opbrid "01" and BrID "01". No database work is done, and a normal return always
    ''' carries "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrLclRet(2) As String
            Dim dsds As New DataSet
            dsds.DataSetName = "DETAIL"
            ' dsds is local, so the class field ds keeps whatever an earlier call left in it.
            objxml.FuncGetXMLString(strxml, colnEntVar, dsds, strerrmsg, ScrXmlSchema)

            dsds.Tables("TBLCONTROL").Rows(0).Item("opbrid") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsds.Tables("TBLCONTROL").Rows(0).Item("Busnsdate") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            dsds.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") = dsds.Tables("TBLCONTROL").Rows(0).Item("opbrid")

            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsds, strerrmsg)
            StrLclRet(0) = "-1"

            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Echoes the posted screen back with "-1", whatever the control and event; ctrlname and
    ''' Eventname don't change the result.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Try

            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, ScrXmlSchema)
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
    ''' Returns the list items for strpurpose as a plain XML string, not a status array;
    ''' FuncInitComp runs before each lookup.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)

        Try
            ' Code added here to return the List Item using the BLFunction
            ds = New DataSet()
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, ScrXmlSchema)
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
    ''' Adds a string column ItmName to table 0 and fills every row with ItmVal. The column must not
    ''' already exist there, since DataColumnCollection.Add raises on a duplicate name. An empty
    ''' ItmVal leaves the new column null in every row.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
                End If
            Next

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Deletes the record under its own transaction. blnTxnOpen records whether commit or rollback
    ''' has run, so Finally can roll back after an exception. Returns "-1" with P002, or "0" with
    ''' the DAL's message text.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False)

        Dim blnTxnOpen As Boolean
        Dim strTblArr(2) As String
        Dim StrLclRet(2) As String

        strTblArr(0) = "-1"
        StrLclRet(0) = "-1"

        Try
            ' The request is parsed straight into the dsom field, and dsom is what gets echoed
            ' back.
            objxml.FuncGetXMLString(XMLStr, colnEntVar, dsom, strerrmsg, ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            ' This key has three parts and no ReceiptID, e.g. "01|P2|A3", unlike the four-part key
            ' in the save and fetch methods.
            Dim strScrMnVal As String = dsom.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID") + "|"
            strScrMnVal = strScrMnVal + dsom.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID") + "|"
            strScrMnVal = strScrMnVal + dsom.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")

            strconn = objconfig.GetCnStr

            Dim Brid As Object = dsom.Tables("DEP_tDupCertDetl").Rows(0).Item("BrID")
            Dim prid As Object = dsom.Tables("DEP_tDupCertDetl").Rows(0).Item("PrdID")
            Dim accid As Object = dsom.Tables("DEP_tDupCertDetl").Rows(0).Item("AcctID")
            Dim certid As Object = dsom.Tables("DEP_tDupCertDetl").Rows(0).Item("ReceiptID")
            Dim strxml As String
            strxml = objtll.FnDSToXML(dsom)

            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
            blnTxnOpen = True
            Dim dsd As New DataSet
            Dim strstatus As String
            strstatus = "-1"
            Dim dsse As New DataSet
            ' The XML goes through a fresh DataSet so that TBLOMTASK can be dropped from what
            ' reaches the DAL while dsom keeps it for the reply.
            dsse = objtll.FnXMLToDS(strxml, "")
            dsse.Tables.Remove("TBLOMTASK")
            strxml = objtll.FnDSToXML(dsse)
            strTblArr = objdal.FnDelCertstatus(struniqueid, strMenuID, strxml, strmode, Brid, prid, accid, certid, strScrMnVal, strLang)

            If strTblArr(0) = "-1" Then ' Succesful deletion

                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                strTblArr(0) = "-1"
                strTblArr(1) = objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg)
            Else
                strerrmsg = strTblArr(1)
                strTblArr(1) = objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg)
            End If

            ' Commit or rollback follows the DAL's slot 0, and blnTxnOpen is cleared either way so
            ' Finally does not act again.
            If strTblArr(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
                blnTxnOpen = False
                StrLclRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
                blnTxnOpen = False
                StrLclRet(0) = "0"
            End If
            StrLclRet(1) = strTblArr(1)
            Return StrLclRet

        Catch ex As Exception
            Throw

        Finally
            ' True only between begin and the commit or rollback above, so this runs only when an
            ' exception interrupted them.
            If blnTxnOpen Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
    ''' <summary>
    ''' ScrXmlCaption supplies captions for validation messages and the P010 notice; ScrXmlSchema is
    ''' passed to every parse. Set both before calling any entry point.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one control-behaviour row into TBLOMTASK: CTLID, then ENABLE, VISIBLE, READONLY,
    ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL, each the given value or "" when omitted. Without
    ''' IsNewDataRow the last row is overwritten, so the table must already hold one. Example: 2
    ''' rows gives index 1; IsNewDataRow makes it 2 and adds a third row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try

            Dim intRowIndex As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then

                intRowIndex += 1

                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowIndex Then
                    Dim drnewrow As DataRow
                    drnewrow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drnewrow)
                End If

            End If

            dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("CTLID") = CtlID

            ' An omitted Char is Nothing, which VB treats as character code 0, so this comparison
            ' picks out omitted flags.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("CLEARCTL") = ""
            End If

            ' VB compares a Nothing string equal to "", so an empty FocusToCtlID is written as ""
            ' just like an omitted one.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowIndex).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the next sequence value for strPurpose, optionally per branch, from the first row's
    ''' Value column. When the sequence XML has no table or no row, the function ends without a
    ''' Return and yields Nothing.
    ''' </summary>
    Public Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsNxtValue As New DataSet
            Dim dsSeqDef As New DataSet
            Dim strGenID As String

            dsNxtValue = objtll.FnXMLToDS(objseq.GetNextValue(strUniqueID, strPurpose, strBrID), "")

            If dsNxtValue.Tables.Count > 0 AndAlso dsNxtValue.Tables(0).Rows.Count > 0 Then
                strGenID = dsNxtValue.Tables(0).Rows(0).Item("Value")
                Return strGenID

            End If

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Hands the posted value to the sequence. If it answers Changed other than "0", its Value
    ''' replaces the posted value; otherwise the posted value stands. A missing table or first row
    ''' raises.
    ''' </summary>
    Public Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim dsSeqDef As New DataSet
            Dim dsSetResult As New DataSet
            Dim strSetID As String

            dsSetResult = objtll.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsSetResult.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strSetID = dsSetResult.Tables(0).Rows(0).Item("Value")
            Else
                strSetID = strCurVal

            End If

            Return strSetID

        Catch
            Throw

        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Set ParentMnuId and ParentXML before FnSetToDB in NC, GC or MC to have the parent screen's
    ''' pending record written together with this one.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the key values from ds and the key from struniqueid, both left by an earlier call on
    ''' this instance, so it must follow a call such as FnFetchFrmDB. It passes BrID, PrdID and
    ''' AcctID to the DAL's viewdata.
    ''' </summary>
    Public Function VIEWDATA() As String
        Try
            strconn = objconfig.GetCnStr

            strbrid = ds.Tables(0).Rows(0).Item("BrID")
            Dim prid As String
            prid = ds.Tables(0).Rows(0).Item("PrdID")
            Dim accid As String
            accid = ds.Tables(0).Rows(0).Item("AcctID")
            Dim certid As String
            certid = ds.Tables(0).Rows(0).Item("ReceiptID")

            objdal.viewdata(struniqueid, strbrid, prid, accid)

        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
