' Runs a deposit instrument cancellation screen on the server. Each public entry point unpacks the
' screen XML into a DataSet (ds) and a collection of environment values (colnEntVar), branches on
' the operation tag "evOprtnTag", works through DAL_CertCancel, the draft store and the
' unauthorized-entry queue, and then packs the DataSet and any appended messages back into XML.
' The entry points share the class-level fields, so each call overwrites what the previous call
' left, and one instance should serve one request at a time. Write paths open a connection keyed
' by struniqueid, begin a RepeatableRead transaction, commit on "-1", roll back otherwise, and
' close the connection. Results are string arrays: element 0 is "-1" for success or "0" for a
' refusal, and element 1 is the response XML.
Imports THEMEPROCBSFRW
Imports THEMEPROCBS
Imports TTDataAccess


Namespace DEPOSITS_OM
Public Class OM_CertCancel
    ''' <summary>
    ''' Data access for the cancellation record: pre-save checks, insert, update, delete, history
    ''' select and record-status lookup.
    ''' </summary>
    Dim objdal As New THEMEPROCBS.DEPOSITS_DAL.DAL_CertCancel
    ''' <summary>
    ''' Converts between screen XML and the (colnEntVar, DataSet, message) triple, and appends coded
    ''' messages to strerrmsg.
    ''' </summary>
    Dim objxml As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    ''' <summary>
    ''' Reads and changes single values in colnEntVar by environment key, such as "evMnuId" or
    ''' "evOprtnTag".
    ''' </summary>
    Dim objQUAMELIXBSGEN As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    ''' <summary>
    ''' objtheysdll and objtll are separate instances of the same string helper. objtheysdll serves
    ''' the approve and list paths, and objtll serves resources and the XML and DataSet conversion
    ''' elsewhere.
    ''' </summary>
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Unauthorized-entry queue. It tells whether the screen needs a separate approval and stores,
    ''' fetches, updates, approves, rejects or deletes the pending change for a record key.
    ''' </summary>
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager. Every call names the connection by struniqueid, so the
    ''' create, begin, commit, rollback and close calls of one request must all pass the same id.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objtll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business-layer key validation used by the fetch modes. Its schema and caption are copied
    ''' from this class before each use.
    ''' </summary>
    Dim objbl As New BL_CertCancel
    ''' <summary>
    ''' Message buffer carried through a request. FuncAppendMessage adds to it, and FuncSetXMLString
    ''' embeds it in the response, so an earlier message survives unless a line replaces the whole
    ''' buffer.
    ''' </summary>
    Dim strerrmsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim strscreenxml As String

    Dim strconn As String
    Dim strunqid As String
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    Dim StrMsgParam As String
    ''' <summary>
    ''' Status pair that most helpers return. Element 0 is the status code and element 1 the XML or
    ''' message text. It is a field, so values persist between calls.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strRecptNo, strchanges, strcashname As String

    ''' <summary>
    ''' Connection key, built by joining menu id, user id and request date-time with no separator.
    ''' </summary>
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    ''' <summary>
    ''' strScrMnVal is the record key used by the draft store and the queue. For BrID "01", InvType
    ''' "FD" and ReceiptNo 55 it becomes "01|FD|55".
    ''' </summary>
    Dim strScrChangXML, strScrMnVal, strscreen, strKeyFld, strPKID, strTblName As String

    Dim strid As String
    Dim strMsgID As String
    Dim strlinkid, strprid, strproductid, strtxnflag, strLang As String
    Dim strparam(2) As String
    Dim strDatetime As String
    Dim strbrid As String
    Dim strPrdID As String
    Dim strAcctID As String

    Dim stropbrid As String
    ''' <summary>
    ''' Environment values parsed from the screen XML. The same collection is written back into
    ''' every response, so changes made through FnChngEntColValues reach the caller.
    ''' </summary>
    Private colnEntVar() As Microsoft.VisualBasic.Collection

    Dim colparam As Collection
    Dim colln As Collection
    Dim strOPRTN, strMnuID As String

    Dim dss As DataSet
    ''' <summary>
    ''' ds holds the current request's screen DataSet. The other DataSets are scratch space shared
    ''' by all methods.
    ''' </summary>
    Dim DsMst, objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft, ds, dscashname, dsHis, dssel, ds1, dssupd As New DataSet
    Dim dt, dt1 As New DataTable
    Dim strinvTyp As String
    Dim tranmode1, tranmode2 As Boolean
    Dim objBRVld As New BRValidation.ClsBRValidation
    Dim strrcpno, strchkno, strnochk As String

    ''' <summary>
    ''' Must be set before any entry point is called. It is passed to every XML parse and to objbl,
    ''' and in the approve path to objdal.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Forwarded to objbl before key validation and to no other component.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    '----------------------------------------------------FNSetToDB------------------------------------------
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        ' Saves the screen according to the operation tag. "NC"/"GC" commit a new cancellation,
        ' "R" rejects a pending one, "MC" saves a change, "NF"/"GF" store a draft, and "A"
        ' approves a queued change. Each write runs in one transaction.
        Try
            colparam = New Collection
            ' Fills colnEntVar, ds and strerrmsg from the incoming XML. Every later step reads
            ' these fields.
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strscreen = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            stropbrid = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strscreen & strCrtdBy & strDatetime
            strmode = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strLang = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            strconn = objconfig.GetCnStr
            ' The connection opens before the mode is examined. The Finally block closes it on
            ' every exit, including refusals that return early.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' HDU_PK_ID identifies an existing draft or queue entry. It is empty for a screen that
            ' has never been stored.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' strScrMnVal is built with + on the row values. ReceiptNo goes through CStr so that a
            ' numeric column joins as text and is not added.
            strScrMnVal = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID") + "|" + ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType") + "|" + CStr(ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo"))
            ' The flag is cleared here so that the Catch block rolls back only after a transaction
            ' has actually begun.
            strtxnflag = ""
            Dim dtVchAmt As New DataTable

            ' dsobj is a working copy. The approval columns added below go onto dsobj, while ds
            ' stays as submitted for the response and the queue snapshot.
            dsobj = ds.Copy

            strbrid = dsobj.Tables("DEP_tInstrCancDetl").Rows(0)("BrID")
            strPrdID = dsobj.Tables("TBLCONTROL").Rows(0)("PrdID")
            strAcctID = dsobj.Tables("TBLCONTROL").Rows(0)("AcctID")
            strrcpno = dsobj.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
            strchkno = dsobj.Tables("TBLCONTROL").Rows(0)("ChqNo")

            If strmode = "NC" Or strmode = "GC" Then

                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                Dim strMainTag As String = "<MAINTAG>" & strXml & "</MAINTAG>"
                StrLclRet(0) = "-1"
                ' The sense of this check is inverted: a result of "-1" from FnChkcanchk is a
                ' refusal (V340), and "0" lets the save continue.
                StrLclRet = objdal.FnChkcanchk(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), strbrid, strPrdID, strrcpno, strchkno)

                If (StrLclRet(0) = "-1") Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V340", "VALIDATION", objtll.FNReadResource("V340", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    FnSetToDB = StrLclRet
                    Exit Function
                ElseIf StrLclRet(0) = "0" Then
                    StrLclRet(0) = "0"
                    StrLclRet(1) = StrLclRet(1)
                End If

                ' Receipt validation uses the usual sense: "0" refuses with V407, and "-1"
                ' continues.
                StrLclRet = objdal.FnChkrcpvald(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), strbrid, strAcctID, strrcpno, strchkno)

                If StrLclRet(0) = "0" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V407", "VALIDATION", objtll.FNReadResource("V407", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    FnSetToDB = StrLclRet
                    Exit Function
                ElseIf StrLclRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = StrLclRet(1)
                End If

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    FnSetToDB = StrLclRet
                    Exit Function
                End If

                strconn = objconfig.GetCnStr

                ' The transaction begins only after both checks pass, so the refusals above never
                ' need a rollback.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strtxnflag = "Y"
                ' FnChkApprv returns "0" when the screen needs no separate approval. In that case
                ' the record is inserted as approved by "Auto". A result of "-1" inserts it
                ' unapproved and queues it. Any other result keeps its message and rolls back.
                StrLclRet = objuna.FnChkApprv(struniqueid, strscreen)

                If StrLclRet(0) = "0" Then
                    Dim appryn As String = "Y"
                    ' Each FnAssignToDS call adds a new column to the first table of dsobj. The
                    ' same name cannot be added twice to one DataSet.
                    FnAssignToDS(dsobj, "LstApprvdBy", "Auto")
                    FnAssignToDS(dsobj, "LstApprvdDt", strCrtdDt)
                    FnAssignToDS(dsobj, "Approve", "Y")
                    FnAssignToDS(dsobj, "Reject", "N")
                    FnAssignToDS(dsobj, "SendToEdit", "N")

                    FnAssignToDS(dsobj, "CrtdDt", strCrtdDt)
                    FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)
                    ' The whole augmented dsobj is serialized and inserted with appryn "Y". The
                    ' DAL's returned text replaces strerrmsg.
                    StrLclRet = objdal.FnsDEPINSCertCancel(struniqueid, strbrid, strPrdID, strAcctID, objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg), appryn, allowoverride)
                    strerrmsg = StrLclRet(1)
                Else
                    Dim appryn As String = "N"
                    FnAssignToDS(dsobj, "LstApprvdBy", "")
                    FnAssignToDS(dsobj, "LstApprvdDt", "")
                    FnAssignToDS(dsobj, "Approve", "N")
                    FnAssignToDS(dsobj, "Reject", "N")
                    FnAssignToDS(dsobj, "SendToEdit", "Y")
                    FnAssignToDS(dsobj, "CrtdDt", strCrtdDt)
                    FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnsDEPINSCertCancel(struniqueid, strbrid, strPrdID, strAcctID, objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg), appryn, allowoverride)
                        ' The queue receives a snapshot of ds, which lacks the approval columns.
                        ' The approve path later rebuilds the record from this snapshot.
                        strScrChangXML = objtll.FnDSToXML(ds)
                        If StrLclRet(0) = "-1" Then
                            ' The entry is queued only after the insert succeeded, and the queue
                            ' result becomes the status that decides the commit.
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, strbrid, "", strCrtdBy, strCrtdDt, strScrChangXML)
                        End If
                    Else
                        ' This branch handles a FnChkApprv result other than "0" or "-1". Its text
                        ' becomes the message, and the status is not "-1", so the transaction is
                        ' rolled back.
                        strerrmsg = StrLclRet(1)
                    End If
                End If

                ' In mode "GC" the draft the screen was loaded from is removed. The result of that
                ' call is not consulted, and the commit below depends only on StrLclRet.
                If strmode = "GC" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                objtxn.FuncCloseConnection(struniqueid)

                ' The caller gets P006 and "-1" when the transaction was committed, and Err001
                ' with the failing code when it was rolled back.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objtll.FNReadResource("P006", strLang, "MSG"), "")
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objtll.FNReadResource("Err001", strLang, "MSG"), "")
                End If
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                FnSetToDB = StrLclRet
                Exit Function
            ElseIf strmode = "R" Then

                strconn = objconfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strtxnflag = "Y"
                ' FuncupdCertCancel runs only when FnReject succeeds, so a failure from either
                ' call reaches the commit check.
                StrLclRet = objuna.FnReject(struniqueid, strscreen, strScrMnVal, stropbrid)
                ' Reject flags passed to FuncupdCertCancel: appryn "R" and rejyn "Y".
                Dim appryn As String = "R"
                Dim rejyn As String = "Y"

                If StrLclRet(0) = "-1" Then
                    StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, appryn, rejyn)
                End If

                If StrLclRet(0) = "-1" Then

                    ' A successful rejection is reported as P004. The connection closes at the
                    ' shared close after the mode branches and again in Finally.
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

            ElseIf strmode = "MC" Or strmode = "GC" Then

                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' These locals shadow the fields of the same names, so the fields keep the values
                ' read at the top of the method.
                Dim strAcctID, strnochk, strinvTyp As String
                StrLclRet(0) = "-1"

                ' Reads BrID and InvType from the first table by position, which assumes the first
                ' table in ds carries these columns.
                strbrid = ds.Tables(0).Rows(0)("BrID")
                strinvTyp = ds.Tables(0).Rows(0)("InvType")
                strAcctID = ds.Tables("TBLCONTROL").Rows(0)("AcctId")

                strRecptNo = ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
                strnochk = ds.Tables("TBLCONTROL").Rows(0)("ChqNo")


                ' A precheck runs before the transaction. A result of "0" returns the DAL's text
                ' as the message.
                StrLclRet = objdal.FuncupdateCancel(struniqueid, strbrid, strAcctID, strRecptNo, strnochk)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "0"
                    FnSetToDB = StrLclRet
                    Exit Function

                End If

                strconn = objconfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strtxnflag = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strscreen)

                If StrLclRet(0) = "0" Then
                    ' The lowercase "y" flags go to the DAL exactly as written, unlike the
                    ' uppercase "Y" in the queued branch.
                    Dim appryn As String = "y"
                    Dim rejyn As String = "y"
                    StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, appryn, rejyn)
                Else
                    ' The screen XML is captured before the queue lookup so that it can be stored
                    ' as the pending change.
                    strscreenxml = objtll.FnDSToXML(ds)
                    ' When FnFetchFrmUnAuth answers "0", the record is updated and a new queue
                    ' entry is inserted. Any other answer replaces the XML of the existing entry
                    ' for this key.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strscreen, strScrMnVal, stropbrid)
                    If StrRet(0) = "0" Then
                        Dim appryn As String = "Y"
                        Dim rejyn As String = "Y"
                        StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, appryn, rejyn)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, strbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                        End If
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strscreen, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If
                End If

                ' P001 is returned on success and Err001 on failure. The same status then decides
                ' between commit and rollback.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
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

                objtxn.FuncCloseConnection(struniqueid)

                FnSetToDB = StrLclRet
                Exit Function


            ElseIf strmode = "NF" Or strmode = "GF" Then
                strconn = objconfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strtxnflag = "Y"
                strscreenxml = objtll.FnDSToXML(ds)

                ' An empty primary key creates a new draft under strScrMnVal. A non-empty key, as
                ' restored by the "G" fetch, overwrites that draft.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strscreen, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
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
                objtxn.FuncCloseConnection(struniqueid)
                FnSetToDB = StrLclRet
                Exit Function

            ElseIf strmode = "A" Then
                strconn = objconfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strtxnflag = "Y"

                ' ds1 starts as a copy of the submitted screen. If approval does not proceed, the
                ' response is built from this copy.
                ds1 = ds.Copy

                ' FnApprove returns a status. "1" means a pending entry was found and must be
                ' applied. "2" to "5" are refusals: they select a message, answer "0" and roll back.
                StrLclRet = objuna.FnApprove(struniqueid, strscreen, strScrMnVal, stropbrid, strCrtdBy, strCrtdDt)


                If StrLclRet(0) = "1" Then
                    ' The first cell of the approval result holds the queued screen XML, which is
                    ' parsed into ds1 and becomes ds. The remaining columns are queue metadata.
                    dssupd = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objtheysdll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                    ds = ds1.Copy
                    Dim dsnew As DataSet
                    Dim I As Integer
                    dsnew = New DataSet
                    ' The rebuilt detail table is a copy taken from the queued screen, so the
                    ' approval applies the data that was queued and not the data now on screen.
                    dtVchAmt = ds.Tables("DEP_tInstrCancDetl").Copy
                    dsnew.Tables.Add(dtVchAmt)

                    ' The loop starts at column 1 to skip the XML column, and adds each metadata
                    ' value as a string column on the detail row. With only one column it adds
                    ' nothing.
                    For I = 1 To dssupd.Tables(0).Columns.Count() - 1
                        FnAssignToDS(dsnew, dssupd.Tables(0).Columns(I).ToString, dssupd.Tables(0).Rows(0)(I))
                    Next
                    ' dt1 is a class field. It is an empty table unless an earlier "H" fetch on
                    ' this instance set it to a copy of TBLOMTASK.
                    dsnew.Tables.Add(dt1.Copy)
                    ' The queued cancel cheque number (TBLCONTROL.ChqNo) goes with it.
                    dsnew.Tables.Add(ds.Tables("TBLCONTROL").Copy)

                    ' "DETAIL" is the DataSet name also used by FnInitPage and the "H" fetch for
                    ' screen data.
                    dsnew.DataSetName = "DETAIL"

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim StrClNoappryn As String = "N"
                    Dim strRejyn As String = "Y"
                    ' Approval updates the record with appryn "N" and rejyn "Y".
                    StrLclRet = objdal.FuncupdCertCancel(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg), allowoverride, StrClNoappryn, strRejyn)

                    If StrLclRet(0) = "-1" Then
                        ' The queue entry is deleted only after the update succeeds. The delete's
                        ' own result is not checked.
                        objuna.FnDeleteUnAuth(struniqueid, strscreen, strScrMnVal, stropbrid)
                    End If
                    If StrLclRet(0) = "-1" Then

                        strMsgID = "P003"
                    Else
                        ' Err014 reports a failed update on an otherwise valid approval. StrLclRet
                        ' stays non-"-1", so the transaction rolls back.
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

                ' One message is appended per outcome, using the code chosen above. The category
                ' is "Process" even for Err014.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                ' The response carries ds1: the queued data when an entry was applied, and
                ' otherwise the submitted copy.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds1, strerrmsg)

            End If
            ' The "R" and "A" paths close here. The other modes have already returned.
            objtxn.FuncCloseConnection(struniqueid)

            FnSetToDB = StrLclRet

        Catch ex As Exception
            ' The rollback runs only if a transaction began. Throw rethrows the original exception
            ' with its stack trace intact.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            Throw
        Finally
            ' Finally also runs after each Exit Function, so the connection is closed on every
            ' path.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        ' Loads data for the screen according to the operation tag, without a transaction. "M" and
        ' "V" return the stored cancellation, "N" validates a new key, "G" loads a draft, "U"
        ' loads a queued change, and "H" loads the stored record by primary key.
        Try
            colparam = New Collection
            Dim StrRet(2) As String
            Dim ds1 As New DataSet
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr
            strscreen = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strLang = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")

            strDatetime = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            struniqueid = strscreen & strCrtdBy & strDatetime

            strmode = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            stropbrid = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Initialises the queue component before any fetch mode uses it.
            objuna.FuncInitComp()


            strbrid = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID")
            strinvTyp = ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType")
            strRecptNo = ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
            strScrMnVal = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID") + "|" + ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType") + "|" + CStr(ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo"))

            ' The key validation's result XML carries the stored cancellation. Its cheque number,
            ' reason and remarks are merged into the submitted screen.
            If strmode = "M" Then

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                Dim dt As New DataTable

                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption

                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                If StrLclRet(0) = "-1" Then
                    ds1 = objtll.FnXMLToDS(StrLclRet(1), "")

                    ' The name "TblControl" still finds "TBLCONTROL", because DataSet table lookup
                    ' ignores case when only one table matches.
                    ds.Tables("TblControl").Rows(0)("ChqNo") = ds1.Tables(0).Rows(0)("CancelChkNo")
                    ds.Tables("DEP_tInstrCancDetl").Rows(0)("Reason") = ds1.Tables(0).Rows(0)("Reason")
                    ds.Tables("DEP_tInstrCancDetl").Rows(0)("Remarks") = ds1.Tables(0).Rows(0)("Remarks")

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                Else
                    ' On a refusal, the business layer's own result is returned unchanged, and the
                    ' submitted screen is not re-serialized.
                    objtxn.FuncCloseConnection(struniqueid)
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                End If

            ElseIf strmode = "V" Then

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                Dim dt As New DataTable

                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption

                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                If StrLclRet(0) = "-1" Then
                    ds1 = objtll.FnXMLToDS(StrLclRet(1), "")

                    ds.Tables("TblControl").Rows(0)("ChqNo") = ds1.Tables(0).Rows(0)("CancelChkNo")
                    ds.Tables("DEP_tInstrCancDetl").Rows(0)("Reason") = ds1.Tables(0).Rows(0)("Reason")
                    ds.Tables("DEP_tInstrCancDetl").Rows(0)("Remarks") = ds1.Tables(0).Rows(0)("Remarks")

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                Else
                    objtxn.FuncCloseConnection(struniqueid)
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                End If
            ElseIf strmode = "N" Then

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption

                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                objtxn.FuncCloseConnection(struniqueid)
                FnFetchFrmDB = StrLclRet
                Exit Function
            ElseIf strmode = "G" Then
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)

                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")

                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    ' The primary key is written back into the draft, so a later "NF"/"GF" save
                    ' updates this draft instead of inserting another.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsdraft, strerrmsg)
                    objtxn.FuncCloseConnection(struniqueid)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                Else
                    ' When no draft row exists, the submitted screen is echoed, and element 0
                    ' stays whatever FnGetDraft returned.
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If

            ElseIf strmode = "U" Then

                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                ' The queued entry's screen XML is in the first cell. With no rows, Rows(0)
                ' raises, and the Catch rethrows.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)

                dss = objtll.FnXMLToDS(StrLclRet(1), "")

                dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stropbrid, "N", "N")

                ' The record status is looked up with the keys of the queued screen, not the
                ' submitted ones.
                StrRet = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("DEP_tInstrCancDetl").Rows(0)("BrID"), dsnew.Tables("DEP_tInstrCancDetl").Rows(0)("InvType"), dsnew.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo"))

                If StrRet(0) = "-1" Then
                    ds1 = objtll.FnXMLToDS(StrRet(1), "")
                    ' The status row's SendToEdit, LstModBy and LstModDt are written into
                    ' environment values that go back with the response.
                    objQUAMELIXBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", ds1.Tables(0).Rows(0)("SendToEdit"))
                    objQUAMELIXBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", ds1.Tables(0).Rows(0)("LstModBy"))
                    objQUAMELIXBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", ds1.Tables(0).Rows(0)("LstModDt"))
                End If

                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                objtxn.FuncCloseConnection(struniqueid)
                FnFetchFrmDB = StrLclRet
                Exit Function

            ElseIf strmode = "H" Then
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                Dim dt As New DataTable
                dsobj = New DataSet
                Dim colnEntVarText As New Collection
                StrLclRet = objdal.FuncSelCerCancel_H(struniqueid, strPKID)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                    ' The result table is renamed and the DataSet named "DETAIL" so that the
                    ' response has the same shape as a normal screen.
                    dssel.Tables(0).TableName = "DEP_tInstrCancDetl"
                    dssel.DataSetName = "DETAIL"
                    dt = ds.Tables("TBLCONTROLDEF").Copy
                    ' dt1 here is the class field, not a local, so this copy stays on the instance
                    ' for later calls. The approve path adds dt1 to its dataset.
                    dt1 = ds.Tables("TBLOMTASK").Copy
                    dssel.Tables.Add(dt)
                    dssel.Tables.Add(dt1)
                Else
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If
                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stropbrid, "Y", "N")

                ' Unlike mode "U", this mode uses the submitted screen's keys for the status
                ' lookup.
                StrRet = objdal.FnFetchRecStatus(struniqueid, strbrid, strinvTyp, strRecptNo)

                If StrRet(0) = "-1" Then
                    ds1 = objtll.FnXMLToDS(StrRet(1), "")
                    objQUAMELIXBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", ds1.Tables(0).Rows(0)("SendToEdit"))
                    objQUAMELIXBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", ds1.Tables(0).Rows(0)("LstModBy"))
                    objQUAMELIXBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", ds1.Tables(0).Rows(0)("LstModDt"))
                End If

                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                FnFetchFrmDB = StrLclRet
                Exit Function
            End If


        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen without database access. It stamps the operator's branch from
    ''' "evBrId" into TBLCONTROL.opbrid and into the detail row's BrID, then returns success.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()

        Try
            Dim dstemp As New DataSet
            Dim StrRet(2) As String
            dstemp.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strxml, colnEntVar, dstemp, strerrmsg, _ScrXmlSchema)

            dstemp.Tables("TBLCONTROL").Rows(0)("opbrid") = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dstemp.Tables("DEP_tInstrCancDetl").Rows(0)("BrID") = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")


            StrRet(0) = "-1"
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, dstemp, strerrmsg)
            FnInitPage = StrRet
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Echoes the screen back with status "-1" whatever control or event is named.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As String = "false") As Object
        Try
            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            StrRet(0) = "-1"
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String) As Object
        Try
            ' A fresh DataSet is used so that the parse does not merge into tables left in ds by
            ' an earlier call.
            ds = New DataSet
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strscreen = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            struniqueid = strscreen & strCrtdBy & strDatetime
            objsys.FuncInitComp()
            ds = objsys.FnRtnListItem(struniqueid, strpurpose, Nothing, Nothing)
            ' Returns the list as XML text rather than the status array the other entry points
            ' use.
            Return objtheysdll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the cancellation in one transaction. The key parts, the composite key, a full XML
    ''' snapshot, the mode and the menu id all go to FnDelCertCancel. P002 is reported on success,
    ''' and otherwise the DAL's text is returned.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As String = "false") As Object
        Try
            objxml.FuncGetXMLString(strXML, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr
            Dim strDelXml As String
            Dim strDelFlag As String = "Y"
            strscreen = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strLang = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            strDatetime = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            struniqueid = strscreen & strCrtdBy & strDatetime
            strmode = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            stropbrid = objQUAMELIXBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            objuna.FuncInitComp()
            strbrid = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID")
            strinvTyp = ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType")
            strRecptNo = ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo")
            strconn = objconfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            strScrMnVal = ds.Tables("DEP_tInstrCancDetl").Rows(0)("BrID") + "|" + ds.Tables("DEP_tInstrCancDetl").Rows(0)("InvType") + "|" + CStr(ds.Tables("DEP_tInstrCancDetl").Rows(0)("ReceiptNo"))
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            strtxnflag = "Y"
            strDelXml = objtll.FnDSToXML(ds)
            StrLclRet = objdal.FnDelCertCancel(struniqueid, strbrid, strinvTyp, strRecptNo, strScrMnVal, strDelXml, strmode, strscreen)
            ' The commit runs only after the response XML is built. A failure in either step
            ' leaves the transaction open for the Catch block's rollback.
            If StrLclRet(0) = "-1" Then
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                StrLclRet(0) = "-1"
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                objtxn.FuncCommitTransaction(struniqueid)
                FnDeleteFrmDB = StrLclRet
            Else
                strerrmsg = StrLclRet(1)
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                objtxn.FuncRollbackTransaction(struniqueid)
                FnDeleteFrmDB = StrLclRet
            End If
        Catch
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function


    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0. It raises if the column
    ''' already exists, if the table has no rows, or if the value is Nothing or a DBNull cell that
    ''' cannot convert to String.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes one task row into TBLOMTASK: the target control, the enable, visible, read-only,
    ''' row-hide and clear flags, and a focus control. Any flag left out is written as "".
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
        Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
        Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try

            Dim idx As Integer
            ' Without IsNewDataRow, the last existing row is overwritten. With it, a row is
            ' appended. With 2 rows, idx is 1; with a new row, idx becomes 2 and a third row is
            ' added.
            idx = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                idx = idx + 1
                ' This test always holds once idx has been incremented, so every new-row request
                ' appends exactly one row. On an empty table without IsNewDataRow, idx is -1 and
                ' Rows(-1) raises.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= idx Then
                    Dim iRow As DataRow
                    iRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(iRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(idx).Item("CTLID") = CtlID

            ' A Char parameter's Nothing is the zero character, so only an explicitly passed flag
            ' is stored. The omitted case writes an empty string.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("VISIBLE") = ""
            End If


            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("CLEARCTL") = ""
            End If

            ' For a string, an empty value also compares equal to Nothing, so "" and an omitted
            ' focus control both write "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(idx).Item("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw

        End Try
    End Function
End Class
End Namespace
