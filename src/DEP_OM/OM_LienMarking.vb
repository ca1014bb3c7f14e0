Namespace DEP_OM
''' <summary>
''' Handles the lien screen for an account. It turns the request XML into DataSets and entity
''' values, calls the business and data-access objects on one connection keyed by strunqid, and
''' returns a String array: element 0 holds a status code and element 1 the reply XML. Each public
''' method reparses its request and rewrites the shared fields, so those fields describe only the
''' latest call on this instance.
''' </summary>
Public Class OM_LienMarking
    ''' <summary>
    ''' Holds the message block that FuncAppendMessage extends and that FuncSetXMLString puts into
    ''' every reply. Nothing here sets it back to its initial empty block. On a reused instance,
    ''' messages from an earlier call can therefore remain in later replies unless a step replaces
    ''' the field with a returned message.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' strunqid names the connection and transaction, and every data-access call receives it. It is
    ''' built from user ID, menu ID and timestamp, or from screen ID in FnRtnListItem. strconn comes
    ''' from CBS_Config. FnAssgnEvToStr sets strscreenxml from the request DataSet, and that
    ''' snapshot is what the draft modes save.
    ''' </summary>
    Private strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Three-slot arrays (indices 0 to 2) shared by all methods. They are mostly replaced whole by
    ''' arrays that callee methods return, so their length then follows the callee. Element 0
    ''' carries a status string and element 1 XML or a message text.
    ''' </summary>
    Private StrRet(2), strdraft, strstatus, StrLclRet(2) As String
    ''Local Variables to hold Entity Column Values ''Entity Header Variables
    Private struniqueid, strmode, strCrtdBy, strScrChangXML, strScrMVal, strParentMval, strScrID, strUsrID, strKyFlds, strPKID, strTblName, strMsgID, strlinkid, strtxnflag, strMnuID As String
    ''Entity Detail Variables
    Private strxml, strlogdate, strDtTime, strlang, strdispfld, stropbrid, strgroupid As String
    ''' <summary>
    ''' Entity header values such as evScrId, evUsrId and evBusnsDt. FuncGetXMLString fills them,
    ''' FnRtnEntColValue reads them and FnChngEntColValues overwrites single entries.
    ''' FuncSetXMLString writes them back into every reply.
    ''' </summary>
    Private colnEntVar() As Collection ''Holds Entity Collection Array
    Private colparam, colln As Collection  ''Holds Parameter Collection
    Private dss As DataSet
    ''' <summary>
    ''' FnAssgnEvToStr replaces dsobj at the start of each call with the working copy of the request
    ''' screen. ds is reused as scratch space for description lookups. In FnCallFrmUIEvent, ds is
    ''' the screen copy that gets edited and returned.
    ''' </summary>
    Private DsMst, dsnew, dsobj, dsapp, dsby, dsdraft, ds, dsHis, dssel, ds1, dssupd As New DataSet
    Private allowoverride As Boolean = False  ''Added to hold the Override facility
    Private strbrid, strprdid, stracctid As String
    ''' <summary>
    ''' Collaborators are created once per instance and share a connection only through the strunqid
    ''' key. objdal supplies the lien reads and writes. objbl supplies FnRecValdtn and
    ''' FnRecordValidation, and it needs ScrXmlSchema and ScrXmlCaption copied in before each use.
    ''' </summary>
    Private objdal As New THEMEPROCBS.DEP_DAL.DAL_LienMarking
    ''' <summary>
    ''' objxmlmsg parses requests into DataSets and entity collections (FuncGetXMLString), builds
    ''' replies (FuncSetXMLString) and appends coded messages.
    ''' </summary>
    Private objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Private objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Private objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' objuna supplies the pending-record calls: fetch, insert, update, delete, approve and reject,
    ''' all keyed by menu ID, strScrMVal and operating branch.
    ''' </summary>
    Private objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objDATxn owns the connection and transaction registered under strunqid. Every public method
    ''' that opens a connection closes it again in its Finally block.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' objthedll converts between XML and DataSets, serialises grids with FnXMLInAttrFrmt and reads
    ''' message texts by code and language.
    ''' </summary>
    Private objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Private objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Private objbl As New THEMEPROCBS.DEP_BL.BL_LienMarking
    ''' <summary>
    ''' Only FuncGenLienID uses this sequence generator, to draw new LienID values.
    ''' </summary>
    Private objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private ObjDepAccInt As New THEMEPROCBS.clsIRC_IntRoutine
    ''' <summary>
    ''' A non-empty _ParentMnuId switches on parent handling. On fetch, SHR account keys come from
    ''' _ParentXML. On save, a pending record for the parent is created before the child's.
    ''' </summary>
    Private _ParentMnuId, _ParentScrId, _ParentXML As String
    Private dsparent As New DataSet
    ''' <summary>
    ''' True from FuncBeginTransaction until the matching commit or rollback. The Finally blocks of
    ''' FnSetToDB and FnDeleteFrmDB roll back while it is still true, which covers early Returns and
    ''' exceptions.
    ''' </summary>
    Private TxnFlag As Boolean
    ''' <summary>
    ''' Loads a lien record for display according to evOprtnTag. N and M look first for a pending
    ''' copy and then in the main table. U reads the pending copy and V and H read main or history
    ''' rows. G reopens a draft. Loads from the main table, history, pending copy and draft end with
    ''' "-1", and not-found cases return "1" or "0" with a message. No transaction is opened here.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal allowoverride As Boolean = False) As String()
#Region " local variables"
        Dim dsLoc, dsDep, dsInt, dsLon As DataSet
        Dim intCtr, intCtr1, intModuleCount, intI, intJ, intK As Integer
        Dim XMLStr1, XMLStr2, strcloseflg, strnewxml, ParentMval, Parent, Child As String
        Dim strmnuid1, strdt, strnonfinanclflg, stromflg, strfaccountac, strloanac, strdepositac, strshrac As String
        Dim AcctNature, stracV002 As String
        Dim dsFinacnl, dsnew1, dsOthInst, dsexists, dsCashBookGrid, dsend As DataSet
        Dim dss, dssupd, dssel As DataSet
        Dim RtnArray() As String
        Dim OthInstrColCount As Integer
#End Region
        Try
            ' Must run first. It parses the request into dsobj and colnEntVar and sets the mode,
            ' the keys strbrid, strprdid and stracctid, strScrMVal and strunqid, which every later
            ' call uses.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Opens the connection under strunqid. The Finally closes it under the same key, so
            ' strunqid must not change between the two.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The group ID (DEP, SHR, LON or INT in the branches of this class) is passed to the
            ' data-access calls to choose which account family they read.
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            ' For SHR screens opened from a parent screen, the keys come from the parent's
            ' customer and share-account tables instead of the request. strScrMVal is rebuilt from
            ' them; for example, branch 01, product 20 and account 1001 give "01|20|1001".
            If strgroupid = "SHR" And _ParentMnuId <> "" Then
                ParentXML = _ParentXML
                dsparent = objthedll.FnXMLToDS(ParentXML, "")
                dsobj.Tables("SAM_tLienRefDet").Rows(0)("BrID") = dsparent.Tables("CUS_tCusMst").Rows(0)("BrId")
                dsobj.Tables("SAM_tLienRefDet").Rows(0)("PrdID") = dsparent.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                dsobj.Tables("SAM_tLienRefDet").Rows(0)("AcctID") = dsparent.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
                strbrid = dsobj.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                strprdid = dsobj.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                stracctid = dsobj.Tables("SAM_tLienRefDet").Rows(0)("AcctID")
                strScrMVal = strbrid & "|" & strprdid & "|" & stracctid
            End If
            ' A tag not listed here falls out of the Select, and the function then ends without a
            ' Return, so the caller gets Nothing.
            Select Case strmode
                Case "N", "M"
                    dsLoc = New DataSet : dsDep = New DataSet : dsend = New DataSet : dsInt = New DataSet : dsLon = New DataSet : dsOthInst = New DataSet
                    Dim dtOthInstr As New DataTable
                    ' The business object needs schema and captions before FnRecValdtn reads the
                    ' XML.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Rebuilds the XML from dsobj so validation sees any parent-derived SHR keys
                    ' written above.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' A result of "-1" returns only the descriptions, "0" returns the validation
                    ' message, and any other value goes on to look for an existing record. In
                    ' FnSetToDB the same "-1" selects the insert path and "1" the modify path.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr, strgroupid)

                    '' Checking for record Add / Modify mode.
                    If StrLclRet(0) = "-1" Then
                        ' Fills DBrID, DPrdID and DAcctID with the branch name, product
                        ' description and account name from the first returned row. The V and H
                        ' paths repeat this step.
                        StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)
                        dsLoc = objthedll.FnXMLToDS(StrRet(1), "")

                        'OMFeatureChange020411
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = dsLoc.Tables(0).Rows(0)("BrName")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = dsLoc.Tables(0).Rows(0)("Prddesc")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = dsLoc.Tables(0).Rows(0)("AccountName")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Replies "-1" with a screen that carries descriptions but no grid.
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                        Return StrRet
                    ElseIf StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)

                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The reply code is "1" even though the validation result was "0".
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                        Return StrRet
                    End If
                    ' The codes used below are as follows. "6" ends with message P010. "0" means
                    ' there is no pending record, so the main table is read. Any other value means
                    ' a pending copy exists, and it is shown instead of the main row.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                    '''''Checking whether Screen record is Locked (Being Modified)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                        ''''Checking for the presence of record in Unauth based on the key fields 
                    ElseIf StrRet(0) <> "0" Then
                        ' The pending record arrives as XML whose first cell holds the saved
                        ' screen XML, so it is parsed twice. An empty saved screen exits the
                        ' Select, and the function then returns Nothing.
                        dsend = objthedll.FnXMLToDS(StrRet(1), "")
                        dsLoc = objthedll.FnXMLToDS(dsend.Tables(0).Rows(0)(0), "")
                        If dsLoc.Tables(0).Rows.Count <= 0 Then Exit Select
                        ' Fills the record-status entity values. FnFetchRecStat below may then
                        ' overwrite three of them.
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                        dss = New DataSet
                        ' FnFetchRecStat signals success with "1", not "-1". Its SendToEdit,
                        ' LstModBy and LstModDt then replace evRecModifiedStatus, evModifiedBy and
                        ' evModifiedDate. On any other result the earlier values stay.
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                        If StrLclRet(0) = "1" Then
                            dss = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dss.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dss.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dss.Tables(0).Rows(0)("LstModDt"))
                        End If
                        ' The reply is built from the pending screen rather than dsobj. Element 0
                        ' keeps the code that FnFetchFrmUnAuth returned.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsLoc, StrErrMsg)
                        Return StrRet
                    Else
                        ''''Fetching from DB Main Table

                        RtnArray = objdal.FnDEP_sLienDet_Sel(strunqid, strbrid, strprdid, stracctid, strgroupid)

                        '''''Checking the presence of record in main table based on the key fields 
                        If RtnArray(0) = "-1" Then
                            ' FnDEP_sLienDet_Sel returns three tables. Table 0 holds the lien rows
                            ' and is renamed ITEMDET for the grid, table 1 holds DepAmt and MatDt,
                            ' and table 2 holds LnAmt and ExpiryDt. Copies are taken because a
                            ' DataTable can belong to only one DataSet.
                            dsDep = objthedll.FnXMLToDS(RtnArray(1), "")
                            dtOthInstr = dsDep.Tables(0).Copy()
                            dsLoc.Tables.Add(dtOthInstr)
                            dsLoc.Tables(0).TableName = "ITEMDET"

                            dtOthInstr = dsDep.Tables(1).Copy()
                            dsInt.Tables.Add(dtOthInstr)

                            dtOthInstr = dsDep.Tables(2).Copy()
                            dsLon.Tables.Add(dtOthInstr)

                            ' Merges the tables by row position. On the first row, every column of
                            ' tables 1 and 2 is added to ITEMDET as an untyped String column. Each
                            ' row then copies its four values from the rows with the same index.
                            ' Tables 1 and 2 need at least as many rows as table 0 and no column
                            ' names already in ITEMDET, otherwise Rows or Columns.Add throws. With
                            ' two lien rows, rows 0 and 1 of each table are used.
                            For intCtr = 0 To dsLoc.Tables(0).Rows.Count - 1
                                For intCtr1 = 0 To dsInt.Tables(0).Columns.Count - 1
                                    If intCtr = 0 Then
                                        dsLoc.Tables("ITEMDET").Columns.Add(dsInt.Tables(0).Columns.Item(intCtr1).ColumnName)
                                    End If
                                Next
                                For intCtr2 = 0 To dsLon.Tables(0).Columns.Count - 1
                                    If intCtr = 0 Then
                                        dsLoc.Tables("ITEMDET").Columns.Add(dsLon.Tables(0).Columns.Item(intCtr2).ColumnName)
                                    End If
                                Next
                                dsLoc.Tables(0).Rows(intCtr)("DepAmt") = dsInt.Tables(0).Rows(intCtr)("DepAmt")
                                dsLoc.Tables(0).Rows(intCtr)("MatDt") = dsInt.Tables(0).Rows(intCtr)("MatDt")
                                dsLoc.Tables(0).Rows(intCtr)("LnAmt") = dsLon.Tables(0).Rows(intCtr)("LnAmt")
                                dsLoc.Tables(0).Rows(intCtr)("ExpiryDt") = dsLon.Tables(0).Rows(intCtr)("ExpiryDt")
                            Next
                            ' The merged grid is stored in TBLCONTROL.GrdLienDetails_GrdXml, the
                            ' field that FnSetToDB later reads back as the grid.
                            strxml = objthedll.FnXMLInAttrFrmt(dsLoc)
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml
                            objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            dssupd = New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                            If StrLclRet(0) = "1" Then
                                dssupd = objthedll.FnXMLToDS(StrLclRet(1), "")

                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dssupd.Tables(0).Rows(0)("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dssupd.Tables(0).Rows(0)("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dssupd.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)
                            dsLoc = objthedll.FnXMLToDS(StrRet(1), "")


                            'OMFeatureChange020411
                            dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = dsLoc.Tables(0).Rows(0)("BrName")
                            dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = dsLoc.Tables(0).Rows(0)("Prddesc")
                            dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = dsLoc.Tables(0).Rows(0)("AccountName")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            ' Assigning the Integer -1 stores the text "-1" in the String array.
                            StrRet(0) = -1
                            Return StrRet
                        Else
                            ' The main table has no record for the key: the method replies "1"
                            ' with message V017.
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            Return StrRet

                        End If
                    End If
                ' U shows the pending copy selected by HDU_PK_ID, which FnAssgnEvToStr read from
                ' the control table.
                Case "U"
                    ''''Fetching from UnAuth table
                    If strgroupid = "SHR" And _ParentMnuId <> "" Then
                        ' For child SHR screens, the pending ID is looked up by menu ID and
                        ' strScrMVal. It is then written into HDU_PK_ID, because the read below
                        ' takes the ID from that column.
                        StrLclRet = objdal.FnGetUnAuthorizedId(strunqid, strMnuID, strScrMVal)
                        If StrLclRet(0) = "-1" Then
                            strPKID = StrLclRet(1)
                            dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        End If
                    End If
                    ''''Check for the having availability of record to show in the UI
                    If strPKID = "-1" Then
                        ' This not-found case replies "0", whereas the N, M, V and H paths reply
                        ' "1" for theirs.
                        StrRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' FnGETUnAuth returns a wrapper whose first cell is the saved screen. dsobj is
                    ' replaced by the wrapper, and dsOthInst holds the screen that the reply
                    ' carries.
                    RtnArray = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(RtnArray(1), "")
                    dsOthInst = New DataSet
                    dsOthInst = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                    ' Refreshes the account keys from the pending screen so that FnFetchRecStat
                    ' reports on that record rather than on the request's keys.
                    strprdid = dsOthInst.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                    strbrid = dsOthInst.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                    stracctid = dsOthInst.Tables("SAM_tLienRefDet").Rows(0)("AcctID")

                    strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrid")
                    dss = New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                    If StrLclRet(0) = "1" Then
                        dss = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dss.Tables(0).Rows(0)("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dss.Tables(0).Rows(0)("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dss.Tables(0).Rows(0)("LstModDt"))
                    End If
                    strnewxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsOthInst, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strnewxml
                    Return StrRet
                ' V is a view-only load from the main table. Unlike N and M, a "-1" from
                ' FnRecValdtn is treated as a missing record and returns V017 with code "1". A "0"
                ' returns the validation message.
                Case "V"
                    dsInt = New DataSet : dsLon = New DataSet : dsDep = New DataSet : dsLoc = New DataSet
                    Dim dtOthInstr As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr, strgroupid)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' Same three-table read as N and M, but tables 1 and 2 are used only when
                    ' present under the default names Table1 and Table2.
                    RtnArray = objdal.FnDEP_sLienDet_Sel(strunqid, strbrid, strprdid, stracctid, strgroupid)
                    If RtnArray(0) = "-1" Then

                        dsDep = objthedll.FnXMLToDS(RtnArray(1), "")
                        dtOthInstr = dsDep.Tables(0).Copy()
                        dsLoc.Tables.Add(dtOthInstr)
                        dsLoc.Tables(0).TableName = "ITEMDET"

                        ' Contains checks the name that DataSet gives unnamed result tables.
                        ' Tables(1) is then read by position.
                        If dsDep.Tables.Contains("Table1") Then
                            dtOthInstr = dsDep.Tables(1).Copy()
                            dsInt.Tables.Add(dtOthInstr)
                        Else
                            FnAssignToDS(dsInt, "DepAmt", "")
                            FnAssignToDS(dsInt, "MatDt", "")
                        End If

                        If dsDep.Tables.Contains("Table2") Then
                            dtOthInstr = dsDep.Tables(2).Copy()
                            dsLon.Tables.Add(dtOthInstr)
                        Else
                            FnAssignToDS(dsLon, "LnAmt", "")
                            FnAssignToDS(dsLon, "ExpiryDt", "")
                        End If

                        For intCtr = 0 To dsLoc.Tables(0).Rows.Count - 1
                            For intCtr1 = 0 To dsInt.Tables(0).Columns.Count - 1
                                If intCtr = 0 Then
                                    dsLoc.Tables("ITEMDET").Columns.Add(dsInt.Tables(0).Columns.Item(intCtr1).ColumnName)
                                End If
                            Next
                            For intCtr2 = 0 To dsLon.Tables(0).Columns.Count - 1
                                If intCtr = 0 Then
                                    dsLoc.Tables("ITEMDET").Columns.Add(dsLon.Tables(0).Columns.Item(intCtr2).ColumnName)
                                End If
                            Next
                            dsLoc.Tables(0).Rows(intCtr)("DepAmt") = dsInt.Tables(0).Rows(intCtr)("DepAmt")
                            dsLoc.Tables(0).Rows(intCtr)("MatDt") = dsInt.Tables(0).Rows(intCtr)("MatDt")
                            dsLoc.Tables(0).Rows(intCtr)("LnAmt") = dsLon.Tables(0).Rows(intCtr)("LnAmt")
                            dsLoc.Tables(0).Rows(intCtr)("ExpiryDt") = dsLon.Tables(0).Rows(intCtr)("ExpiryDt")
                        Next
                        strxml = objthedll.FnXMLInAttrFrmt(dsLoc)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml

                        'Assign values to the entity column of Rec Status Screen Parameter1
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        dss = New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                        If StrLclRet(0) = "1" Then
                            dss = objthedll.FnXMLToDS(StrLclRet(1), "")

                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dss.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dss.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dss.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)

                        ' Same description fill as in N and M, using the shared ds field as
                        ' scratch space.
                        ds = objthedll.FnXMLToDS(StrRet(1), "")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = ds.Tables(0).Rows(0)("BrName")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = ds.Tables(0).Rows(0)("Prddesc")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = ds.Tables(0).Rows(0)("AccountName")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        StrRet(0) = -1

                        Return StrRet
                    Else
                        ' P019 is returned whenever the main-table read does not answer "-1".
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                ' H is a history view keyed by HDU_PK_ID. Here table 1 supplies DepAmt and MatDt
                ' and table 2 supplies LnAmt and ExpiryDt. They are merged into ITEMDET by row
                ' index, with the same row and column rules as in N and M.
                Case "H"
                    dsInt = New DataSet : dsLon = New DataSet : dsDep = New DataSet
                    Dim dtOthInstr As New DataTable
                    Dim dsHist As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    RtnArray = objdal.FnDEP_sLienDet_Sel_H(strunqid, strPKID, strgroupid)
                    If RtnArray(0) = "-1" Then
                        dsHist = objthedll.FnXMLToDS(RtnArray(1), "")
                        dtOthInstr = dsHist.Tables(0).Copy()
                        dsDep.Tables.Add(dtOthInstr)

                        dsDep.Tables(0).TableName = "ITEMDET"

                        dtOthInstr = dsHist.Tables(1).Copy()
                        dsLon.Tables.Add(dtOthInstr)

                        dtOthInstr = dsHist.Tables(2).Copy()
                        dsInt.Tables.Add(dtOthInstr)

                        For intCtr = 0 To dsDep.Tables(0).Rows.Count - 1

                            For intCtr1 = 0 To dsLon.Tables(0).Columns.Count - 1
                                If intCtr = 0 Then
                                    dsDep.Tables("ITEMDET").Columns.Add(dsLon.Tables(0).Columns.Item(intCtr1).ColumnName)
                                End If
                            Next
                            For intCtr2 = 0 To dsInt.Tables(0).Columns.Count - 1
                                If intCtr = 0 Then
                                    dsDep.Tables("ITEMDET").Columns.Add(dsInt.Tables(0).Columns.Item(intCtr2).ColumnName)
                                End If
                            Next
                            dsDep.Tables(0).Rows(intCtr)("DepAmt") = dsLon.Tables(0).Rows(intCtr)("DepAmt")
                            dsDep.Tables(0).Rows(intCtr)("MatDt") = dsLon.Tables(0).Rows(intCtr)("MatDt")
                            dsDep.Tables(0).Rows(intCtr)("LnAmt") = dsInt.Tables(0).Rows(intCtr)("LnAmt")
                            dsDep.Tables(0).Rows(intCtr)("ExpiryDt") = dsInt.Tables(0).Rows(intCtr)("ExpiryDt")
                        Next

                        strxml = objthedll.FnXMLInAttrFrmt(dsDep)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml

                        ' Status and descriptions use the keys taken from the request, not values
                        ' from the history rows.
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                        dssel = New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strbrid, strprdid, stracctid, strgroupid)
                        If StrLclRet(0) = "1" Then
                            dssel = objthedll.FnXMLToDS(StrLclRet(1), "")

                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dssel.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dssel.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dssel.Tables(0).Rows(0)("LstModDt"))
                        End If
                        'OMFeatureChange020411
                        StrRet = objdal.FnGetDesc(strunqid, strgroupid, strbrid, strprdid, stracctid)
                        ds = objthedll.FnXMLToDS(StrRet(1), "")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DBrID") = ds.Tables(0).Rows(0)("BrName")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DPrdID") = ds.Tables(0).Rows(0)("Prddesc")
                        dsobj.Tables("SAM_tLienRefDet").Rows(0)("DAcctID") = ds.Tables(0).Rows(0)("AccountName")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                ' G reopens a saved draft by HDU_PK_ID. The draft screen sits in the first cell.
                ' Its HDU_PK_ID is overwritten with the requested ID so that a later GC or GF save
                ' refers to this draft.
                Case "G"
                    'rereturn dsdraft as hidden fields are given as disabled
                    Dim opds As New DataSet
                    Dim dsdraft As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    RtnArray = objdraft.FnGetDraft(strunqid, strPKID)
                    opds = objthedll.FnXMLToDS(RtnArray(1), "")
                    dsdraft = objthedll.FnXMLToDS(opds.Tables(0).Rows(0)(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet

            End Select
        Catch
            Throw
        Finally
            ' Runs on every exit, including early Returns and rethrown exceptions.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Saves according to evOprtnTag. NC, GC and MC save the lien grid, NF and GF save drafts, A
    ''' approves a pending record and R rejects one. Each branch opens a ReadCommitted transaction,
    ''' sets TxnFlag and commits only when its status ends at "-1"; otherwise it rolls back.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
#Region "Local Variables"
        ' Overall outcome of the multi-step grid save. It starts at "-1", and any failing step
        ' sets "0", so one failure rolls back every earlier insert in the same transaction.
        Dim strFlgValue As String = "-1"
        Dim intCtr As Integer
        Dim strPtr As String
        Dim strchkapprove(2) As String
        Dim dsLoc As New DataSet
        Dim strRoleId As String
        Dim ActCode As String
        Dim ParentMval, Parent, Child, strGrid, StrDrtoGL As String
        Dim i, j As Integer
        Dim dt As New Date
        Dim strcodefrmt, ParentScrnMval As String
        Dim LienAcctID, Lienbrid, Lienprdid, IntAmt As String
        Dim dsFnExistChk, dsZeroChk, dsZeroSaveFlgChk As DataSet
        Dim dsHisSel As DataSet : Dim dsUnauth As DataSet
        Dim dsUnA() As String
        Dim GrdOmsInt, dtLnid, strOutXml As String
        Dim ApprvRet() As String
#End Region
        Try
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ''''Handling the data at the time of child insertion of main menu 
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            ' For child SHR screens, the parent key is BrId|CusID of the parent customer row, for
            ' example "01|C77". It is used to find or create the parent's pending record. In every
            ' other case the screen's own key is used.
            If strgroupid = "SHR" And _ParentMnuId <> "" Then
                ParentXML = _ParentXML
                dsparent = objthedll.FnXMLToDS(ParentXML, "")
                strParentMval = dsparent.Tables("CUS_tCusMst").Rows(0)("BrId") + "|" + dsparent.Tables("CUS_tCusMst").Rows(0)("CusID")
            Else
                strParentMval = strScrMVal
            End If
            Select Case strmode

                ' NC, GC and MC share one path. GC additionally deletes its draft at the end.
                Case "NC", "GC", "MC"
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Every call below passes strunqid, so it joins this transaction.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' "-1" leads to the insert path and "1" to the modify path. Any other value
                    ' skips both and returns the validation result unchanged. The Finally then
                    ' rolls back the open transaction because TxnFlag is still true.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr, strgroupid)

                    '' trying to insert value in Main table if no other error is present
                    If StrLclRet(0) = "-1" Then
                        '' Validates valid value or lookup fields

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        ' A result of 0 returns at once, and the Finally rolls the transaction
                        ' back. The comparison is numeric, so the text "0" matches it.
                        StrLclRet = objbl.FnRecordValidation(strunqid, XMLStr, strgroupid)

                        If StrLclRet(0) = 0 Then Return StrLclRet
                        Dim updDsOms As New DataSet
                        'OMFeatureChange060411
                        GrdOmsInt = dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml")
                        updDsOms = objthedll.FnXMLToDS(GrdOmsInt, "")
                        For intCtr = 0 To updDsOms.Tables(0).Rows.Count - 1
                            dtLnid = FuncGenLienID(strunqid, "LienID")
                            updDsOms.Tables(0).Rows(intCtr)("LienID") = dtLnid
                        Next
                        strGrid = objthedll.FnXMLInAttrFrmt(updDsOms)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strGrid
                        ' The screen snapshot now includes the generated LienIDs.
                        strscreenxml = objthedll.FnDSToXML(dsobj)


                        ' Key and audit columns are added to the grid copy and set on every row.
                        FnAssignToDS(updDsOms, "BrID", strbrid)
                        FnAssignToDS(updDsOms, "PrdID", strprdid)
                        FnAssignToDS(updDsOms, "AcctID", stracctid)

                        ' When the answer is "0", rows are stamped as approved by "Auto" at
                        ' strDtTime. Otherwise they wait for approval with SendToEdit "Y", and a
                        ' pending record is created further down.
                        strchkapprove = objuna.FnChkApprv(strunqid, strMnuID)
                        ''Check if AutoAuth is defined
                        If strchkapprove(0) = "0" Then
                            FnAssignToDS(updDsOms, "LstApprvdBy", "Auto")
                            FnAssignToDS(updDsOms, "LstApprvdDt", strDtTime)
                            FnAssignToDS(updDsOms, "Approve", "Y")
                            FnAssignToDS(updDsOms, "Reject", "N")
                            FnAssignToDS(updDsOms, "SendToEdit", "N")
                        Else
                            FnAssignToDS(updDsOms, "LstApprvdBy", "")
                            FnAssignToDS(updDsOms, "LstApprvdDt", "")
                            FnAssignToDS(updDsOms, "Approve", "N")
                            ' FnAssignToDS skips empty values, so this only ensures that a Reject
                            ' column exists.
                            FnAssignToDS(updDsOms, "Reject", "")
                            FnAssignToDS(updDsOms, "SendToEdit", "Y")
                        End If
                        FnAssignToDS(updDsOms, "CrtdDt", strDtTime)
                        FnAssignToDS(updDsOms, "CrtdBy", strUsrID)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(updDsOms)

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strOutXml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' Inserts the stamped grid into the main table. Any status other than "-1"
                        ' marks the save as failed. StrErrMsg is replaced by the returned message
                        ' rather than appended to.
                        StrLclRet = objdal.FnDEP_sLienDet_Ins(strunqid, strOutXml, AllowOverride, strgroupid)
                        StrErrMsg = StrLclRet(1)
                        If StrLclRet(0) <> "-1" Then strFlgValue = "0"

                        ''''Audit Trail And Un Auth Insert
                        dsnew = objthedll.FnXMLToDS(strGrid, "")
                        ' The pending copy is built from strGrid, the grid with LienIDs but
                        ' without the approval and audit stamps, and every row's GrdRecStatus is
                        ' set to "U". strGrid is then reused to hold the whole screen as XML.
                        For intCtr = 0 To dsnew.Tables(0).Rows.Count - 1
                            dsnew.Tables(0).Rows(intCtr)("GrdRecStatus") = "U"
                        Next
                        strGrid = objthedll.FnXMLInAttrFrmt(dsnew)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strGrid
                        strGrid = objthedll.FnDSToXML(dsobj)

                        ' Pending records are written only when the menu requires approval.
                        If strchkapprove(0) <> "0" Then
                        'Handling the data at the time of child insertion of main menu
                        If _ParentMnuId <> "" Then
                            ' If the parent has no pending record ("0"), the parent screen is
                            ' stored first, and the child's record is inserted only when that
                            ' succeeds. If the parent already has one, only the child's record is
                            ' inserted. Any result other than "-1" marks the save as failed.
                            dsUnA = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid)
                            If dsUnA(0) = "0" Then
                                dsUnA = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                If dsUnA(0) = "-1" Then
                                    dsUnA = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strGrid)
                                    If dsUnA(0) <> "-1" Then strFlgValue = "0"
                                Else
                                    strFlgValue = "0"
                                End If
                            Else
                                dsUnA = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strGrid)
                                If dsUnA(0) <> "-1" Then strFlgValue = "0"
                            End If
                        Else
                            dsUnA = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strGrid)
                            If dsUnA(0) <> "-1" Then strFlgValue = "0"
                        End If
                        End If

                        ' For GC, the draft that opened the screen is deleted in the same
                        ' transaction, so a failed save keeps the draft.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strFlgValue = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                            End If
                        End If

                        ' A single flag decides commit or rollback for the main insert, the
                        ' pending records and the draft deletion together.
                        If strFlgValue = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            StrLclRet(0) = "-1"
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrLclRet(0) = "0"
                            TxnFlag = False
                        End If
                        ' The reply carries dsobj, whose grid now has the "U" statuses.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ElseIf StrLclRet(0) = "1" Then

                        '' to handle child validation check

                        If StrLclRet(0) = 0 Then StrLclRet(0) = "0" : StrLclRet(1) = dsUnA(1) : Return StrLclRet

                        ' Modify path. Only rows whose GrdRecStatus is "NI" get a new LienID;
                        ' existing rows keep theirs.
                        GrdOmsInt = dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml")

                        dsLoc = objthedll.FnXMLToDS(GrdOmsInt, "")
                        For intCtr = 0 To dsLoc.Tables(0).Rows.Count - 1
                            If dsLoc.Tables(0).Rows(intCtr)("GrdRecStatus") = "NI" Then
                                dtLnid = FuncGenLienID(strunqid, "LienID")
                                dsLoc.Tables(0).Rows(intCtr)("LienID") = dtLnid
                            End If
                        Next
                        strGrid = objthedll.FnXMLInAttrFrmt(dsLoc)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strGrid
                        strscreenxml = objthedll.FnDSToXML(dsobj)
                        ''''Checking for approval mode
                        strchkapprove = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Without approval, changes go straight to the main table through
                        ' FnDEP_sLienDet_Upd. FnAssignToDS sets a column on every row. So when any
                        ' row is "NI", the approval and creation stamps inside the loop are
                        ' applied to all rows.
                        If strchkapprove(0) = "0" Then
                            FnAssignToDS(dsLoc, "LstModBy", strUsrID)
                            FnAssignToDS(dsLoc, "LstModDt", strDtTime)
                            FnAssignToDS(dsLoc, "BrID", strbrid)
                            FnAssignToDS(dsLoc, "PrdID", strprdid)
                            FnAssignToDS(dsLoc, "AcctID", stracctid)
                            For intCtr = 0 To dsLoc.Tables(0).Rows.Count - 1
                                If dsLoc.Tables(0).Rows(intCtr)("GrdRecStatus") = "NI" Then
                                    FnAssignToDS(dsLoc, "LstApprvdBy", "Auto")
                                    FnAssignToDS(dsLoc, "LstApprvdDt", strDtTime)
                                    FnAssignToDS(dsLoc, "Approve", "Y")
                                    FnAssignToDS(dsLoc, "Reject", "N")
                                    FnAssignToDS(dsLoc, "SendToEdit", "N")
                                    FnAssignToDS(dsLoc, "BrID", strbrid)
                                    FnAssignToDS(dsLoc, "PrdID", strprdid)
                                    FnAssignToDS(dsLoc, "AcctID", stracctid)
                                    FnAssignToDS(dsLoc, "CrtdDt", strDtTime)
                                    FnAssignToDS(dsLoc, "CrtdBy", strUsrID)
                                End If
                            Next


                            GrdOmsInt = objthedll.FnXMLInAttrFrmt(dsLoc)
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = GrdOmsInt
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrLclRet = objdal.FnDEP_sLienDet_Upd(strunqid, XMLStr, AllowOverride, strgroupid)
                            If StrLclRet(0) <> "-1" Then strFlgValue = "0" : StrErrMsg = StrLclRet(1)
                        Else
                            ' With approval, all rows are marked unapproved and sent to edit, then
                            ' written through FnDEP_sLienDet_Ins. If no pending record exists
                            ' ("0"), one is created, following the same parent rules as the insert
                            ' path. Otherwise the existing record is updated with FnUpdateUnAuth.
                            dsUnA = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                            FnAssignToDS(dsLoc, "Approve", "N")
                            FnAssignToDS(dsLoc, "Reject", "N")
                            FnAssignToDS(dsLoc, "SendToEdit", "Y")
                            FnAssignToDS(dsLoc, "BrID", strbrid)
                            FnAssignToDS(dsLoc, "PrdID", strprdid)
                            FnAssignToDS(dsLoc, "AcctID", stracctid)
                            FnAssignToDS(dsLoc, "CrtdDt", strDtTime)
                            FnAssignToDS(dsLoc, "CrtdBy", strUsrID)

                            If dsUnA(0) = "0" Then
                                GrdOmsInt = objthedll.FnXMLInAttrFrmt(dsLoc)
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = GrdOmsInt
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                StrLclRet = objdal.FnDEP_sLienDet_Ins(strunqid, XMLStr, AllowOverride, strgroupid)
                                If StrLclRet(0) <> "-1" Then strFlgValue = "0" : StrErrMsg = StrLclRet(1)

                                ''''Audit Trail And Un Auth Insert
                                dsnew = objthedll.FnXMLToDS(strGrid, "")
                                ' Same "U"-status pending copy as on the insert path, built from
                                ' the grid that has the new LienIDs.
                                For intCtr = 0 To dsnew.Tables(0).Rows.Count - 1
                                    dsnew.Tables(0).Rows(intCtr)("GrdRecStatus") = "U"
                                Next
                                strGrid = objthedll.FnXMLInAttrFrmt(dsnew)
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strGrid
                                strGrid = objthedll.FnDSToXML(dsobj)

                                'Handling the data at the time of child insertion of main menu
                                If _ParentMnuId <> "" Then
                                    dsUnA = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid)
                                    If dsUnA(0) = "0" Then
                                        dsUnA = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strParentMval, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                        If dsUnA(0) = "-1" Then
                                            dsUnA = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strGrid)
                                            If dsUnA(0) <> "-1" Then strFlgValue = "0"
                                        Else
                                            strFlgValue = "0"
                                        End If
                                    Else
                                        dsUnA = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strGrid)
                                        If dsUnA(0) <> "-1" Then strFlgValue = "0"
                                    End If
                                Else
                                    dsUnA = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strGrid)
                                    If dsUnA(0) <> "-1" Then strFlgValue = "0"
                                End If

                            Else
                                GrdOmsInt = objthedll.FnXMLInAttrFrmt(dsLoc)
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = GrdOmsInt
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                                StrLclRet = objdal.FnDEP_sLienDet_Ins(strunqid, XMLStr, AllowOverride, strgroupid)
                                If StrLclRet(0) <> "-1" Then strFlgValue = "0" : StrErrMsg = StrLclRet(1)

                                ''''Audit Trail And Un Auth Insert
                                dsnew = objthedll.FnXMLToDS(strGrid, "")
                                For intCtr = 0 To dsnew.Tables(0).Rows.Count - 1
                                    dsnew.Tables(0).Rows(intCtr)("GrdRecStatus") = "U"
                                Next
                                strGrid = objthedll.FnXMLInAttrFrmt(dsnew)
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strGrid
                                strGrid = objthedll.FnDSToXML(dsobj)

                                ' The pending record is updated only when the main-table insert
                                ' answered "-1".
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strGrid, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then strFlgValue = "0"

                                End If

                            End If
                        End If
                        If strFlgValue = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            ' P001 is appended only when the modify path commits.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    Return StrLclRet

                ' NF saves strscreenxml, the screen as parsed from the request, as a new draft
                ' keyed by menu ID and strScrMVal. GF updates the draft named by HDU_PK_ID. Both
                ' reply with P005 on success and P026 otherwise.
                Case "NF"
                    Dim dsDraft As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"

                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrRet

                ' The draft update runs inside its own transaction and commits only on "-1".
                Case "GF"
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"

                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        Return StrRet
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        Return StrRet
                    End If
                ' FnApprove answers "1" with a row whose column 0 holds the pending screen XML and
                ' whose other columns hold approval values. Those values are copied onto every
                ' grid row. The main table is then updated and the pending record deleted. Codes 2
                ' to 5 map to P014, P007, V040 and P008.
                Case "A"
                    Dim dsmain, dsunauthdup, dsltest As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ApprvRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If ApprvRet(0) = "1" Then

                        dsmain = objthedll.FnXMLToDS(ApprvRet(1), "")
                        dsunauthdup = objthedll.FnXMLToDS(dsmain.Tables(0).Rows(0)(0), "")
                        dsltest = dsunauthdup.Copy()

                        'OMFeatureChange060411
                        GrdOmsInt = dsltest.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml")
                        dsLoc = objthedll.FnXMLToDS(GrdOmsInt, "")
                        ' Starts at column 1 to skip the embedded screen in column 0. Each
                        ' remaining column name becomes a grid column through FnAssignToDS.
                        For i = 1 To dsmain.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsLoc, dsmain.Tables(0).Columns(i).ToString, dsmain.Tables(0).Rows(0)(i))
                        Next

                        FnAssignToDS(dsLoc, "BrID", strbrid)
                        FnAssignToDS(dsLoc, "PrdID", strprdid)
                        FnAssignToDS(dsLoc, "AcctID", stracctid)

                        strOutXml = objthedll.FnXMLInAttrFrmt(dsLoc)
                        dsltest.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strOutXml
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsltest, StrErrMsg)
                        StrLclRet = objdal.FnDEP_sLienDet_Upd(strunqid, XMLStr, AllowOverride, strgroupid)
                        ' The pending record is deleted only after the update succeeds, and both
                        ' steps share the transaction. P003 follows when both succeed, E014
                        ' otherwise.
                        If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" Then strPtr = "P003" Else strPtr = "E014"
                    ElseIf ApprvRet(0) = "2" Then
                        strPtr = "P014"
                    ElseIf ApprvRet(0) = "3" Then
                        strPtr = "P007"
                    ElseIf ApprvRet(0) = "4" Then
                        strPtr = "V040"
                    ElseIf ApprvRet(0) = "5" Then
                        strPtr = "P008"
                    End If
                    ' Any answer other than "1" forces a rollback even though nothing has been
                    ' written.
                    If ApprvRet(0) <> "1" Then StrLclRet(0) = "0"

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strPtr, "PROCESS", objthedll.FNReadResource(strPtr, strlang, "MSG"), "")

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' FnReject marks the pending record. The grid rows are then stamped Approve "N",
                ' Reject "Y" and SendToEdit "N", and they are written to the main table only when
                ' the reject answered "-1".
                Case "R"
                    Dim dsmain As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ' This copy is taken before the grid is restamped and TBLCONTROLDEF removed,
                    ' so the reply shows the screen as it was received.
                    dsmain = dsobj.Copy()
                    ds = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml"), "")
                    strxml = objthedll.FnDSToXML(ds)

                    FnAssignToDS(ds, "Approve", "N")
                    FnAssignToDS(ds, "Reject", "Y")
                    FnAssignToDS(ds, "SendToEdit", "N")
                    FnAssignToDS(ds, "BrID", strbrid)
                    FnAssignToDS(ds, "PrdID", strprdid)
                    FnAssignToDS(ds, "AcctID", stracctid)

                    strxml = objthedll.FnXMLInAttrFrmt(ds)
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdLienDetails_GrdXml") = strxml
                    'drop TBLCONTROLDEF table from dsobj to avoid rejection error
                    dsobj.Tables.Remove("TBLCONTROLDEF")

                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If StrLclRet(0) = "-1" Then StrLclRet = objdal.FnDEP_sLienDet_Upd(strunqid, strxml, AllowOverride, strgroupid)

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmain, StrErrMsg)

                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmain, StrErrMsg)
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrLclRet
            End Select
        Catch
            Throw
        Finally
            ' Rolls back whenever a branch left the transaction open, such as the early Return
            ' after FnRecordValidation or an exception.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)


        End Try

    End Function
    ''' <summary>
    ''' Only the tag "D" deletes. It removes the pending records for the key and then the lien rows,
    ''' in one transaction. Element 0 is "-1" unless the delete failed. Other tags leave the
    ''' transaction open for the Finally to roll back, and they still return "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal allowoverride As Boolean = False)
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            strxml = objthedll.FnDSToXML(dsobj)
            Select Case strmode
                Case "D"
                    ''''Regular Deletion operation
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Two checks gate the delete. FnLienAppChk runs first, and FnLienseditChk runs
                    ' when it does not answer "-1". Only a "-1" from either lets the delete
                    ' proceed; otherwise V099 is added and the transaction rolls back.
                    StrLclRet(0) = objdal.FnLienAppChk(strunqid, strbrid, strprdid, stracctid, strgroupid)
                    If StrLclRet(0) = "-1" Then
                        ' Pending records go first and main rows second. If FnDelLien fails, its
                        ' message is kept and the status set to "0", which rolls back both
                        ' deletes.
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelLien(strunqid, strbrid, strprdid, stracctid, strgroupid, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnLienseditChk(strunqid, strbrid, strprdid, stracctid, strgroupid)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelLien(strunqid, strbrid, strprdid, stracctid, strgroupid, strlang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strlang, "MSG"), "")
                        End If
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        ' This is the only place in the method that sets the reply code to "0".
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
            End Select
            ' The reply carries dsobj as received, together with the accumulated messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function


    ''' Handle Page Ini, For Fetching Additional Info which shud be displayed on the 
    ''' Window by Default (Before user Querying)
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal allowoverride As Boolean = False) As String()

        ' Builds the default screen before any query. It parses the request itself instead of
        ' calling FnAssgnEvToStr, so only screen, menu, timestamp and user IDs are set. It then
        ' fills the control and lien tables with the group ID, operating branch and business date
        ' and replies "-1".
        Try


            Dim dsInit As New DataSet
            Dim dblan As New DataSet
            ' strgroupid is a local here, so the field of the same name keeps its earlier value.
            Dim strOpBRDate, strvaldmsg, strgroupid As String
            Dim LocStrRet(2) As String

            dsInit.DataSetName = "DETAIL"



            ''''Assigning the Entity Column values to Local variables
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsInit, StrErrMsg, _ScrXmlSchema)

            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")

            strconn = objconfig.GetCnStr
            ' Uses the same key format as FnAssgnEvToStr; for example, user "U1", menu "M5" and
            ' timestamp "T9" give "U1M5T9".
            strunqid = strUsrID & strMnuID & strDtTime
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            ' Returns the group ID to the client in TBLCONTROL.Scrid.
            dsInit.Tables("TBLCONTROL").Rows(0)("Scrid") = strgroupid
            dsInit.Tables("TBLCONTROL").Rows(0)("OpBrId") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsInit.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ' Branch defaults to the user's branch, and both lien dates default to the business
            ' date.
            dsInit.Tables("SAM_tLienRefDet").Rows(0)("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsInit.Tables("SAM_tLienRefDet").Rows(0)("LienMrkDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            dsInit.Tables("SAM_tLienRefDet").Rows(0)("LienCancDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            LocStrRet(0) = "-1"
            LocStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInit, StrErrMsg)

            Return LocStrRet

        Catch
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Handles a control event. When the lien account field TXTLienAcctID is changed to a non-empty
    ''' value, it fetches amounts and dates by group and stops with V002 when a fetch answers "-1".
    ''' It then fills the lien account's descriptions. LienMrkDt is always reset to the business
    ''' date, and otherwise the updated screen is returned with "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal allowoverride As Boolean = False)
        Try
            Dim dsoms As New DataSet

            Dim resStr As String
            Dim strdobfrmt As String
            Dim ArrRetVal() As String
            Dim dsOms1 As New DataSet
            Dim dscashdet As DataSet
            Dim strLienAcid, strbrid1, strprdid1 As String

            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)


            ' Parses the request again into the shared ds field, which this method edits and
            ' returns. dsobj from FnAssgnEvToStr is overwritten later by the description lookup.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            Dim strdtfrmt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strdtfrmt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strLienAcid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")

            objDATxn.FuncCreateConnection(strunqid, strconn)
            strgroupid = objdal.FnFetchGroupID(strunqid, strScrID)
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ds.Tables("SAM_tLienRefDet").Rows(0)("LienMrkDt") = strdtfrmt

            If ctrlname = "TXTLienAcctID" AndAlso strLienAcid <> "" Then
                ' For DEP and SHR, deposit amount and maturity come from the screen's own account,
                ' and loan amount and expiry from the lien account. In these fetches "-1" is the
                ' failing case, which replies "0" with V002.
                If strgroupid = "DEP" Or strgroupid = "SHR" Then
                    strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                    strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                    strLienAcid = ds.Tables("SAM_tLienRefDet").Rows(0)("AcctID")
                    StrRet = objdal.FnFetchDepAmt(strunqid, strbrid, strprdid, strLienAcid, strgroupid)
                    If StrRet(0) = "-1" Then
                        Dim strlbl As String
                        Dim strres As String
                        Dim strerrres As String
                        ' FnAssgnMsgParam puts the AcctID caption from ScrXmlCaption into the V002
                        ' text, so the message names the field.
                        strlbl = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tLienRefDet", "AcctID")
                        strres = objthedll.FNReadResource("V002", strlang, "MSG")
                        strerrres = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strlbl, strres)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrres, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "0"

                        Return StrLclRet
                    Else
                        ' Values go into DEP_tDepAcctMst and LON_tInstEnt, which the screen XML
                        ' must already contain, each with a row.
                        dsnew = objthedll.FnXMLToDS(StrRet(1), "")
                        ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") = dsnew.Tables(0).Rows(0)("DepAmt")
                        ds.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") = dsnew.Tables(0).Rows(0)("MatDt")

                    End If
                    StrRet(0) = "-1"
                    ' The lien account keys now replace the account keys in the shared strbrid and
                    ' strprdid fields.
                    strLienAcid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")
                    strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienBrID")
                    strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienPrdID")

                    StrRet = objdal.FnFetchLonAmt(strunqid, strbrid, strprdid, strLienAcid, strgroupid)
                    If StrRet(0) = "-1" Then
                        Dim strlbl As String
                        Dim strres As String
                        Dim strerrres As String
                        strlbl = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tLienRefDet", "LienAcctID")
                        strres = objthedll.FNReadResource("V002", strlang, "MSG")
                        strerrres = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strlbl, strres)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrres, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    Else
                        dsoms = objthedll.FnXMLToDS(StrRet(1), "")
                        ds.Tables("LON_tInstEnt").Rows(0)("LnAmt") = dsoms.Tables(0).Rows(0)("LnAmt")
                        ds.Tables("LON_tInstEnt").Rows(0)("ExpiryDt") = dsoms.Tables(0).Rows(0)("ExpiryDt")
                    End If

                ElseIf strgroupid = "LON" Or strgroupid = "INT" Then
                    ' For LON and INT, FnFetchDepAmt only checks the screen account, and its
                    ' amounts are not copied. When the first table's PRDID is "735" or "70",
                    ' DepAmt and MatDt come from the lien account through FnFetchLienDepAmt.
                    strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("BrID")
                    strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("PrdID")
                    strLienAcid = ds.Tables("SAM_tLienRefDet").Rows(0)("AcctID")
                    StrRet = objdal.FnFetchDepAmt(strunqid, strbrid, strprdid, strLienAcid, strgroupid)
                    If StrRet(0) = "-1" Then
                        Dim strlbl As String
                        Dim strres As String
                        Dim strerrres As String
                        strlbl = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tLienRefDet", "AcctID")
                        strres = objthedll.FNReadResource("V002", strlang, "MSG")
                        strerrres = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strlbl, strres)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrres, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If
                    Dim lienac As String
                    Dim lienbr As String
                    Dim lienpr As String
                    lienac = ds.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")
                    lienbr = ds.Tables("SAM_tLienRefDet").Rows(0)("LienBrID")
                    lienpr = ds.Tables("SAM_tLienRefDet").Rows(0)("LienPrdID")
                    If ds.Tables(0).Rows(0)("PRDID") = "735" Or ds.Tables(0).Rows(0)("PRDID") = "70" Then
                        ' This V002 message uses the plain text, without a field caption.
                        StrRet = objdal.FnFetchLienDepAmt(strunqid, lienbr, lienpr, lienac, strgroupid)
                        If StrRet(0) = "-1" Then
                            Dim strres As String
                            strres = objthedll.FNReadResource("V002", strlang, "MSG")

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strres, "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        Else
                            dscashdet = objthedll.FnXMLToDS(StrRet(1), "")
                            ds.Tables("DEP_tDepAcctMst").Rows(0)("DepAmt") = dscashdet.Tables(0).Rows(0)("DepAmt")
                            ds.Tables("DEP_tDepAcctMst").Rows(0)("MatDt") = dscashdet.Tables(0).Rows(0)("MatDt")
                        End If

                    End If
                End If
            End If

1:
            ' Copies the lien branch, product and account descriptions into DLienBrID, DLienPrdID
            ' and DLienAcctID, taken from the first row of the lookup.
            If ctrlname = "TXTLienAcctID" AndAlso strLienAcid <> "" Then
                strbrid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienBrID")
                strprdid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienPrdID")
                strLienAcid = ds.Tables("SAM_tLienRefDet").Rows(0)("LienAcctID")
                StrRet = objdal.FnGetLienDesc(strunqid, strbrid, strprdid, strLienAcid)
                ' dsobj is replaced by the description result and no longer holds the screen
                ' afterwards.
                dsobj = objthedll.FnXMLToDS(StrRet(1), "")
                ds.Tables("SAM_tLienRefDet").Rows(0)("DLienBrID") = dsobj.Tables(0).Rows(0)("BrName")
                ds.Tables("SAM_tLienRefDet").Rows(0)("DLienPrdID") = dsobj.Tables(0).Rows(0)("Prddesc")
                ds.Tables("SAM_tLienRefDet").Rows(0)("DLienAcctID") = dsobj.Tables(0).Rows(0)("AccountName")
            End If
            If ctrlname = "btnHidden" And Eventname = "ServerClick" Then
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            End If
            ' The reply is rebuilt here in every case, so the btnHidden branch does not change the
            ' result.
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function
    ''''''''''''''' Procedure for task group ''''''''''''''''''''''''''''
    Public Function FnTaskGroup(ByRef dsTask As DataSet _
                , ByVal CtlID As String _
            , Optional ByVal yRnEnable As Char = Nothing _
            , Optional ByVal yRnVisible As Char = Nothing _
            , Optional ByVal yRnReadOnly As Char = Nothing _
            , Optional ByVal yRnRowHide As Char = Nothing _
            , Optional ByVal yRnClearCtl As Char = Nothing _
            , Optional ByVal FocusToCtlID As String = Nothing _
            , Optional ByVal IsNewDataRow As Boolean = False _
                )

        ' Writes one control instruction into TBLOMTASK. By default the last existing row is
        ' overwritten; with IsNewDataRow a row is appended first. With 3 rows the target is index
        ' 2, or a new index 3. An empty table with IsNewDataRow False gives index -1, and Rows(-1)
        ' throws.
        Try

            Dim nRowCount As Integer

            nRowCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then

                nRowCount = nRowCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= nRowCount Then

                    Dim dr As DataRow
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(nRowCount)("CTLID") = CtlID
            ' An unset Char option equals Nothing (character code zero). It is written as ""
            ' rather than left alone, so every call rewrites all six columns.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("CLEARCTL") = ""
            End If

            ' For a String, VB treats Nothing and "" as equal here, so an empty FocusToCtlID also
            ' writes "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRowCount)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the XML of the list DataSet that objsys.FnRtnListItem produces for strPurpose. The
    ''' key here is built from user, screen ID and timestamp, unlike the menu ID used elsewhere, and
    ''' this method opens no connection.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim strqlist As New DataSet
        objxmlmsg.FuncGetXMLString(strxml, colnEntVar, strqlist, StrErrMsg, _ScrXmlSchema)

        Try
            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")

            strunqid = strUsrID & strScrID & strDtTime
            ' The DataSet parsed from the request is discarded and replaced by the returned list.
            strqlist = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

            Dim StrSampleXML As String = objthedll.FnDSToXML(strqlist)
            Return StrSampleXML
        Catch
            Throw
        End Try

    End Function
    ''''''''''''''Function to Generate Lien ID using Sequence''''''''''
    Private Function FuncGenLienID(ByVal strunqid As String, ByVal strPurpose As String) As String
        ' Reads the next value for the purpose from the sequence generator, passes it to
        ' SetNextValue and returns the Value from that second answer. If the first answer has no
        ' table or no row, the function ends without assignment and returns Nothing, and callers
        ' then write that into LienID.
        Try
            Dim dsLoc, dsSeq As DataSet
            Dim strValue As String

            dsLoc = New DataSet
            dsSeq = New DataSet

            With objSeqGen
                dsLoc = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                If dsLoc.Tables.Count > 0 Then

                    If dsLoc.Tables(0).Rows.Count > 0 Then
                        strValue = dsLoc.Tables(0).Rows(0)("Value")

                        dsSeq = objthedll.FnXMLToDS(.SetNextValue(strunqid, strValue, strPurpose, "", ""), "")

                        FuncGenLienID = dsSeq.Tables(0).Rows(0)("Value")
                        Exit Function
                    End If

                End If


            End With

        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Parses the request twice. The first pass, with the schema, fills colnEntVar and DS. The
    ''' second fills dsTemp, whose first row carries the event header. Header values and the account
    ''' keys from DS's first table are copied into fields that all later steps use. DS needs a first
    ''' table with BrID, PrdID, AcctID and DAcctID and a TBLCONTROLDEF with HDU_PK_ID, otherwise
    ''' these reads throw.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' Assigning a new DataSet through ByRef replaces the caller's dsobj.
            DS = New DataSet
            Dim dsTemp As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsTemp, DS, StrErrMsg)
            strScrID = dsTemp.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsTemp.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsTemp.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsTemp.Tables(0).Rows(0).Item("evMnuId")
            strDtTime = dsTemp.Tables(0).Rows(0).Item("evDateTime")
            strlang = dsTemp.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            ' The connection key; for example, user "U1", menu "M5" and timestamp "T9" give
            ' "U1M5T9".
            strunqid = strUsrID & strMnuID & strDtTime
            strconn = objconfig.GetCnStr
            strprdid = DS.Tables(strTblName).Rows(0)("PrdID")
            strbrid = DS.Tables(strTblName).Rows(0)("BrID")
            stracctid = DS.Tables(strTblName).Rows(0)("AcctID")
            ' For example, BrID "01", PrdID "20" and AcctID "1001" give "01|20|1001", the key for
            ' pending records and drafts.
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("PrdID") + "|" + DS.Tables(strTblName).Rows(0)("AcctID")
            ' The account description becomes the display text stored with pending records and
            ' drafts.
            strdispfld = DS.Tables(strTblName).Rows(0)("DAcctID")
            strscreenxml = objthedll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = dsTemp.Tables(0).Rows(0).Item("evBrId")
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns an empty TBLOMTASK table with the seven String columns that FnTaskGroup fills.
    ''' </summary>
    Private Function FnClearTask() As DataTable
        Dim dtTemp As New DataTable
        Try
            Dim colsTask As DataColumnCollection = dtTemp.Columns
            colsTask.Add("CTLID", Type.GetType("System.String"))
            colsTask.Add("ENABLE", Type.GetType("System.String"))
            colsTask.Add("VISIBLE", Type.GetType("System.String"))
            colsTask.Add("READONLY", Type.GetType("System.String"))
            colsTask.Add("ROWHIDE", Type.GetType("System.String"))
            colsTask.Add("CLEARCTL", Type.GetType("System.String"))
            colsTask.Add("FOCUSTOCTRL", Type.GetType("System.String"))
            colsTask = Nothing
            dtTemp.TableName = "TBLOMTASK"
            Return dtTemp
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Captions that FnReadCaption reads for field labels in V002 messages. They are also copied to
    ''' the business object before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Dim strxml As String = _ScrXmlCaption
            Return strxml
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds ItmName as a String column to the first table if it is missing, then sets ItmVal on
    ''' every row. An empty or Nothing ItmVal writes nothing and only guarantees the column. A
    ''' DataSet with no tables makes Tables(0) throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim idx As Integer
        Try
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))

            For idx = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(idx).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Schema used when parsing requests and copied to objbl and objdal before validation, inserts
    ''' and updates. It must be set before any public method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Dim strxml As String = _ScrXmlSchema
            Return strxml
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            Dim strxml As String = _ParentScrId
            Return strxml
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value turns on parent handling: SHR key substitution on fetch and parent
    ''' pending-record creation on save.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Dim strxml As String = _ParentMnuId
            Return strxml
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' The parent screen's XML. The customer and share-account rows are read from it, and it is
    ''' stored as the parent's pending record when one is created.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Dim strxml As String = _ParentXML
            Return strxml
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
End Class
End Namespace
