' Serves one screen that links grid rows keyed by AuthID to a deposit account identified by BrID,
' PrdID and AcctID. Its data moves as XML between the screen, the validation layer objbl, the data
' layer objdal, the address store objadd, a draft store and the unauthorised queue objuna.
' Request-handling methods parse the request into colnEntVar and ds, build struniqueid from user,
' menu and date-time, open a connection under that key and branch on the operation tag. FnSetToDB
' and FnDeleteFrmDB write inside one read-committed transaction that commits only when slot 0 is
' "-1", while the fetch, init and event methods read and shape the screen.
Imports System
Imports System.Data
Imports DAL_DEPOSITS
Imports BL_DEPOSITS
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DEPOSITS_BL

Namespace DEPOSITS_OM
''' <summary>
''' State lives in fields, and colnEntVar and struniqueid are reset at the start of every
''' request-handling method. Only ScrXmlSchema, ScrXmlCaption and the three parent properties carry
''' values the caller sets between calls.
''' </summary>
Public Class OM_AuthoriseDetails
    ''' <summary>
    ''' Data layer for the link and its grid. Every call takes struniqueid, the key under which
    ''' objtxn opened this request's connection.
    ''' </summary>
    Dim objdal As New DEPOSITS_DAL.DAL_AuthoriseDetails
    ''' <summary>
    ''' Turns request XML into colnEntVar plus a dataset (FuncGetXMLString), rebuilds response XML
    ''' from them (FuncSetXMLString) and appends coded messages to strerrmsg.
    ''' </summary>
    Dim objxml As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Supplies list items (FnRtnListItem) and updates the record-status entries in colnEntVar
    ''' (FnReturnRecStatusEnt).
    ''' </summary>
    Dim objsys As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    ''' <summary>
    ''' Reads named entity values such as evMnuId and evOprtnTag out of colnEntVar, and replaces
    ''' them through FnChngEntColValues.
    ''' </summary>
    Dim objTHEMEPROCBSGEN As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    ''' <summary>
    ''' objtheysdll and objtll are two separate helpers of the same type. Both convert between XML
    ''' and DataSet, and objtll also reads message texts by code and language.
    ''' </summary>
    Dim objtheysdll As New TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store: insert, update, read and delete of saved screen XML, keyed by HDU_PK_ID or by
    ''' menu and strScrMnVal.
    ''' </summary>
    Dim objdraft As New TTDraft.DAL_Draft
    ''' <summary>
    ''' Unauthorised-change queue keyed by menu ID, strScrMnVal and operating branch. Its FnChkApprv
    ''' result decides between writing a change as approved ("0") and queuing it.
    ''' </summary>
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objbl As New BL_Authorisedetails
    ''' <summary>
    ''' Connection and transaction registry. Create, begin, commit, roll back and close all take the
    ''' same struniqueid key.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objtll As New TTDeveloper.StrManip
    Dim objconfig As New CBS_Config.CBS_Config
    ''' <summary>
    ''' Address store. Addresses are written and read per AuthID under purpose "AUTH".
    ''' </summary>
    Dim objadd As New DAL_Address
    Dim strprdid, strerrmsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim HDNAdds, strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' VB array bounds are inclusive, so these (2) arrays have three slots. The code uses slot 0
    ''' for the status and slot 1 for XML or a message.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft, strstatus As String
    Dim StrLclRet(2) As String
    Dim strchanges, strcashname As String
    ''' <summary>
    ''' struniqueid is user ID, menu ID and request date-time joined with no separator.
    ''' strScrChangXML is the screen stored in the queue on a pending insert.
    ''' </summary>
    Dim struniqueid, strmode, strCrtdBy, strCrtdDt, strScrChangXML As String
    ''' <summary>
    ''' strScrMnVal is "BrID|PrdID|AcctID", e.g. "01|10|5001". It is the record key given to the
    ''' queue, the draft insert and the delete.
    ''' </summary>
    Dim strScrMnVal, strLang, strscreen, strKeyFld, strPKID, strTblName, strid As String
    Dim strMsgID As String
    Dim strlinkid, strprid, strproductid As String
    ''' <summary>
    ''' Entity values of the request (evMnuId, evUsrId, evDateTime, evOprtnTag, evBrId and others),
    ''' filled by FuncGetXMLString and sent back inside every response XML.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim strtxnflag As String
    Dim straddxml, stradd As String
    Dim strActionTag As String
    Dim colparam As Collection
    Dim colmaster, colln As Collection
    Dim Strgrid, straddr, straddress As String
    Dim strXmladd As String
    Dim straccid, strsubid, strbrid As String
    Dim intj As Integer
    Dim strGrdDtls As String
    Dim StrMsgParam As String
    Dim strMenuID As String
    Dim StrAuthID As String
    Dim stroprbrid As String
    Dim Ret(2) As String
    ''' <summary>
    ''' Holds BrName, PrdDesc and ApplntLName for the key, copied into the description fields DBrID,
    ''' DPrdID and DAcctID.
    ''' </summary>
    Dim dsdesc As New DataSet
    Dim objAddrDCol As DataColumn

    Dim dss As DataSet
    Dim DsMst, objds, dsnew As New DataSet
    Dim dsobj As DataSet
    ''' <summary>
    ''' ds holds the parsed request screen. FnSetToDB in mode A and FnFetchFrmDB in mode G replace
    ''' it with a stored screen.
    ''' </summary>
    Dim objds1, dsapp, dsby, dsdraft, ds, dscashname, dsHis As New DataSet
    ''' <summary>
    ''' dssel receives grid rows selected from the link, renamed ITEMDET before they go back into
    ''' the grid XML.
    ''' </summary>
    Dim dssel, ds1 As New DataSet
    Dim dssupd As DataSet
    ''' <summary>
    ''' dsadd is the grid parsed with AuthAddress kept. Its row i and dsGrdDtls row i describe the
    ''' same grid row because both come from the same grid XML.
    ''' </summary>
    Dim dsgur, dsadd As New DataSet
    Dim drflds As DataRow
    ''' <summary>
    ''' dsom is the copy of ds sent to objdal, with grid addresses stripped and approval columns
    ''' added. ds is what goes back to the screen.
    ''' </summary>
    Dim dsgrid, dsAuth, dsom As New DataSet
    ''' <summary>
    ''' dsGrdDtls is the grid stamped for the data layer.
    ''' </summary>
    Dim dsGrdDtls As New DataSet
    ''' <summary>
    ''' dsGrdTp is the same grid kept for the response and the queue. dstmp is dsGrdDtls without its
    ''' AuthAddress column.
    ''' </summary>
    Dim dsGrdTp, dstmp As New DataSet
    Dim dsAddrs As DataSet
    Dim dsaddss As New DataSet
    ''' <summary>
    ''' Loop counters shared by several methods; FnMarkAddrsU also drives its loops with them.
    ''' </summary>
    Dim inti, i As Integer
    Dim strguardid As String
    Dim intAuthper As Integer
    Dim strDatetime As String
    ''' <summary>
    ''' Result of FnChkApprv for the menu; slot 0 chooses between the approved write and the queued
    ''' write.
    ''' </summary>
    Dim strchkapp(2) As String
    ''' <summary>
    ''' Writes the screen according to evOprtnTag. NC, GC and MC validate and then insert or update
    ''' the link, either approved at once or queued through objuna. NF and GF save a draft, R
    ''' rejects the queued change and A approves it. Each writing branch begins its own transaction
    ''' and commits only when slot 0 is "-1"; an exception rolls it back if one was begun and is
    ''' rethrown. blnAllowOverride is passed unchanged to the data layer.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            colparam = New Collection
            ' Cleared so the Catch rolls back only after a branch has set it to "Y" when beginning
            ' its transaction.
            strtxnflag = ""
            dsby = New DataSet
            Dim dsGrdDeletedRows As New DataSet
            Dim strAuthbrid As String
            ' Fills colnEntVar, ds and strerrmsg from the request, using the schema set through
            ' ScrXmlSchema.
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            ' With user "U1", menu "M2" and date-time "T3" the key is "U1M2T3". Every call to
            ' objtxn and to the data helpers below takes this key.
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr

            ' The connection opened here is closed by the Finally on every exit, including the
            ' early validation return.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' HDU_PK_ID is the draft key. GC deletes that draft after a successful save, and NF/GF
            ' insert a new draft when it is empty or update that draft otherwise.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The first table's first row must carry AcctID, PrdID and BrID, because the key and
            ' strScrMnVal are built from them.
            straccid = ds.Tables(0).Rows(0)("AcctID")
            strprdid = ds.Tables(0).Rows(0)("PrdID")
            strbrid = ds.Tables(0).Rows(0)("BrID")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' The operating branch from evBrId goes into oprtnbr so that the returned screen
            ' carries it.
            ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
            ' AuthBrID of the detail row is the branch FuncGenGuarID uses when it creates AuthIDs
            ' on the insert path.
            strAuthbrid = ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthBrID")
            ' For example, BrID "01", PrdID "10" and AcctID "5001" give "01|10|5001".
            strScrMnVal = ds.Tables(0).Rows(0)("BrID") + "|" + ds.Tables(0).Rows(0)("PrdID") + "|" + ds.Tables(0).Rows(0)("AcctID")

            strXml = objtll.FnDSToXML(ds)
            ' Copied after parsing, so that stamping dsom and stripping its addresses later leaves
            ' ds untouched.
            dsom = ds.Copy
            If strmode = "NC" Or strmode = "GC" Or strmode = "MC" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' FnRecordValidation routes the save. "0" returns its messages, "-1" takes the
                ' insert path (FuncInsAuthDet), and "1" takes the update path (FuncUpdAuthtDet).
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    ' Returns before any transaction exists; the Finally still closes the
                    ' connection.
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' strchkapp(0) = "0" writes the link as approved at once and stores its
                    ' addresses directly. Any other value marks it SendToEdit and puts the screen
                    ' into the queue.
                    strchkapp = objuna.FnChkApprv(struniqueid, strMenuID)
                    ' From here on an exception rolls back, because strtxnflag is "Y".
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"

                    Strgrid = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If strchkapp(0) = "0" Then
                        ' dsadd comes from the grid of ds and keeps AuthAddress. It drives the
                        ' row-by-row address writes after the link write.
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        dsGrdTp = dsGrdDtls.Copy()
                        ' Each FnAssignToDS adds a new string column to dsom's first table and
                        ' fills every row. A column that already exists there makes Columns.Add
                        ' throw.
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "Reject", "N")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsom, "CrtdDt", strDatetime)
                        FnAssignToDS(dsom, "LstApprvdDt", strDatetime)
                        ' LstApprvdBy "AUTO" and both approval dates mark the record as approved
                        ' without a second user.
                        FnAssignToDS(dsom, "LstApprvdBy", "AUTO")

                        ' The same stamps go on every grid row, so each row is written as approved
                        ' too.
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "Reject", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "CrtdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdBy", "AUTO")
                        For inti = 0 To dsGrdDtls.Tables(0).Rows.Count - 1
                            ' Rows marked IfExists "N" are new and get an AuthID generated for
                            ' AUTH at strAuthbrid. Rows marked "Y" keep the AuthID the user
                            ' entered.
                            If dsGrdDtls.Tables(0).Rows(inti)("IfExists") = "N" Then
                                dsGrdDtls.Tables(0).Rows(inti)("AuthID") = objdal.FuncGenGuarID(struniqueid, "AUTH", strAuthbrid)

                                StrAuthID = dsGrdDtls.Tables(0).Rows(inti)("AuthID")
                                ' Each generated ID is reported as a PROCESS message: the AuthID
                                ' caption from the schema captions, then "| is : " and the ID, so
                                ' an ID of 7 ends in "| is : 7".
                                StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "DEP_tAuthoriseDetl", "AuthID")
                                StrMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & StrAuthID)
                                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")

                            End If
                        Next
                        Dim dsoldadd As New DataSet
                        ' dstmp drops AuthAddress so the link write carries no addresses. They are
                        ' written through objadd only after the link write succeeds.
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        ' ds keeps the full grid, with generated IDs and addresses, so the
                        ' response shows the new IDs.
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                        Dim strIsTxn As String = "Y"

                        ' FuncSetXMLString rebuilds request-style XML from colnEntVar and the
                        ' stamped dsom. strIsTxn "Y" here and Strdeltdel "N" on the queued path
                        ' are passed through as the third argument.
                        StrLclRet = objdal.FuncInsAuthDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), strIsTxn, blnAllowOverride)

                        ' strerrmsg, which went into the XML given to FuncInsAuthDet, is replaced
                        ' by the message it returns.
                        strerrmsg = StrLclRet(1)

                        If StrLclRet(0) = "-1" Then

                            ' After a successful insert, each grid row with a non-empty
                            ' AuthAddress gets its addresses written under purpose AUTH, with its
                            ' AuthID and SubID 1. The AuthID comes from dsGrdDtls so generated IDs
                            ' are used. The address result lands in StrRet and leaves StrLclRet,
                            ' which decides the commit, unchanged.
                            If dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") <> "" Then
                                For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                    If dsadd.Tables(0).Rows(inti)("AuthAddress") <> "" Then

                                        Dim dsadd1 As New DataSet
                                        ' FnAssignAddsToDS fills the fresh dsadd1 with one address
                                        ' table, stamped according to strmode.
                                        FnAssignAddsToDS(dsadd1, "AUTH", dsGrdDtls.Tables(0).Rows(inti)("AuthID"), 1, dsadd.Tables(0).Rows(inti)("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                        StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsadd1), "N", "")


                                    End If
                                Next
                            End If
                        End If
                    Else
                        ' Queued insert: the link is written with Approve "N" and SendToEdit "Y",
                        ' and the screen goes into the queue.
                        Dim Strdeltdel As String = "N"
                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")
                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        dsGrdTp = dsGrdDtls.Copy()
                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "Reject", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsom, "CrtdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "Reject", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "CrtdDt", strDatetime)
                        For inti = 0 To dsGrdDtls.Tables(0).Rows.Count - 1
                            If dsGrdDtls.Tables(0).Rows(inti)("IfExists") = "N" Then

                                dsGrdDtls.Tables(0).Rows(inti)("AuthID") = objdal.FuncGenGuarID(struniqueid, "AUTH", strAuthbrid)

                                ' The generated ID is copied into dsGrdTp at the same index, so
                                ' the queued screen carries the IDs already assigned.
                                dsGrdTp.Tables(0).Rows(inti)("AuthID") = dsGrdDtls.Tables(0).Rows(inti)("AuthID")
                                StrAuthID = dsGrdDtls.Tables(0).Rows(inti)("AuthID")
                                StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "DEP_tAuthoriseDetl", "AuthID")
                                StrMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & StrAuthID)
                                strerrmsg = objxml.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")

                            End If
                        Next
                        Dim dsoldadd As New DataSet
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)

                        ' In the queued copy, new rows become IfExists "Y" because their AuthID is
                        ' now set, and every row gets GrdRecStatus "U".
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            If dsGrdTp.Tables(0).Rows(inti)("IfExists") = "N" Then
                                dsGrdTp.Tables(0).Rows(inti)("IfExists") = "Y"
                            End If
                        Next
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            dsGrdTp.Tables(0).Rows(inti)("GrdRecStatus") = "U"
                        Next
                        ' ds must hold dsGrdTp's grid before FnMarkAddrsU runs. That method reads
                        ' the grid from ds and writes the "U"-marked addresses back into dsGrdTp.
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)


                        FnMarkAddrsU(ds)
                        ' FnMarkAddrsU changed dsGrdTp, so the grid is written into ds again; the
                        ' attribute-format value written next is the one kept.
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnDSToXML(dsGrdTp)

                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        StrLclRet = objdal.FuncInsAuthDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), Strdeltdel, blnAllowOverride)
                        strerrmsg = StrLclRet(1)

                        ' strScrChangXML snapshots ds with dsGrdTp's grid; this is the screen
                        ' stored in the queue.
                        strScrChangXML = objtll.FnDSToXML(ds)
                        If StrLclRet(0) = "-1" Then
                            ' When a parent menu is set and has no pending entry yet, the parent's
                            ' entry (_ParentXML) is inserted first, and this screen's entry only
                            ' if that succeeds. If the parent already has an entry, only this
                            ' screen's entry is added.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                            End If
                        End If
                    End If

                    ' The queued insert writes its addresses here, after the queue entry, and adds
                    ' message P006. The approved insert wrote its addresses inside its own branch.
                    If StrLclRet(0) = "-1" And strchkapp(0) <> "0" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objtll.FNReadResource("P006", strLang, "MSG"), "")
                        ' dsadd was reloaded by FnMarkAddrsU from the grid of ds, but its
                        ' AuthAddress strings are the unmarked ones. Only dsGrdTp holds the "U"
                        ' marks.
                        If dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") <> "" Then
                            For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                If dsadd.Tables(0).Rows(inti)("AuthAddress") <> "" Then

                                    Dim dsadd1 As New DataSet
                                    FnAssignAddsToDS(dsadd1, "AUTH", dsGrdDtls.Tables(0).Rows(inti)("AuthID"), 1, dsadd.Tables(0).Rows(inti)("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                    StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsadd1), "N", "")


                                End If
                            Next
                        End If
                    End If

                ElseIf StrLclRet(0) = "1" Then

                    ' Update path for a link that already exists; the approval check is repeated
                    ' here.
                    strchkapp = objuna.FnChkApprv(struniqueid, strMenuID)

                    dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")
                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsGrdTp = dsGrdDtls.Copy()
                    ' GrdAuthDet_DelRows holds grid rows removed on the screen. Its AuthAddress
                    ' column is dropped so it can travel with the link.
                    Dim MyDelRows As String = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows")

                    If Not MyDelRows = "" Then
                        dsGrdDeletedRows = objtll.FnXMLToDS(MyDelRows, "")
                        dsGrdDeletedRows.Tables(0).Columns.Remove("AuthAddress")

                    End If
                    ' Modification stamps replace the creation stamps of the insert path.
                    FnAssignToDS(dsom, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsGrdDtls, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsGrdDtls, "LSTMODBY", strCrtdBy)
                    ' The transaction starts only after parsing, so a parse failure above throws
                    ' with strtxnflag still empty and nothing to roll back.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    For inti = 0 To dsGrdDtls.Tables(0).Rows.Count - 1
                        If dsGrdDtls.Tables(0).Rows(inti)("IfExists") = "N" Then
                            ' On this path new rows take their AuthID from FnSetAutoNum with
                            ' "AUTH", not from FuncGenGuarID with a branch.
                            dsGrdDtls.Tables(0).Rows(inti)("AuthID") = objdal.FnSetAutoNum(struniqueid, "AUTH", "")
                            dsGrdTp.Tables(0).Rows(inti)("AuthID") = dsGrdDtls.Tables(0).Rows(inti)("AuthID")
                            StrAuthID = dsGrdDtls.Tables(0).Rows(inti)("AuthID")

                            StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "DEP_tAuthoriseDetl", "AuthID")
                            StrMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, "| is : " & StrAuthID)
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "", "PROCESS", StrMsgParam, "")

                        End If
                    Next

                    If strchkapp(0) = "0" Then
                        ' Stridat "N" and Strismodmode "Y" are the last two flags of
                        ' FuncUpdAuthtDet. The other calls pass "Y"/"N" when queuing, "R"/"N" on
                        ' reject and "N"/"Y" on approve.
                        Dim Stridat = "N", Strismodmode = "Y"
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)

                        If MyDelRows <> "" Then
                            ' The removed rows, without addresses, go along with dsom so the data
                            ' layer sees them.
                            dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows") = objtll.FnXMLInAttrFrmt(dsGrdDeletedRows)
                        End If
                        ' ds gets dsGrdTp, which still carries IDs and addresses, for the
                        ' response.
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)


                        StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, Stridat, Strismodmode)

                        ' After the direct update, addresses are written as on the insert path but
                        ' with "Y" as the third argument to FuncSetToDB. Under MC,
                        ' FnAssignAddsToDS keys the address rows only when one is marked "I".
                        If StrLclRet(0) = "-1" Then
                            If dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") <> "" Then
                                For inti = 0 To dsadd.Tables(0).Rows.Count - 1
                                    If dsadd.Tables(0).Rows(inti)("AuthAddress") <> "" Then

                                        Dim dsadd1 As New DataSet
                                        FnAssignAddsToDS(dsadd1, "AUTH", dsGrdDtls.Tables(0).Rows(inti)("AuthID"), 1, dsadd.Tables(0).Rows(inti)("AuthAddress"), strDatetime, strCrtdBy, strmode)
                                        StrRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsadd1), "Y", "")


                                    End If
                                Next
                            End If
                        End If

                    Else

                        ' As on the pending insert path, the queued copy marks every row as
                        ' existing and every row not deleted as updated.
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            If dsGrdTp.Tables(0).Rows(inti)("IfExists") = "N" Then
                                dsGrdTp.Tables(0).Rows(inti)("IfExists") = "Y"
                            End If
                        Next
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            If dsGrdTp.Tables(0).Rows(inti)("GrdRecStatus") <> "D" Then dsGrdTp.Tables(0).Rows(inti)("GrdRecStatus") = "U"
                        Next

                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")
                        ' Marks every address of every row "U" in dsGrdTp, as on the queued
                        ' insert.
                        FnMarkAddrsU(ds)
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnDSToXML(dsGrdTp)
                        If MyDelRows <> "" Then
                            dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows") = objtll.FnXMLInAttrFrmt(dsGrdDeletedRows)
                        End If
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        ' dstmp inherits this dataset name through Copy.
                        dsGrdDtls.DataSetName = "NewDataSet"
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("AuthAddress")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        ' strscreenxml is the screen that is stored in the queue entry or replaces
                        ' it. It is taken after the grid of ds was set to dsGrdTp.
                        strscreenxml = objtll.FnDSToXML(ds)

                        ' "0" means no pending entry exists for this key yet. In that case the
                        ' link is marked changed and a new queue entry is inserted, with the parent
                        ' screen handled as on the insert path. Otherwise the existing entry's
                        ' screen XML is replaced through FnUpdateUnAuth. Both branches pass the
                        ' same stage flags. The persons and addresses are written at the approval.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                        If StrRet(0) = "0" Then
                            Dim strstage = "Y", StrIsmod = "N"
                            StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strstage, StrIsmod)

                            If StrLclRet(0) = "-1" Then
                                If _ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                                GoTo Fnend
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            GoTo Fnend
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        GoTo Fnend
                                    End If
                                End If
Fnend:
                            End If

                        Else
                            Dim strstage = "Y", StrIsmod = "N"
                            StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strstage, StrIsmod)


                            If StrLclRet(0) = "-1" Then

                                ' An entry already exists, so its stored screen is replaced rather
                                ' than a second entry being added.
                                StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)

                            End If
                        End If

                    End If
                    ' On the update path under MC the result message is replaced: P001 with status
                    ' "-1" on success, E001 otherwise. NC and GC keep strerrmsg as built above.
                    If strmode = "MC" Then
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                        End If
                    End If
                End If
                ' After a successful GC, the draft the screen came from is deleted. If
                ' FnDeleteDraft returns 0, the status becomes 0 with message P027, which rolls the
                ' whole save back.
                If strmode = "GC" And StrLclRet(0) = "-1" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    If CDbl(StrRet(0)) = 0 Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(0) = 0
                    End If
                End If

                ' One check commits or rolls back everything written since the transaction began:
                ' the link, its addresses, queue entries and the draft deletion.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' The response is built from ds, not dsom, so it carries the screen grid with
                ' addresses and assigned IDs.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet
            ElseIf strmode = "NF" Or strmode = "GF" Then
                ' Draft save stores the whole screen XML. It reports P005 on success and P026 on
                ' failure.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                Else
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                End If

                If StrLclRet(0) = "-1" Then

                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objtll.FNReadResource("P005", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P026", "PROCESS", objtll.FNReadResource("P026", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            ElseIf strmode = "R" Then
                ' Reject: FnReject acts on the queue entry for this key. Unless it returns "0",
                ' the link is also updated with stage "R".
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                Dim Strstage = "R", StrIsmod = "N"

                If StrLclRet(0) <> "0" Then
                    Dim dsuna As New DataSet
                    Dim dsGrdTp As New DataSet

                    ' dsuna is stripped of addresses as dsom is on the other paths, leaving dsom
                    ' untouched.
                    dsuna = dsom.Copy()
                    strGrdDtls = dsuna.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsGrdTp = dsGrdDtls.Copy()
                    dsGrdTp.Tables(0).Columns.Remove("AuthAddress")
                    dsuna.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)

                    StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsuna, strerrmsg), blnAllowOverride, Strstage, StrIsmod)


                End If
                ' P004 on success, E001 otherwise; both go back inside the screen XML built from
                ' ds.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objtll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            ElseIf strmode = "A" Then
                ' Approve: FnApprove returns "1" with the queued screen. "2" to "5" map to
                ' messages P014, P007, V040 and P008 with status "0".
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"

                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)

                If StrLclRet(0) = "1" Then

                    Dim ds1, ds2 As New DataSet
                    ' ds1's first row holds the stored screen XML in column 0 and approval values
                    ' in the following columns.
                    ds1 = objtll.FnXMLToDS(StrLclRet(1), "")
                    ds2 = objtll.FnXMLToDS(ds1.Tables(0).Rows(0)(0), "")
                    ' The stored screen replaces both ds and dsom, so approval writes what was
                    ' queued, not what the approving request carried.
                    ds = ds2.Copy
                    dsom = ds2.Copy()

                    ' Addresses come from the stored grid, which FnMarkAddrsU marked "U" when the
                    ' screen was queued.
                    dsadd = objtll.FnXMLToDS(dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")

                    ' Columns 1 onward of ds1 become columns of dsom's first table, set to their
                    ' row-0 values. With three columns, those at indexes 1 and 2 are added, and
                    ' the XML column at 0 is skipped.
                    For i As Integer = 1 To ds1.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsom, ds1.Tables(0).Columns(i).ToString, ds1.Tables(0).Rows(0).Item(i))
                    Next
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")
                    ' As on the update path, removed rows travel without their addresses.
                    Dim MyDelRows As String = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows")
                    If MyDelRows <> "" Then
                        dsGrdDeletedRows = objtll.FnXMLToDS(MyDelRows, "")
                        dsGrdDeletedRows.Tables(0).Columns.Remove("AuthAddress")
                    End If
                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")

                    FnAssignToDS(dsGrdDtls, "Approve", "Y")
                    FnAssignToDS(dsGrdDtls, "Reject", "N")
                    FnAssignToDS(dsGrdDtls, "SendToEdit", "N")

                    For i As Integer = 1 To ds1.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsGrdDtls, ds1.Tables(0).Columns(i).ToString, ds1.Tables(0).Rows(0).Item(i))
                    Next
                    ' AuthAddress is removed only after the approval columns are added. dsGrdDtls
                    ' keeps the same row order as dsadd for the address loop below.
                    dsGrdDtls.Tables(0).Columns.Remove("AuthAddress")
                    If MyDelRows <> "" Then
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_DelRows") = objtll.FnXMLInAttrFrmt(dsGrdDeletedRows)
                    End If
                    dsom.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim strstage = "N", StrIsmod = "Y"
                    StrLclRet = objdal.FuncUpdAuthtDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), blnAllowOverride, strstage, StrIsmod)

                    If StrLclRet(0) = "-1" Then
                        ' Each row's addresses are keyed by its AuthID, get the approval columns
                        ' from ds1 too, and are written with "Y" and "A".
                        For inti As Integer = 0 To dsadd.Tables(0).Rows.Count - 1
                            If dsadd.Tables(0).Rows(inti)("AuthAddress") <> "" Then
                                dsAddrs = New DataSet
                                ' In mode A, FnAssignAddsToDS reads neither the date argument nor
                                ' the user argument, only purpose, ID and SubID.
                                FnAssignAddsToDS(dsAddrs, "AUTH", dsGrdDtls.Tables(0).Rows(inti)("AuthID"), 1, dsadd.Tables(0).Rows(inti)("AuthAddress"), strCrtdBy, strDatetime, strmode)
                                For intj = 1 To ds1.Tables(0).Columns.Count - 1
                                    FnAssignToDS(dsAddrs, ds1.Tables(0).Columns(intj).ToString, ds1.Tables(0).Rows(0).Item(intj))
                                Next
                                ' The first failed address write ends the loop. Its status decides
                                ' whether the queue entry is deleted and whether the transaction commits.
                                StrLclRet = objadd.FuncSetToDB(struniqueid, objtll.FnXMLInAttrFrmt(dsAddrs), "Y", "A")
                                If StrLclRet(0) <> "-1" Then Exit For

                            End If
                        Next
                    End If
                    ' The queue entry is deleted only when the link and every address write
                    ' succeeded. Its own result does not change the status.
                    If StrLclRet(0) = "-1" Then
                        objuna.FnDeleteUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    End If

                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If

                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P014"
                    StrLclRet(0) = "0"

                ElseIf StrLclRet(0) = "3" Then

                    strMsgID = "P007"
                    StrLclRet(0) = "0"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                    StrLclRet(0) = "0"
                ElseIf StrLclRet(0) = "5" Then

                    strMsgID = "P008"
                    StrLclRet(0) = "0"
                End If
                ' The message for the chosen code is appended whatever the outcome.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' When approval went ahead, the response is built from the stored screen.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

            End If
            ' NF, GF and R set both slots in their branches and fall through to this return.
            Return StrLclRet
        Catch ex As Exception
            ' Rollback happens only after a branch began a transaction. The exception is then
            ' rethrown unchanged, and the Finally closes the connection as well.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(struniqueid)
                objtxn.FuncCloseConnection(struniqueid)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Loads the screen for evOprtnTag. M and N validate the key and fill from the live link or a
    ''' pending queue entry, G loads a draft, U loads a queue entry by HDU_PK_ID, V loads the live
    ''' link after view validation, and H loads the history by HDU_PK_ID. It opens a connection but
    ''' no transaction, and the Finally closes it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            colparam = New Collection
            colmaster = New Collection

            Me.objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime

            ' The operating branch is written before any branch runs, so even an early return
            ' carries it.
            ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
            tranmode1 = Me.objtxn.FuncCreateConnection(struniqueid, strconn)

            strScrMnVal = ds.Tables(0).Rows(0)("BrID") + "|" + ds.Tables(0).Rows(0)("PrdID") + "|" + ds.Tables(0).Rows(0)("AcctID")
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strTblName = ds.Tables(0).TableName
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strbrid = ds.Tables(0).Rows(0)("BrID")
            strprid = ds.Tables(0).Rows(0)("PrdID")
            straccid = ds.Tables(0).Rows(0)("AcctID")

            Dim ssds As DataSet
            dss = New DataSet
            ssds = New DataSet
            If strmode = "M" Or strmode = "N" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' FnKeyvaldtn decides the load: "0" returns errors, "-1" a blank entry screen, and
                ' "1" a record to load.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' Two TBLOMTASK rows set the AuthID controls to enable "n" and visible "y",
                    ' since no record exists for this key.
                    FnTaskGroup(ds, "TXTAuthID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTFTXTAuthID", "n", "y", "n", "n", "n", Nothing, True)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Descriptions for the key fill DBrID, DPrdID and DAcctID from BrName, PrdDesc
                    ' and ApplntLName.
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)

                    If Ret(0) = "-1" Then
                        dsdesc = objtll.FnXMLToDS(Ret(1), "")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                ElseIf StrLclRet(0) = "1" Then
                    ' A pending entry for this key wins over the live data. "0" means none, "6"
                    ' gives P009, and any other value returns the stored screen.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    If StrLclRet(0) = "0" Then
                        Dim strIsAuth As String = "N"
                        ' strIsAuth "N" selects the live grid rows of the link, the same flag V
                        ' mode passes. H passes "Y" with only the PK.
                        StrLclRet = objdal.FuncSelAuthDetLink(struniqueid, strMenuID, strIsAuth, strbrid, strprid, straccid, "")

                        If StrLclRet(0) = "-1" Then

                            dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                            dssel.DataSetName = "Newdataset"

                            dssel.Tables(0).TableName = "ITEMDET"
                            ' An empty AuthAddress column is added on row 0 and set on each row;
                            ' with no rows the column is never added.
                            For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1

                                Call FnAssignToDS2(dssel, "AuthAddress", "", inti)
                            Next
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                            Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

                            Dim dss As New DataSet
                            ' dss is a reparsed copy of that grid, and the loop fills its
                            ' AuthAddress cell at the same index.
                            dss = objtll.FnXMLToDS(Strgrid, "")
                            For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                                ' A failed address fetch leaves that row's AuthAddress empty and
                                ' still sets status "-1", so the screen loads without those
                                ' addresses.
                                StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(inti).Item("AuthID"), "AUTH", "")
                                If StrLclRet(0) = "-1" Then
                                    dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                                    dsadd.Tables(0).TableName = "ITEMDET"
                                    dss.Tables(0).Rows(inti)("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                                Else
                                    StrLclRet(0) = "-1"
                                End If
                            Next
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dss)
                            ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                        Else
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        End If
                        ' Reached with "-1" whenever the selection succeeded, because the address
                        ' loop leaves no other status.
                        If StrLclRet(0) = "-1" Then
                            ds.DataSetName = "DETAIL"
                            StrLclRet(0) = "-1"
                            ' FnReturnRecStatusEnt updates the record-status entries of colnEntVar
                            ' for this key. The "Y" here and the "N" on the queued-entry path are
                            ' passed through.
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            ' In M mode, the entity collection also gets SendToEdit, LstModBy and
                            ' LstModDt of the record from FnFetchRecStatus.
                            If strmode = "M" Then
                                Dim SDS As New DataSet
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    SDS = objtll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", SDS.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", SDS.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", SDS.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                            End If
                            Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)

                            If Ret(0) = "-1" Then
                                dsdesc = objtll.FnXMLToDS(Ret(1), "")
                                ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                                ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                                ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                            End If


                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)

                            Return StrLclRet

                        End If
                    ElseIf StrLclRet(0) = "6" Then

                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet

                    Else
                        ' The stored screen is the first cell of the first table. It is returned
                        ' in place of ds, with descriptions and the operating branch refreshed.
                        If StrLclRet(0) <> "0" Then
                            dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                            ssds = objtheysdll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                            If ssds.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")

                                If strmode = "M" Then
                                    Dim SDS As New DataSet
                                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                                    If StrLclRet(0) = "-1" Then
                                        SDS = objtll.FnXMLToDS(StrLclRet(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", SDS.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", SDS.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", SDS.Tables(0).Rows(0).Item("LstModDt"))
                                    End If

                                End If

                                Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)

                                If Ret(0) = "-1" Then
                                    dsdesc = objtll.FnXMLToDS(Ret(1), "")
                                    ssds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                                    ssds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                                    ssds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                                End If
                                ssds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ssds, strerrmsg)
                                Return StrLclRet
                            End If
                        End If

                    End If

                End If
            ElseIf strmode = "G" Then

                ' The draft is read by HDU_PK_ID, and its first cell holds the saved screen XML.
                ' The key is written back into the loaded copy so that a later NF or GF save
                ' updates this draft instead of inserting a new one. When no draft row is found,
                ' the request's screen XML is returned.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then

                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ds = dsdraft.Copy()
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "U" Then
                ' A key of "-1" returns V017 with status "0".
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                ' The returned screen is the queued one, and the status lookup uses the key fields
                ' of that stored screen, not those of the request.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objtll.FnXMLToDS(StrLclRet(1), "")
                dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")


                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                Dim SDS As New DataSet
                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), dsnew.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), dsnew.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))
                If StrLclRet(0) = "-1" Then
                    SDS = objtll.FnXMLToDS(StrLclRet(1), "")
                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", SDS.Tables(0).Rows(0).Item("SendToEdit"))
                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", SDS.Tables(0).Rows(0).Item("LstModBy"))
                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", SDS.Tables(0).Rows(0).Item("LstModDt"))
                End If

                dsnew.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                Return StrLclRet

            ElseIf strmode = "V" Then

                objbl.ScrXmlSchema = _ScrXmlSchema
                ' FnViewvaldtn "0" returns its messages; any other value goes on to the live load.
                StrLclRet = objbl.FnViewvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                dss = New DataSet
                ssds = New DataSet
                Dim stradt = "N"
                ' The rest of V mirrors the live load of M and N, except that record status is
                ' always refreshed.
                StrLclRet = objdal.FuncSelAuthDetLink(struniqueid, strMenuID, stradt, strbrid, strprid, straccid, "")

                If StrLclRet(0) = "-1" Then

                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                    dssel.DataSetName = "Newdataset"

                    dssel.Tables(0).TableName = "ITEMDET"
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                        Call FnAssignToDS2(dssel, "AuthAddress", "", inti)
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

                    Dim dss As New DataSet
                    dss = objtll.FnXMLToDS(Strgrid, "")
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                        StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(inti).Item("AuthID"), "AUTH", "")
                        If StrLclRet(0) = "-1" Then
                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dss.Tables(0).Rows(inti)("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = "-1"
                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dss)
                    ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = stroprbrid
                End If

                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)

                    If Ret(0) = "-1" Then
                        dsdesc = objtll.FnXMLToDS(Ret(1), "")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DBrID") = dsdesc.Tables(0).Rows(0).Item("BrName")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DPrdID") = dsdesc.Tables(0).Rows(0).Item("PrdDesc")
                        ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("DAcctID") = dsdesc.Tables(0).Rows(0).Item("ApplntLName")
                    End If
                    Dim SDS As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))

                    If StrLclRet(0) = "-1" Then
                        SDS = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", SDS.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", SDS.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", SDS.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    ' Here the status slot reflects FnFetchRecStatus, so a record without status
                    ' returns "0" with P019.
                    If StrLclRet(0) = "0" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "H" Then
                dss = New DataSet
                ssds = New DataSet
                Dim strIsHistory As String = "Y"
                ' History is selected by strPKID alone, with strIsHistory "Y" and a blank branch,
                ' product and account.
                StrLclRet = objdal.FuncSelAuthDetLink(struniqueid, strMenuID, strIsHistory, "", "", "", strPKID)

                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                    dssel.DataSetName = "Newdataset"


                    dssel.Tables(0).TableName = "ITEMDET"
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1

                        Call FnAssignToDS2(dssel, "AuthAddress", "", inti)
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)

                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml")

                    Dim dss As New DataSet
                    dss = objtll.FnXMLToDS(Strgrid, "")
                    For inti As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                        ' Addresses come from FuncFetchAddDetail_H, not FuncFetchAddDetail, and
                        ' failures are handled as on the live load.
                        StrLclRet = objadd.FuncFetchAddDetail_H(struniqueid, dssel.Tables(0).Rows(inti).Item("AuthID"), "AUTH", "")
                        If StrLclRet(0) = "-1" Then
                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dss.Tables(0).Rows(inti)("AuthAddress") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = "-1"
                        End If
                    Next
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml") = objtll.FnXMLInAttrFrmt(dss)

                End If

                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")

                    Dim SDS As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID"))

                    If StrLclRet(0) = "-1" Then
                        SDS = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", SDS.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", SDS.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", SDS.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ' Reached when the history links could not be selected.
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            End If

        Catch ex As Exception
            ' Closes the connection here and again in the Finally before rethrowing.
            objtxn.FuncCloseConnection(struniqueid)
            Throw

        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new entry screen: AuthBrID and oprtnbr are set to the user's branch and the
    ''' screen is returned with status "-1". strVal is set to "10" just before its test, so with a
    ''' non-empty parent the comparison with 0 passes. A parent whose first table has no rows jumps
    ''' to A1, which returns the same.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            ' This local ds hides the ds field, so the init screen changes only colnEntVar and the
            ' string fields of the shared state.
            Dim ds As New DataSet
            Dim dsparent As DataSet
            Dim strAcctNo, strVal As String
            Dim StrRetval(2) As String
            dsparent = New DataSet
            ds.DataSetName = "DETAIL"

            Me.objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Both the detail row's AuthBrID and oprtnbr default to evBrId.
            ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0).Item("oprtnbr") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strbrid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID")
            strprdid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID")
            strAcctNo = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID")
            If _ParentXML <> "" Then
                dsparent = objtll.FnXMLToDS(_ParentXML, "")
                If dsparent.Tables(0).Rows.Count <= 0 Then
                    GoTo A1
                End If

                If dsparent.Tables.Count > 0 Then
                    strVal = "10"
                    If strVal > 0 Then
                        StrRetval(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrRetval(0) = "-1"
                        Return StrRetval
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V085", "VALIDATION", objtll.FNReadResource("V085", strLang, "MSG"), "")
                        StrRetval(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrRetval(0) = 0
                        Return StrRetval
                    End If
                End If
            Else
                StrRetval(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                StrRetval(0) = "-1"
                Return StrRetval
            End If

A1:
            StrRetval(0) = "-1"
            StrRetval(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrRetval
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Handles control events. CHKIfExists switches the AuthID controls by the IfExists flag.
    ''' TXTAuthID does the same outside M mode, then looks up the entered AuthID and copies Title,
    ''' initial, ApplntLName and its addresses into the screen. Any other control returns the screen
    ''' with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As String = "false")
        Try
            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' Status starts as "-1" so that control names not handled below still return success.
            StrRet(0) = "-1"

            struniqueid = strCrtdBy & strMenuID & strDatetime
            strconn = objconfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")

            If ctrlname = "CHKIfExists" Then
                ' IfExists "Y" enables the AuthID controls for an existing ID. Otherwise they are
                ' disabled and cleared, and focus goes to TXTAuthBrID. Each FnTaskGroup call
                ' appends its own TBLOMTASK row.
                If ds.Tables("TBLCONTROL").Rows(0).Item("IfExists") = "Y" Then
                    FnTaskGroup(ds, "TXTAuthID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTFTXTAuthID", "y", "y", "n", "n", "n", Nothing, True)

                    StrRet(0) = "-1"
                Else
                    FnTaskGroup(ds, "TXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                    FnTaskGroup(ds, "TTFTXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                    StrRet(0) = "-1"
                End If
            ElseIf ctrlname = "TXTAuthID" Then
                Dim StrAcctID As String
                colparam = New Collection
                If strmode <> "M" Then
                    If ds.Tables("TBLCONTROL").Rows(0).Item("IfExists") = "Y" Then
                        FnTaskGroup(ds, "TXTAuthID", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTAuthID", "y", "y", "n", "n", "n", Nothing, True)
                        StrRet(0) = "-1"

                    Else
                        FnTaskGroup(ds, "TXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                        FnTaskGroup(ds, "TTFTXTAuthID", "n", "y", "n", "n", "y", "TXTAuthBrID", True)
                        StrRet(0) = "-1"
                    End If
                End If
                StrAuthID = ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthID")
                StrAcctID = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID")
                colparam.Add(StrAuthID)
                ' An empty AuthID returns at once; the Finally closes the connection.
                If ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("AuthID") = "" Then
                    StrRet(0) = "-1"
                    StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrRet
                End If
                If Not CStr(StrAuthID) = "" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' FnAuthIDValdn gets the raw request XML, not XML rebuilt from ds.
                    StrRet = objbl.FnAuthIDValdn(struniqueid, xmlstr)


                    If CDbl(StrRet(0)) = "-1" Then
                        ' FuncSelAuthrecords takes colparam, whose only item is the AuthID, and
                        ' its first row must exist.
                        dssel = objdal.FuncSelAuthrecords(struniqueid, colparam)

                        ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("Title") = dssel.Tables(0).Rows(0).Item("Title")
                        ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("initial") = dssel.Tables(0).Rows(0).Item("initial")
                        ds.Tables("DEP_tAuthoriseDetl").Rows(0).Item("ApplntLName") = dssel.Tables(0).Rows(0).Item("ApplntLName")
                        StrRet = objadd.FuncFetchAddDetail(struniqueid, StrAuthID, "AUTH", "")
                        If StrRet(0) = "-1" Then
                            dsadd = New DataSet
                            dsadd = objtll.FnXMLToDS(StrRet(1), "")
                            ' PURPOSE and ID are removed before the addresses go to
                            ' TBLCONTROL.AuthAdd; these are the key columns FnAssignAddsToDS adds
                            ' when addresses are written.
                            dsadd.Tables(0).Columns.Remove("PURPOSE")
                            dsadd.Tables(0).Columns.Remove("ID")
                            dsadd.Tables(0).TableName = "ITEMDET"
                            dsadd.DataSetName = "NewDataSet"

                            ds.Tables("TBLCONTROL").Rows(0).Item("AuthAdd") = objtll.FnXMLInAttrFrmt(dsadd)

                        Else
                            StrRet(0) = "-1"
                        End If
                        ' After a successful validation the status is "-1" whether or not the
                        ' address fetch worked.
                        StrRet(0) = "-1"
                    End If
                    ' A failed validation puts its message into the response.
                    If StrRet(0) = "0" Then
                        strerrmsg = StrRet(1)
                        StrRet(0) = "0"
                    End If

                End If
                ' Closes the connection here; the Finally closes it again.
                objtxn.FuncCloseConnection(struniqueid)
            End If
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
    ''' <summary>
    ''' Returns the list items for strpurpose as XML, passing two empty collections. Unlike the
    ''' other entry points it opens no connection, and it replaces the ds field with the result.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
        Try
            ds = New DataSet
            Dim ds1 As New DataSet
            Dim colid, colsubid As New Collection


            Me.objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime


            ds = objsys.FnRtnListItem(struniqueid, strpurpose, colid, colsubid)

            Return objtheysdll.FnDSToXML(ds)

        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets it on every row. An empty ItmVal
    ''' leaves the new column DBNull, so "REJECT" with "" adds the column with no values. The column
    ''' must not exist yet, since Columns.Add throws on a duplicate name; FnAssignToDSApp is the
    ''' variant that reuses a column.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim intCtr As Integer
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intCtr = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCtr).Item(ItmName) = ItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the link for BrID, PrdID and AcctID, together with its queue entries, inside one
    ''' transaction. Status "-1" brings P002; any failure rolls back and returns status 0 with the
    ''' failing layer's message.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            strtxnflag = ""
            dsby = New DataSet
            objxml.FuncGetXMLString(XMLStr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            Dim strmaindets(2) As String
            ' Object locals that hide the string fields of the same names.
            Dim strbrid, strprodid, straccid As Object
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr
            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Assigning True to this string field stores "True". Commit and rollback both set it
            ' back, so the Finally, comparing with CStr(True), rolls back only when an exception
            ' cut the method short.
            strtxnflag = True
            Dim dsscrchgxml As DataSet
            strbrid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("BrID")
            strprodid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("PrdID")
            straccid = ds.Tables("DEP_tAcctAuthLnk").Rows(0).Item("AcctID")
            strScrMnVal = ds.Tables(0).Rows(0)("BrID") + "|" + ds.Tables(0).Rows(0)("PrdID") + "|" + ds.Tables(0).Rows(0)("AcctID")

            strScrChangXML = objtll.FnDSToXML(ds)
            Dim AuthAlrowner As String
            dsscrchgxml = New DataSet
            dsscrchgxml = objtll.FnXMLToDS(strScrChangXML, "")

            ' FnAuthAppChk "-1" goes straight to deleting queue entries and then the link.
            AuthAlrowner = objdal.FnAuthAppChk(struniqueid, strbrid, strprodid, straccid)

            If AuthAlrowner = "-1" Then
                strmaindets = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                If strmaindets(0) = "-1" Then
                    ' FnDelAuthdet receives the whole screen XML and the mode along with the key.
                    strmaindets = objdal.FnDelAuthdet(struniqueid, strMenuID, strScrChangXML, strmode, strbrid, strprodid, straccid, strLang)
                    If strmaindets(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                        strmaindets(1) = strerrmsg
                    Else
                        ' A failed delete passes the data layer's message on and forces status
                        ' "0".
                        strerrmsg = strmaindets(1)
                        strmaindets(0) = "0"
                    End If
                End If


            Else
                ' Otherwise FnAutheditChk must return "-1" before anything is deleted. On any
                ' other value its message is returned and the transaction rolls back.
                strmaindets = objdal.FnAutheditChk(struniqueid, strbrid, strprodid, straccid)
                If strmaindets(0) = "-1" Then
                    strmaindets = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                    If strmaindets(0) = "-1" Then

                        strmaindets = objdal.FnDelAuthdet(struniqueid, strMenuID, strScrChangXML, strmode, strbrid, strprodid, straccid, strLang)
                        If strmaindets(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                        Else
                            strerrmsg = strmaindets(1)
                            strmaindets(0) = "0"

                        End If
                    End If
                Else
                    strerrmsg = strmaindets(1)
                End If
            End If
            If strmaindets(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
                StrRet(0) = "-1"
                strtxnflag = False
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
                StrRet(0) = 0
                strtxnflag = False
            End If
            ' Whatever the branches put in slot 1 is replaced by the screen XML carrying
            ' strerrmsg.
            strmaindets(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            StrRet(1) = strmaindets(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If strtxnflag = CStr(True) Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Caption XML read by FnReadCaption for the AuthID messages and handed to objbl before
    ''' validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse here and to objbl and objdal; set it before
    ''' calling an entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Re-marks "U" the STATUS of each grid row's address set (a person may have none) in dsGrdTp,
    ''' from the grid XML of ds (read into dsadd). The table is renamed ITEMDET, the name the address
    ''' XML carries everywhere else in this class.
    ''' </summary>
    Private Sub FnMarkAddrsU(ByVal ds As DataSet)
        ' The parameter ds hides the field of the same name. The result lands in the dsGrdTp
        ' field, so dsGrdTp must hold the same grid rows in the same order.
        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdAuthDet_GrdXml"), "")
        ' Runs on the shared inti and i fields, so it must not be called from inside a caller's
        ' own loop over inti.
        For inti = 0 To dsadd.Tables(0).Rows.Count - 1
            strXmladd = dsadd.Tables(0).Rows(inti).Item("AuthAddress")
            ' A row without addresses keeps its empty AuthAddress in dsGrdTp.
            If strXmladd = "" Then Continue For
            dsaddss = objtll.FnXMLToDS(strXmladd, "")
            dsaddss.Tables(0).TableName = "ITEMDET"
            For i = 0 To dsaddss.Tables("ITEMDET").Rows.Count - 1
                dsaddss.Tables("ITEMDET").Rows(i)("STATUS") = "U"
            Next
            stradd = objtll.FnXMLInAttrFrmt(dsaddss)
            dsGrdTp.Tables(0).Rows(inti)("AuthAddress") = stradd
        Next
    End Sub

    ''' <summary>
    ''' Parses one row's address XML, stamps it by operation and adds the table to dsAdds for
    ''' objadd.FuncSetToDB. NC and GC call FnChkApprv again: "0" stamps the addresses as approved,
    ''' otherwise as pending with SENDTOEDIT "Y", and both add PURPOSE, ID and SUBID. MC stamps the
    ''' modification fields, and A adds only the keys. Any other tag leaves dsAdds without a table.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String)
        Try
            Dim dsAddsTemp As New DataSet
            Dim intRw As Integer
            Dim objDT As New DataTable
            Dim strApprRet(2) As String
            dsAddsTemp = objtll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strApprRet = objuna.FnChkApprv(struniqueid, strMenuID)
                If strApprRet(0) = "0" Then
                    FnAssignToDS(dsAddsTemp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAddsTemp, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAddsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsAddsTemp, "REJECT", "N")
                    FnAssignToDS(dsAddsTemp, "SENDTOEDIT", "N")
                    FnAssignToDS(dsAddsTemp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsAddsTemp, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsAddsTemp, "PURPOSE", Purp)
                    FnAssignToDS(dsAddsTemp, "ID", KeyFldID)
                    FnAssignToDS(dsAddsTemp, "SUBID", SubID)
                    objDT = dsAddsTemp.Tables(0).Copy()
                    dsAdds.Tables.Add(objDT)
                Else
                    ' Empty values add LSTAPPRVDBY, LSTAPPRVDDT and REJECT as columns without
                    ' values (DBNull).
                    FnAssignToDS(dsAddsTemp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAddsTemp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAddsTemp, "APPROVE", "N")
                    FnAssignToDS(dsAddsTemp, "REJECT", "")
                    FnAssignToDS(dsAddsTemp, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsAddsTemp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsAddsTemp, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsAddsTemp, "PURPOSE", Purp)
                    FnAssignToDS(dsAddsTemp, "ID", KeyFldID)
                    FnAssignToDS(dsAddsTemp, "SUBID", SubID)
                    objDT = dsAddsTemp.Tables(0).Copy()
                    dsAdds.Tables.Add(objDT)
                End If
            ElseIf Oprtn = "MC" Then
                ' MC stamps the creation fields with the same user and date as the modification.
                FnAssignToDS(dsAddsTemp, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsAddsTemp, "LSTMODDT", AccessdDt)
                FnAssignToDS(dsAddsTemp, "CRTDBY", AccessdBy)
                FnAssignToDS(dsAddsTemp, "CRTDDT", AccessdDt)
                ' As soon as any row has STATUS "I", PURPOSE, ID and SUBID are added and filled on
                ' every row, not only on the inserted one. FnAssignToDSApp reuses the columns, so
                ' a second inserted row does not add them again.
                For intRw = 0 To dsAddsTemp.Tables(0).Rows.Count - 1
                    If dsAddsTemp.Tables(0).Rows(intRw).Item("STATUS") = "I" Then
                        FnAssignToDSApp(dsAddsTemp, "PURPOSE", Purp)
                        FnAssignToDSApp(dsAddsTemp, "ID", KeyFldID)
                        FnAssignToDSApp(dsAddsTemp, "SUBID", SubID)
                    End If
                Next
                objDT = dsAddsTemp.Tables(0).Copy()
                dsAdds.Tables.Add(objDT)
            ElseIf Oprtn = "A" Then
                ' FnAssignToDSApp overwrites PURPOSE, ID and SUBID if the address XML already has
                ' them and adds them otherwise.
                FnAssignToDSApp(dsAddsTemp, "PURPOSE", Purp)
                FnAssignToDSApp(dsAddsTemp, "ID", KeyFldID)
                FnAssignToDSApp(dsAddsTemp, "SUBID", SubID)
                objDT = dsAddsTemp.Tables(0).Copy()
                dsAdds.Tables.Add(objDT)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets ItmName on row RowID and adds the column only when RowID is 0, so callers must visit
    ''' row 0 first. Unlike FnAssignToDS it writes even an empty value, so AuthAddress holds ""
    ''' rather than DBNull.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK: CTLID plus the ENABLE, VISIBLE, READONLY,
    ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL columns. With IsNewDataRow True a row is always appended:
    ''' with 2 rows, intRowCnt goes from 1 to 2, 2 &lt;= 2 holds and a new row is added at index 2.
    ''' With False the last row is overwritten, which needs at least one row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim intRowCnt As Integer
        Dim objRow As DataRow
        Try
            intRowCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intRowCnt += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCnt Then
                    objRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(objRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CTLID") = CtlID
            ' An omitted Char defaults to Nothing, the null character, and is written as an empty
            ' string; the same holds for each flag below.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = yRnVisible
            Else

                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = yRnRowHide
            Else

                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = ""
            End If
            ' For strings, Nothing and "" compare equal, so both write an empty FOCUSTOCTRL.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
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
    ''' When set, queued saves make sure this menu has a queue entry built from ParentXML before
    ''' adding this screen's entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as the parent's queue entry on queued saves, and parsed by FnInitPage.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    ''' <summary>
    ''' Like FnAssignToDS, but adds ItmName only when no column of the first table has that name. An
    ''' empty value changes no row, so a column already holding "5" keeps it when called with "".
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
        Dim blnFound As Boolean = False
        Try
            Dim intCol, intRow As Integer
            For intCol = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intCol).ColumnName = strItmName Then
                    blnFound = True
                    Exit For
                End If
            Next
            If blnFound = False Then
                DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For intRow = 0 To DSet.Tables(0).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(0).Rows(intRow).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
End Class
End Namespace
