Imports System.Data
Imports System.Xml
Imports THEMEPROCBS.DAL_DEPOSITS
Imports THEMEPROCBS.BL_DEPOSITS
Imports THEMEPROCBS
Imports THEMEPROCBSFRW
Imports System.Collections.ObjectModel
Imports TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTUserSettings
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.CBS_Config


Namespace OM_DEPOSITS
''' <summary>
''' Drives the product charge screen: each public method takes the screen XML, rebuilds the shared
''' fields through FnAssgnEvToStr, works in the mode named by evOprtnTag, and returns a string
''' array. Element 0 of that array is the status, "-1" on success, and element 1 is the screen XML
''' rebuilt with the accumulated messages. The screen calls FnInitPage, FnFetchFrmDB,
''' FnCallFrmUIEvent, FnSetToDB and FnDeleteFrmDB. Pending approvals go through objuna, keyed by
''' menu id and strScrMVal. Drafts go through objdraft, keyed by HDU_PK_ID.
''' </summary>
Public Class OM_ProdCharges
#Region "Variables"
    '********** String Variables in order of the call  ******************

    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Screen schema and caption, set through the ScrXmlSchema and ScrXmlCaption properties. The
    ''' schema is used when parsing incoming XML into colnEntVar, and both values are copied onto
    ''' objbl before every validation call.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Request timestamp taken from evDateTime. It is stamped into CrtdDt, LstModDt and LstApprvdDt
    ''' and passed to the draft and pending-approval calls.
    ''' </summary>
    Dim strDtTime As String
    ''' <summary>
    ''' Connection string read from objconfig.GetCnStr on every FnAssgnEvToStr call.
    ''' </summary>
    Dim strconn As String
    ''' <summary>
    ''' Key under which objDATxn opens the connection and transaction. FnAssgnEvToStr builds it as
    ''' user &amp; menu &amp; datetime, so "U1", "M9" and "T1" give "U1M9T1". Every begin, commit,
    ''' rollback and close in one request must use this same value.
    ''' </summary>
    Dim strunqid As String
    ''' <summary>
    ''' Shared result array. Dim StrRet(2) gives indexes 0 to 2, but only 0 (status) and 1 (XML) are
    ''' used. It is an instance field, so FnSetToDB and FnDeleteFrmDB reset element 0 to "-1" before
    ''' each run.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    ''' <summary>
    ''' Scratch result of the bl, dal and objuna calls. FnSetToDB also reuses it as its returned
    ''' array.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim struniqueid As String
    ''' <summary>
    ''' Operation tag (evOprtnTag) that picks the Select Case branch in FnFetchFrmDB, FnSetToDB and
    ''' FnDeleteFrmDB.
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy As String
    ''' <summary>
    ''' Composite record key "PrdID|CyID|ChrgID", for example "P1|INR|C2". It identifies the record
    ''' in every pending-approval call.
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Holds the column name "PrdID" itself rather than a value, because it is read from the
    ''' Columns collection.
    ''' </summary>
    Dim strKyFlds As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF, the key for draft fetch, update and delete and for
    ''' FnGETUnAuth. "-1" makes mode U report V017.
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' Name of the first table of the screen dataset. The PrdID, CyID, ChrgID and DChrgID values
    ''' are read from it.
    ''' </summary>
    Dim strTblName As String
    '****************************************************
    Dim stropbrid As String
    ''' <summary>
    ''' Value of DChrgID, passed as the display field whenever a draft or pending-approval entry is
    ''' written.
    ''' </summary>
    Dim strdispfld As String
    Dim strMnuID As String
    ''' <summary>
    ''' Browser language (evUsrBrwLang) used by every FNReadResource message lookup.
    ''' </summary>
    Dim strLang As String
    Dim strxml As String
    ''' <summary>
    ''' The whole screen dataset serialized by FnAssgnEvToStr. Modes NF and GF store this snapshot
    ''' as the draft.
    ''' </summary>
    Dim strscreenxml As String
    ''' <summary>
    ''' Record key parts refreshed from the first screen table on every FnAssgnEvToStr call. Mode U
    ''' overwrites them with the keys of the stored pending record.
    ''' </summary>
    Dim strprdid As String
    Dim strcyid As String
    ''' <summary>
    ''' In mode H, HDU_PK_ID used as the link into charge history.
    ''' </summary>
    Dim strlinkid As String
    Dim strsel() As String
    '****************************************************

    '***************** Datasets Used ********************
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colln As Collection
    Dim dsun As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Main screen dataset. FnAssgnEvToStr replaces it with a fresh parse on each call, and
    ''' FnFetchFrmDB mode U replaces it with the pending-approval result.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsdraft As New DataSet
    ''' <summary>
    ''' Shared scratch dataset. FnFetchFrmDB mode M uses it for the pending copy, and
    ''' FnCallFrmUIEvent parses the screen into it.
    ''' </summary>
    Dim ds As New DataSet
    ''' <summary>
    ''' Charge header and detail tables returned by FngetPrdChrgDetl or FngetPrdChrgDetl_H in
    ''' FnFetchFrmDB.
    ''' </summary>
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim strchrgid As String
    ''' <summary>
    ''' True while a transaction opened in this instance is not yet committed or rolled back. The
    ''' Finally blocks roll back whenever it is still set, so every path that commits or rolls back
    ''' must clear it afterwards.
    ''' </summary>
    Private TxnFlag As Boolean
    'property for Parent Screen updation
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String

    '**************** Class Instances *******************
    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Used for record-status entity values (FnReturnRecStatusEnt), component init and generic list
    ''' lookups.
    ''' </summary>
    Dim objsys As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Pending-approval store: check whether approval is needed, fetch, insert, update, approve,
    ''' reject and delete, keyed by menu id and strScrMVal.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager. Every call is keyed by strunqid.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Does the XML to DataSet conversions, the attribute-format grid XML and the resource message
    ''' lookup for every method here.
    ''' </summary>
    Dim objthedll As New StrManip
    ''' <summary>
    ''' Supplies the connection string through GetCnStr.
    ''' </summary>
    Dim objconfig As New CBS_Config

    ''' <summary>
    ''' Record validation. FnRecValdtn reads ScrXmlSchema and ScrXmlCaption, so both are assigned on
    ''' this object before each call.
    ''' </summary>
    Dim objbl As New BL_ProdCharges
    Dim objdal As New DAL_ProdCharges
    ''' <summary>
    ''' Sequence source behind FuncGenChrgID.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
#End Region

    '*****************************************Save****************************************************


    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()

        ' Loads the screen for the mode in strmode. N validates a new entry, M shows the pending
        ' copy or else the live record, U shows a pending record by HDU_PK_ID, G shows a draft, V
        ' shows the live record and H shows a history entry. Each mode builds its own result. N
        ' and H fall through to the common return. Any exception is rethrown after the connection
        ' is closed.
        Try
            Dim strfetchprdid As String
            Dim StrRtn(2) As String
            Dim dt As New DataTable
            Dim dtt As New DataTable
            Dim ds_his As New DataSet

            Dim dstemp As New DataSet
            ' Must run first. It rebuilds dsobj and sets strmode, strunqid, strconn and the key
            ' fields that every branch below reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' Opened here and closed in Finally. No transaction is used because nothing is
            ' written.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strfetchprdid = dsobj.Tables(strTblName).Rows(0)("PrdID")
            Select Case strmode
                ' New entry: a "-1" from FnRecValdtn lets the record proceed, and the product and
                ' charge descriptions are filled in. Any other result returns status "1" with the
                ' validator's message.
                Case "N"
                    'Calling Record Validation
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' Adds or overwrites DPrdID and DChrgID in every row of dsobj's first
                        ' table, but only when FnGetDescFld returns "-1".
                        FnAssignDescrFlds(dsobj, strprdid, strchrgid)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRtn(0) = "-1"
                        StrRtn(1) = XMLStr
                    Else
                        ' Replaces the message XML with the validator's rather than appending to
                        ' it.
                        StrErrMsg = StrLclRet(1)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRtn(0) = "1"
                        StrRtn(1) = XMLStr
                    End If

                ' Modify only continues when FnRecValdtn returns "1". This is the opposite code
                ' from mode N, where "-1" passes.
                Case "M"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "1" Then
                        ' Looks for a pending-approval copy first. "6" returns P009. A result
                        ' other than "0" shows the pending copy, and "0" falls through to the live
                        ' record.
                        StrRtn = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrRtn(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            ' Serializes the class-level ds, not dsobj.
                            StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            FnFetchFrmDB = StrRtn
                            Exit Try
                        ElseIf StrRtn(0) <> "0" Then
                            ' The pending-approval result wraps the stored screen XML in the first
                            ' cell of its first table, so it is decoded twice.
                            dsun = objthedll.FnXMLToDS(StrRtn(1), "")
                            ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")
                            ' If the stored screen has no rows, the raw FnFetchFrmUnAuth result is
                            ' returned unchanged at the next exit.
                            If ds.Tables(0).Rows.Count > 0 Then
                                'Modified Record

                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                Dim dsintmmdstat As New DataSet
                                ' FnFetchRecStat status "1" copies SendToEdit, LstModBy and
                                ' LstModDt into the evRecModifiedStatus, evModifiedBy and
                                ' evModifiedDate entity values. Any other status leaves them as
                                ' FnReturnRecStatusEnt set them.
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                                If StrLclRet(0) = "1" Then
                                    dsintmmdstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsintmmdstat.Tables(0).Rows(0)("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsintmmdstat.Tables(0).Rows(0)("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsintmmdstat.Tables(0).Rows(0)("LstModDt"))
                                End If

                                FnAssignDescrFlds(ds, strprdid, strchrgid)
                                ' The shown branch is always the caller's current branch, whatever
                                ' the stored copy held.
                                ds.Tables("TBLCONTROL").Rows(0)("OpbrId") = stropbrid
                                StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                FnFetchFrmDB = StrRtn
                                Exit Try
                            End If
                            FnFetchFrmDB = StrRtn
                            Exit Try
                        End If

                        ' Reads the live record. Status "1" means found, with the header in table
                        ' 0 and the detail lines in table 1.
                        strsel = objdal.FngetPrdChrgDetl(strunqid, strprdid, strcyid, strchrgid)
                        If strsel(0) = "1" Then
                            dsHis = objthedll.FnXMLToDS(strsel(1), "")

                            ' The returned tables are renamed by position, so their order from
                            ' FngetPrdChrgDetl matters.
                            dsHis.Tables(0).TableName = "SAM_tPrdChrgHdr"
                            dsHis.Tables(1).TableName = "SAM_tPrdChrgDETL"

                            ' Copies the slab types, the override flag and PrdChrgID from the
                            ' stored header over the screen header row. FnTask later enables or
                            ' disables the slab controls based on these values.
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("DurSlabType") = dsHis.Tables(0).Rows(0)("DurSlabType")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("AmtSlabType") = dsHis.Tables(0).Rows(0)("AmtSlabType")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PercSlabType") = dsHis.Tables(0).Rows(0)("PercSlabType")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("Allowoverride") = dsHis.Tables(0).Rows(0)("Allowoverride")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PrdChrgID") = dsHis.Tables(0).Rows(0)("PrdChrgID")

                            ' Only the detail table stays, renamed to ITEMDET under NewDataSet. It
                            ' is then stored as attribute-format XML in ChargeDetails_GrdXml, the
                            ' same column FnSetToDB reads back as the grid.
                            dsHis.Tables.Remove("SAM_tPrdChrgHdr")
                            dsHis.Tables("SAM_tPrdChrgDETL").TableName = "ITEMDET"
                            dsHis.DataSetName = "NewDataSet"

                            dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)

                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dsintmmdstat As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                            If StrLclRet(0) = "1" Then
                                dsintmmdstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsintmmdstat.Tables(0).Rows(0)("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsintmmdstat.Tables(0).Rows(0)("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsintmmdstat.Tables(0).Rows(0)("LstModDt"))
                            End If

                            'Modified Record

                            dsobj.Tables("TBLCONTROL").Rows(0)("OpbrId") = stropbrid
                            FnAssignDescrFlds(dsobj, strprdid, strchrgid)
                            StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            ' The integer -1 is stored into the string array as "-1".
                            StrRtn(0) = -1

                            FnFetchFrmDB = StrRtn
                            Exit Try
                        Else
                            ' No live record: returns status "1" with V017.
                            StrRtn(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            FnFetchFrmDB = StrRtn
                            Exit Try
                        End If
                    Else
                        'Modify validation failed
                        StrRtn(0) = "1"
                        StrErrMsg = StrLclRet(1)
                        StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrRtn
                        Exit Try
                    End If
                Case "U"
                    ' A HDU_PK_ID of "-1" gives V017 with status "0".
                    If strPKID = "-1" Then
                        StrRtn(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrRtn
                        Exit Try
                    Else
                        ' Re-reads HDU_PK_ID although FnAssgnEvToStr already set strPKID from the
                        ' same cell.
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        Dim arr() As String
                        Dim strxml As String
                        arr = objuna.FnGETUnAuth(strunqid, strPKID)
                        ' dsobj is replaced by the pending-approval row. Its first cell holds the
                        ' stored screen XML, which is decoded into dsintmmd.
                        dsobj = objthedll.FnXMLToDS(arr(1), "")
                        Dim dsintmmd As New DataSet
                        dsintmmd = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                        ' Takes the key fields from the stored record, so the status lookup below
                        ' uses the pending record's keys rather than the request's.
                        strprdid = dsintmmd.Tables(strTblName).Rows(0)("PrdID")
                        strcyid = dsintmmd.Tables(strTblName).Rows(0)("CyID")
                        strchrgid = dsintmmd.Tables(strTblName).Rows(0)("ChrgID")
                        Dim dsintmmdstat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                        If StrLclRet(0) = "1" Then
                            dsintmmdstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsintmmdstat.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsintmmdstat.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsintmmdstat.Tables(0).Rows(0)("LstModDt"))
                        End If
                        dsintmmd.Tables("TBLCONTROL").Rows(0)("OpbrId") = stropbrid
                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsintmmd, StrErrMsg)

                        StrRtn(0) = "-1"
                        StrRtn(1) = strxml
                        FnFetchFrmDB = StrRtn
                        Exit Try
                    End If
                Case "G"
                    Dim ds_draft As New DataSet
                    ' The draft key is read from the request and written back into the decoded
                    ' draft at 266. A later GF or GC save therefore addresses the same draft row.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim arrystr() As String
                    arrystr = objdraft.FnGetDraft(strunqid, strPKID)

                    ds_draft = objthedll.FnXMLToDS(arrystr(1), "")
                    ' As with pending approvals, the draft XML sits in the first cell and is
                    ' decoded twice.
                    dsdraft = objthedll.FnXMLToDS(ds_draft.Tables(0).Rows(0)(0), "")

                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    dsdraft.Tables("TBLCONTROL").Rows(0)("OpbrId") = stropbrid
                    StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    StrRtn(0) = -1
                    FnFetchFrmDB = StrRtn
                    Exit Try
                Case "V"
                    ' View continues only when validation returns "1". Otherwise it returns status
                    ' "1" with the validator's message in place of StrErrMsg.
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "1"
                        FnFetchFrmDB = StrLclRet
                        Exit Try
                    Else
                        Dim arrystrv() As String
                        ' Same live-record load as mode M, but without the pending-approval check
                        ' and without description lookups.
                        arrystrv = objdal.FngetPrdChrgDetl(strunqid, strprdid, strcyid, strchrgid)
                        If arrystrv(0) = "1" Then
                            dsHis = objthedll.FnXMLToDS(arrystrv(1), "")
                            dsHis.Tables(0).TableName = "SAM_tPrdChrgHdr"
                            dsHis.Tables(1).TableName = "SAM_tPrdChrgDETL"
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("DurSlabType") = dsHis.Tables(0).Rows(0)("DurSlabType")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("AmtSlabType") = dsHis.Tables(0).Rows(0)("AmtSlabType")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PercSlabType") = dsHis.Tables(0).Rows(0)("PercSlabType")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("Allowoverride") = dsHis.Tables(0).Rows(0)("Allowoverride")
                            dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PrdChrgID") = dsHis.Tables(0).Rows(0)("PrdChrgID")
                            dsHis.Tables.Remove("SAM_tPrdChrgHdr")
                            dsHis.Tables("SAM_tPrdChrgDETL").TableName = "ITEMDET"
                            dsHis.DataSetName = "NewDataSet"
                            dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                            Dim dsinrecsrt As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                            If StrLclRet(0) = "1" Then
                                dsinrecsrt = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsinrecsrt.Tables(0).Rows(0)("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsinrecsrt.Tables(0).Rows(0)("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsinrecsrt.Tables(0).Rows(0)("LstModDt"))
                            End If

                            'Modified Record
                            dsobj.Tables("TBLCONTROL").Rows(0)("OpbrId") = stropbrid
                            StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRtn(0) = "-1"
                            FnFetchFrmDB = StrRtn
                            Exit Try
                        Else
                            'Validation Record notfound

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRtn(0) = "1"
                            StrRtn(1) = XMLStr
                            FnFetchFrmDB = StrRtn
                            Exit Try
                        End If

                    End If
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' History is fetched by HDU_PK_ID rather than by the product, currency and
                    ' charge key.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim arrystrH() As String
                    arrystrH = objdal.FngetPrdChrgDetl_H(strunqid, strlinkid)
                    ' When history is not found (status other than "1"), no message is added.
                    ' Control reaches the final assignment with both StrRtn entries still Nothing.
                    If arrystrH(0) = "1" Then
                        dsHis = objthedll.FnXMLToDS(arrystrH(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPrdChrgHdr"
                        dsHis.Tables(1).TableName = "SAM_tPrdChrgDETL"
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("DurSlabType") = dsHis.Tables(0).Rows(0)("DurSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("AmtSlabType") = dsHis.Tables(0).Rows(0)("AmtSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PercSlabType") = dsHis.Tables(0).Rows(0)("PercSlabType")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("Allowoverride") = dsHis.Tables(0).Rows(0)("Allowoverride")
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PrdChrgID") = dsHis.Tables(0).Rows(0)("PrdChrgID")
                        dsHis.Tables.Remove("SAM_tPrdChrgHdr")

                        dsHis.Tables("SAM_tPrdChrgDETL").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"
                        dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")


                        Dim dsinrecsrt As New DataSet
                        ' The status lookup uses the request keys, not values from the history
                        ' row.
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strchrgid)
                        If StrLclRet(0) = "1" Then
                            dsinrecsrt = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsinrecsrt.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsinrecsrt.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsinrecsrt.Tables(0).Rows(0)("LstModDt"))
                        End If

                        StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRtn(0) = -1
                        FnFetchFrmDB = StrRtn
                        Exit Try
                    End If

            End Select
            ' Reached by mode N, by H without data and by any unlisted mode. For the unlisted
            ' modes both elements are Nothing.
            FnFetchFrmDB = StrRtn

        Catch ex As Exception
            Throw
        Finally
            ' Always closes the connection keyed by strunqid, including after a rethrown
            ' exception.
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

    ''' <summary>
    ''' Saves the screen in the mode from evOprtnTag. NC, GC and MC validate, then insert or update
    ''' the record and queue it for approval as needed. NF and GF insert or update a draft. A
    ''' approves and R rejects a pending entry. Each write mode runs in its own ReadCommitted
    ''' transaction, committed only when every step reports "-1". A mode outside these cases leaves
    ''' the return value Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try
            Dim dschrgval As New DataSet
            Dim dshis As New DataSet
            Dim dsrtnchrgid As New DataSet
            Dim dscommamt As New DataSet
            Dim ds_pk As New DataSet
            Dim ds_his As New DataSet
            Dim ds_lbr As New DataSet
            Dim ds_col As New DataSet
            Dim ds_seq As New DataSet
            Dim ds As New DataSet
            Dim intClone As String
            Dim stustr As String
            Dim arrychkuna() As String
            Dim arryunauth() As String
            Dim arrystr1() As String
            Dim StrRtnTmp1(2) As String
            ' Stays "-1" until any step fails, when it becomes "0". Its final value alone decides
            ' commit or rollback in the NC, GC and MC branch.
            Dim String_save As String = "-1"
            Dim strsavexml As String
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim i As Integer
            Select Case strmode
                Case "NC", "GC", "MC"
                    ' Clone flag passed to FnInsert. It becomes "Y" only on the auto-approve path,
                    ' which also suppresses the P006 message for NC and GC.
                    intClone = "N"
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    '*************************************************************************************
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' Set immediately after begin, so an exception or the early return at
                    ' validation failure is rolled back in Finally.
                    TxnFlag = True
                    ' Deep copy with the control tables removed. It is only used to read the grid
                    ' XML before the header charge id is generated.
                    ds_his = dsobj.Copy
                    ds_his.Tables.Remove("TBLCONTROLDEF")
                    ds_his.Tables.Remove("TBLOMTASK")
                    ' An empty PrdChrgID gets the next "CHRGID" sequence value. The generation
                    ' happens inside the transaction but outside the sequence's own calls.
                    If dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PrdChrgID") = "" Then
                        dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PrdChrgID") = FuncGenChrgID(strunqid, "CHRGID")

                    End If
                    strxml = ds_his.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml")
                    Dim intaAsgnGrid As Integer
                    dsnew = objthedll.FnXMLToDS(strxml, "")
                    '*********************************************************************************
                    For intaAsgnGrid = 0 To dsnew.Tables(0).Rows.Count - 1
                        If dsnew.Tables(0).Rows(intaAsgnGrid)("GrdRecStatus") = "NI" Then
                            dsnew.Tables(0).Rows(intaAsgnGrid)("PrdChrgID") = dsobj.Tables("SAM_tPrdChrgHdr").Rows(0)("PrdChrgID")
                        End If
                    Next
                    strxml = objthedll.FnDSToXML(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml") = strxml
                    '*******************************************************************************************************
                    ds = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml"), "")
                    ' Validates the XML built before the id generation and stamping. "-1" leads to
                    ' insert, "1" to update of an existing record, and anything else to failure.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        'After successful validation of newly entered record
                        'Check whether modifiy is to be done directly(case of no unauth to be done) or in unauth
                        arrychkuna = objuna.FnChkApprv(strunqid, strMnuID)
                        If arrychkuna(0) <> 0 Then
                            ' FnAssignToDS writes to every row of the first table only, adding the
                            ' column when it is missing.
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "N")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "Y")
                        Else
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "Y")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "N")
                            FnAssignToDS(dsobj, "LstApprvdBy", "AUTO")
                            FnAssignToDS(dsobj, "LstApprvdDt", strDtTime)
                        End If
                        strsavexml = objthedll.FnDSToXML(dsobj)
                        If arrychkuna(0) = "0" Then
                            intClone = "Y"
                            ' Auto-approved inserts pass intClone "Y" and add P020. stustr stays
                            ' unset, so no pending-approval entry is written.
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strsavexml, intClone, strmode, strLang)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                        Else
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strsavexml, intClone, strmode, strLang)
                            If StrLclRet(0) = "-1" Then

                                ' After a pending insert, the new detail keys are fetched and
                                ' copied into the grid by position: row i gets PK_ID of row i.
                                ' This needs at least as many result rows as grid rows, in the
                                ' same order, or the loop throws.
                                StrRtnTmp1 = objdal.FngetPrdChrgPKID(strunqid, strprdid, strcyid, strchrgid)
                                If StrRtnTmp1(0) = "1" Then
                                    ds_col = objthedll.FnXMLToDS(StrRtnTmp1(1), "")
                                    Dim intctr As Integer
                                    For intctr = 0 To ds.Tables(0).Rows.Count - 1
                                        ds.Tables(0).Rows(intctr)("PKID") = ds_col.Tables(0).Rows(intctr)("PK_ID")
                                    Next
                                End If
                                strxml = objthedll.FnDSToXML(ds)
                                dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml") = strxml
                                ' Marks that a new pending-approval entry must be inserted further
                                ' down.
                                stustr = "-1"
                            End If
                        End If
                        If StrLclRet(0) <> "-1" Then
                            String_save = "0"
                        End If

                    ElseIf StrLclRet(0) = "1" Then
                        ' Existing record. With no approval step it is updated in place with the
                        ' flags "A" and "Y". Otherwise the record is stored as pending.
                        arrychkuna = objuna.FnChkApprv(strunqid, strMnuID)
                        If arrychkuna(0) = "0" Then
                            FnAssignToDS(dsobj, "LstModBy", strUsrID)
                            FnAssignToDS(dsobj, "LstModDt", strDtTime)
                            strxml = objthedll.FnDSToXML(dsobj)
                            StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, "A", "Y", strLang)
                            If StrLclRet(0) <> "-1" Then
                                String_save = "0"
                            End If
                        Else
                            ' A pending check result of "0" leads to a new pending-approval entry
                            ' (stustr "-1"). Any other result updates the existing entry (stustr
                            ' "1").
                            arryunauth = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "N")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "Y")
                            strxml = objthedll.FnDSToXML(dsobj)
                            If arryunauth(0) = "0" Then
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, intClone, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    String_save = "0"
                                Else
                                    stustr = "-1"
                                End If
                            Else
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, intClone, strmode, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    String_save = "0"
                                Else
                                    stustr = "1"
                                End If
                            End If
                        End If

                    Else
                        'Validation failed
                        StrErrMsg = StrLclRet(1)
                        ' Validation failure returns without commit. TxnFlag is still True, so
                        ' Finally rolls the transaction back.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' NC and GC add P006 unless auto-approved. MC always adds P001.
                    If strmode = "NC" Or strmode = "GC" Then
                        If intClone <> "Y" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                    End If
                    If StrLclRet(0) <> "-1" Then
                        String_save = "0"
                    End If
                    '**************************Earlier it got modified in ds so reassigning originalvalues***************
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml")

                    ' Every surviving grid row is marked "U" in the stored screen XML, so a later
                    ' save of that XML does not re-stamp them as "NI" rows. Rows marked "D" stay
                    ' marked for deletion.
                    ds_seq = objthedll.FnXMLToDS(strxml, "")
                    For i = 0 To ds_seq.Tables(0).Rows.Count - 1
                        If ds_seq.Tables(0).Rows(i)("GrdRecStatus") <> "D" Then ds_seq.Tables(0).Rows(i)("GrdRecStatus") = "U"
                    Next

                    strxml = objthedll.FnDSToXML(ds_seq)
                    dsobj.Tables("TBLCONTROL").Rows(0)("ChargeDetails_GrdXml") = strxml

                    strsavexml = objthedll.FnDSToXML(dsobj)
                    ' "-1": when a parent menu is set and has no pending entry ("0"), the parent
                    ' entry is inserted first with ParentXML and the main entry second. A failed
                    ' parent insert skips the main entry and fails the save.
                    If stustr = "-1" Then
                        If _ParentMnuId <> "" Then
                            arrystr1 = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                            If arrystr1(0) = "0" Then
                                'make entry of parent screen too
                                arrystr1 = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                If arrystr1(0) = "-1" Then
                                    'make entry of main screen
                                    arrystr1 = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strsavexml)
                                    If arrystr1(0) <> "-1" Then
                                        String_save = "0"
                                    End If
                                Else
                                    String_save = "0"
                                End If
                            Else
                                'insert into the unauth the base screen
                                arrystr1 = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strsavexml)
                                If arrystr1(0) <> "-1" Then
                                    String_save = "0"
                                End If
                            End If

                        Else
                            'insert into the unauth the base screen
                            arrystr1 = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strsavexml)
                            If arrystr1(0) <> "-1" Then
                                String_save = "0"
                            End If
                        End If

                    ElseIf stustr = "1" Then
                        ' "1": overwrites the existing pending-approval entry with the newly saved
                        ' XML.
                        arrystr1 = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strsavexml, strUsrID, strDtTime)
                        If arrystr1(0) <> "-1" Then
                            String_save = "0"
                        End If
                    End If

                    If strmode = "GC" Then
                        ' A save from a draft deletes that draft in the same transaction. A failed
                        ' delete adds P027 and rolls everything back.
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            String_save = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                        End If
                    End If
                    ' TxnFlag is cleared after either outcome so Finally does not roll back a
                    ' second time.
                    If String_save = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
                    ' StrLclRet becomes the result: the commit status plus the screen XML with all
                    ' messages.
                    StrLclRet(0) = StrRet(0)
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "NF"
                    '*************************************************************************************
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Stores the whole screen snapshot as a new draft. "-1" adds P005 and commits.
                    ' Anything else adds P026 and rolls back.
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    FnSetToDB = StrRet
                    Exit Try
                Case "GF"
                    Dim ds_dr As New DataSet
                    ' Draft updates are addressed by HDU_PK_ID from the request.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    '*************************************************************************************
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        ' The message XML is built from the empty ds_dr, so the result holds the
                        ' entity values and messages but no screen tables.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds_dr, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds_dr, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    FnSetToDB = StrRet
                    Exit Try
                Case "A"
                    Dim ds_aut As New DataSet
                    Dim ds_dr As DataSet
                    Dim intcol As Integer
                    '*************************************************************************************
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    Dim arrAuth() As String
                    ' FnApprove result "1" carries the pending data. Results "2" to "5" map to the
                    ' messages P014, P007, V040 and P008 and force a rollback through status "0".
                    arrAuth = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    Dim strAppl As String
                    Dim StrAuthDef As String
                    strAppl = "Y"

                    If arrAuth(0) = "1" Then
                        ds_aut = objthedll.FnXMLToDS(arrAuth(1), "")

                        ' Column 0 of the approval row holds the stored screen XML. Columns 1
                        ' onward are copied by name into every row of the first table of that
                        ' screen, adding columns as needed.
                        ds_dr = objthedll.FnXMLToDS(ds_aut.Tables(0).Rows(0)(0), "")
                        ds_his = ds_dr.Copy
                        For intcol = 1 To ds_aut.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds_his, ds_aut.Tables(0).Columns(intcol).ToString, ds_aut.Tables(0).Rows(0)(intcol))

                        Next
                        strxml = objthedll.FnDSToXML(ds_his)

                        ' The pending-approval entry is deleted only after the live update
                        ' succeeds. Either failure gives E014 and a rollback.
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strAppl, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrAuthDef = "P003"
                        Else
                            StrAuthDef = "E014"
                        End If

                    ElseIf arrAuth(0) = "2" Then
                        StrAuthDef = "P014"
                        StrLclRet(0) = "0"

                    ElseIf arrAuth(0) = "3" Then
                        StrAuthDef = "P007"
                        StrLclRet(0) = "0"

                    ElseIf arrAuth(0) = "4" Then
                        StrAuthDef = "V040"
                        StrLclRet(0) = "0"

                    ElseIf arrAuth(0) = "5" Then
                        StrAuthDef = "P008"
                        StrLclRet(0) = "0"

                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    ' The message is appended whatever the outcome.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, StrAuthDef, "PROCESS", objthedll.FNReadResource(StrAuthDef, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
                    Exit Try
                Case "R"
                    Dim StrAppr As String
                    StrAppr = "N"
                    ' The control tables are removed from dsobj itself, so the XML written by
                    ' FnUpdate and the returned screen XML both lack them.
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    dsobj.Tables.Remove("TBLOMTASK")
                    strxml = objthedll.FnDSToXML(dsobj)
                    '*************************************************************************************
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Reject clears the pending-approval entry, then updates the record with
                    ' approval flag "N". Both must return "-1" for the commit.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, StrAppr, strLang)
                    End If
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrLclRet(0) = "-1"
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    ' Rebuilds the same XML already set above, because StrErrMsg has not changed
                    ' since then.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
                    Exit Try

            End Select

        Catch
            Throw
        Finally
            ' Rolls back any transaction still open, for example after an exception. The
            ' connection is then closed in every case.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the control enable states for the current screen. ctrlname, Eventname and
    ''' CtrlSpecvalue are not read. It always returns status "-1" with the rebuilt XML, without
    ''' opening a connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal CtrlSpecvalue As String = "")
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' Clears earlier task rows so the response carries only the six rows FnTask adds.
            ds.Tables("TBLOMTASK").Rows.Clear()
            FnTask(ds)

            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction row into TBLOMTASK. With IsNewDataRow True, a new row is
    ''' appended at index Count. With False, the last row is overwritten, which throws when the
    ''' table is empty. Char flags left at Nothing (Chr(0)) and an empty FocusToCtlID are written as
    ''' "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        'params CtlID ,ctlvisble,ctrlenable 
        Dim intNoOfRows As Integer
        Dim drNew As DataRow
        Try
            intNoOfRows = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                ' After the increment, intNoOfRows equals Rows.Count, so the check below always
                ' adds a row.
                intNoOfRows = intNoOfRows + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intNoOfRows Then
                    drNew = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("CTLID") = CtlID
            ' Example: flags "y","y","n","n","n" on a table of two rows write row 2 with ENABLE y,
            ' VISIBLE y, READONLY n, ROWHIDE n, CLEARCTL n and FOCUSTOCTRL "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("CLEARCTL") = ""
            End If

            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intNoOfRows)("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new screen. It parses the XML into the entity collection and ds_det, reads the
    ''' system values into ds_main, and runs FnAssgnEvToStr so the shared fields are set. It then
    ''' defaults the header currency and the branch before returning status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String) As String()
        Try
            Dim ds_det As New DataSet
            Dim ds_main As New DataSet
            Dim strprdid As String
            Dim StrRtn(2) As String
            ' The dataset name is set before parsing and carries into the XML returned at the end.
            ds_det.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds_det, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strxml, ds_main, ds_det, StrErrMsg)
            FnAssgnEvToStr(strxml, colnEntVar, dsobj)
            strprdid = dsobj.Tables(strTblName).Rows(0)("PrdID")
            ' Every new screen starts with CyID "INR", whatever the request held.
            ds_det.Tables("SAM_tPrdChrgHdr").Rows(0)("CyID") = "INR"
            ds_det.Tables("TBLCONTROL").Rows(0)("OpbrId") = ds_main.Tables(0).Rows(0)("evBrId")
            StrRtn(0) = "-1"
            StrRtn(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds_det, StrErrMsg)
            Return StrRtn
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds six TBLOMTASK rows, two per slab type (the field and its TTF counterpart). A slab type
    ''' that is not empty enables them ("y"), and an empty one disables them ("n"). All are visible
    ''' and not read-only. For example, DurSlabType "M" with the others empty enables only the
    ''' duration pair. The rows are added to the passed dataset. The declared return is never
    ''' assigned.
    ''' </summary>
    Public Function FnTask(ByVal ds As DataSet) As DataSet

        Try
            If ds.Tables("SAM_tPrdChrgHdr").Rows(0)("DurSlabType") <> "" Then
                FnTaskGroup(ds, "TXTDurSlab", "y", "y", "n", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "y", "y", "n", "n", "n", Nothing, True)

            Else
                FnTaskGroup(ds, "TXTDurSlab", "n", "y", "n", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "n", "y", "n", "n", "n", Nothing, True)

            End If
            If ds.Tables("SAM_tPrdChrgHdr").Rows(0)("AmtSlabType") <> "" Then
                FnTaskGroup(ds, "TXTAmtSlab", "y", "y", "n", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "y", "y", "n", "n", "n", Nothing, True)

            Else
                FnTaskGroup(ds, "TXTAmtSlab", "n", "y", "n", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "n", "y", "n", "n", "n", Nothing, True)

            End If
            If ds.Tables("SAM_tPrdChrgHdr").Rows(0)("PercSlabType") <> "" Then
                FnTaskGroup(ds, "TXTPerSlab", "y", "y", "n", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "y", "y", "n", "n", "n", Nothing, True)

            Else
                FnTaskGroup(ds, "TXTPerSlab", "n", "y", "n", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "n", "y", "n", "n", "n", Nothing, True)

            End If

        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Returns the next sequence value for strPurpose. GetNextValue supplies a value, and
    ''' SetNextValue is then called with it. The id returned is the Value from SetNextValue's
    ''' result, not from the first read. If the first result has no table or row, the function
    ''' returns Nothing.
    ''' </summary>
    Public Function FuncGenChrgID(ByVal strunqid As String, ByVal strPurpose As String) As String
        'sub procedure to retrieve values
        Dim oDtMstCode As New DataSet
        Dim oDtMstCodeVal As New DataSet
        Dim StrSeqVal As String
        Try
            With objSeqGen
                oDtMstCode = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, ""), "")
                If oDtMstCode.Tables.Count > 0 Then
                    If oDtMstCode.Tables(0).Rows.Count > 0 Then
                        StrSeqVal = CStr(oDtMstCode.Tables(0).Rows(0)("Value"))
                        oDtMstCodeVal = objthedll.FnXMLToDS(.SetNextValue(strunqid, StrSeqVal, strPurpose, "", ""), "")
                        FuncGenChrgID = CStr(oDtMstCodeVal.Tables(0).Rows(0)("Value"))
                        Exit Try
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String)
        Try
            StrRet(0) = "-1"
            ' Sets the keys and strmode used by the delete branch and opens the connection and
            ' transaction before the mode is checked.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            '*************************************************************************************
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' For any mode other than "D", nothing is committed. TxnFlag stays True, so Finally
            ' rolls back.
            TxnFlag = True
            strxml = objthedll.FnDSToXML(dsobj)

            Select Case strmode
                Case "D"
                    'calling the biz part for the validation
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    '******Deletes Code starts from here
                    '*********************************

                    StrLclRet(0) = objdal.FnPrdChrgAppChk(strunqid, strprdid, strcyid, strchrgid)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) = "-1" Then
                            ' The charge is deleted only after its pending-approval entries are
                            ' gone. A failed FnDelUnAuthRecs adds no message but still causes a
                            ' rollback.
                            StrLclRet = objdal.FnDelProdChrg(strunqid, strprdid, strcyid, strchrgid, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                ' A failed charge delete replaces the message XML with the data
                                ' layer's message and forces status "0".
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                        '******************************
                    Else
                        '* Check whether the record is being re-edited
                        StrLclRet(0) = objdal.FnPrdChrgseditChk(strunqid, strprdid, strcyid, strchrgid)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelProdChrg(strunqid, strprdid, strcyid, strchrgid, strLang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"), "")
                        End If

                    End If
                    ' Status "-1" commits. Anything else rolls back and reports "0" in StrRet(0).
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False

                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
            End Select

            ' StrRet(0) stays "-1" unless the rollback path set "0".
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw

        Finally

            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

    ''' <summary>
    ''' Returns XML list items for a dropdown. Amount, Duration and Percentage are filtered locally
    ''' from the SlabDet XML in TBLCONTROL by SlabType. Any other purpose goes to
    ''' objsys.FnRtnListItem. No connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

        Try
            Dim dsbk As New DataSet
            Dim ds_dtl As New DataSet
            objxmlmsg.FuncGetXMLString(XMLStr, dsbk, ds_dtl, StrErrMsg)
            strScrID = dsbk.Tables(0).Rows(0)("evScrId")
            strUsrID = dsbk.Tables(0).Rows(0)("evUsrId")
            strDtTime = dsbk.Tables(0).Rows(0)("evDateTime")
            ' Here the key is user & screen & datetime, unlike FnAssgnEvToStr, which uses the menu
            ' id.
            strunqid = strUsrID & strScrID & strDtTime
            '****************************************
            Dim colparam As New Collection
            Dim colnk As New Collection
            ' Reset so that a null SlabDet returns the XML of an empty dataset.
            dsobj = New DataSet
            '******************************************************
            objsys.FuncInitComp()

            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, ds_dtl, StrErrMsg, _ScrXmlSchema)


            Dim ds_IntRate As New DataSet
            Dim dtIntRate As New DataTable

            If purpose = "Amount" Or purpose = "Duration" Or purpose = "Percentage" Then

                If IsDBNull(ds_dtl.Tables("TBLCONTROL").Rows(0)("SlabDet")) = True Then
                    FnRtnListItem = objthedll.FnDSToXML(dsobj)
                Else
                    strxml = ds_dtl.Tables("TBLCONTROL").Rows(0)("SlabDet")
                    ' ds_dtl is replaced by the parsed slab grid, and the rows are filtered from
                    ' its first table.
                    ds_dtl = objthedll.FnXMLToDS(strxml, "")


                    Dim drIntRate As DataRow = dtIntRate.NewRow
                    Dim i As Integer

                    ' The target dataset gets the slab grid's schema, so the ItemArray values load
                    ' into matching columns in the same order.
                    Dim sch As String = ds_dtl.GetXmlSchema.ToString
                    Dim sr As New System.IO.StringReader(sch)

                    ds_IntRate.ReadXmlSchema(sr)

                    ' For example, purpose "Amount" gives the filter "SlabType='Amount'".
                    Dim arr_IntrDet() As DataRow = ds_dtl.Tables(0).Select("SlabType='" & purpose & "'")
                    For i = 0 To arr_IntrDet.Length - 1
                        Dim values() As Object = arr_IntrDet(i).ItemArray
                        ' With acceptChanges False, LoadDataRow adds the row, or updates an
                        ' existing one if the schema defines a matching primary key.
                        ds_IntRate.Tables(0).LoadDataRow(values, False)
                    Next

                    FnRtnListItem = objthedll.FnDSToXML(ds_IntRate)

                End If

            Else

                dsobj = objsys.FnRtnListItem(strunqid, purpose, colparam, colnk)
                FnRtnListItem = objthedll.FnDSToXML(dsobj)

            End If

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Sets one named value in every row of the first table of DSet. If the column is missing, it
    ''' is added as String first. For example, "Approve" with "N" on a one-row header adds the
    ''' Approve column and writes "N". An empty name writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        'routine to assign a value to dataset
        Dim ItmFound As Boolean = False
        Dim coln As New DataColumn
        Try
            Dim cnt As Integer
            ' The column search is an exact name match.
            For cnt = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(cnt).ColumnName = ItmName Then
                    ItmFound = True
                    Exit For
                End If
            Next

            If ItmFound = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If

            For cnt = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(cnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one value in row RowID of the first table, adding the String column only when RowID is
    ''' 0. Callers must start at row 0 for a new column. A repeat of row 0 for the same name throws
    ''' because the column already exists.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As System.Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the screen XML and sets every shared field the public methods rely on: mode, ids,
    ''' keys, language, connection key and string, branch and the screen snapshot. The collection
    ''' filled is the colnEntVar field. Any missing table, row or column throws, and the exception
    ''' is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln As Collection(), ByRef DS As DataSet)
        Try

            ' DS is ByRef, so the caller's dataset (dsobj) is replaced rather than refilled.
            DS = New DataSet
            Dim DSSYS As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            ' This overload fills DSSYS with the system values: screen, user, operation tag, menu,
            ' branch, datetime and language.
            objxmlmsg.FuncGetXMLString(strXML, DSSYS, DS, StrErrMsg)
            strScrID = DSSYS.Tables(0).Rows(0)("evScrId")
            strUsrID = DSSYS.Tables(0).Rows(0)("evUsrId")
            strmode = DSSYS.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DSSYS.Tables(0).Rows(0)("evMnuId")
            stropbrid = DSSYS.Tables(0).Rows(0)("evBrId")
            strDtTime = DSSYS.Tables(0).Rows(0)("evDateTime")
            ' The first table must hold PrdID, CyID, ChrgID and DChrgID, because all four are read
            ' from it below.
            strTblName = DS.Tables(0).TableName
            strunqid = strUsrID & strMnuID & strDtTime
            strconn = objconfig.GetCnStr

            ' The branch is written before strscreenxml is serialized, so drafts store the current
            ' branch.
            DS.Tables("TBLCONTROL").Rows(0)("OpbrId") = stropbrid

            strprdid = DS.Tables(strTblName).Rows(0)("PrdID")
            strcyid = DS.Tables(strTblName).Rows(0)("CyID")
            strLang = DSSYS.Tables(0).Rows(0)("evUsrBrwLang")
            strchrgid = DS.Tables(strTblName).Rows(0)("ChrgID")


            strKyFlds = DS.Tables(0).Columns("PrdID").ColumnName
            strdispfld = DS.Tables(strTblName).Rows(0)("DChrgID")

            ' With "+" on strings, PrdID "P1", CyID "INR" and ChrgID "C2" give "P1|INR|C2".
            strScrMVal = DS.Tables("SAM_tPrdChrgHdr").Rows(0)("PrdID") + "|" + DS.Tables("SAM_tPrdChrgHdr").Rows(0)("CyID") + "|" + DS.Tables("SAM_tPrdChrgHdr").Rows(0)("ChrgID")

            strscreenxml = objthedll.FnDSToXML(DS)

            ' TBLCONTROLDEF must be present in every request, because this read throws without it.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up the product and charge names. Only a "-1" status applies them: Prddesc from result
    ''' table 0 becomes DPrdID and ChargeName from table 1 becomes DChrgID, in every row of the
    ''' first table of ds. Any other status leaves ds unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet, ByVal prdid As String, ByVal chrgid As String)
        Try
            Dim dataset As New DataSet
            Dim strarr() As String
            strarr = objdal.FnGetDescFld(strunqid, prdid, chrgid)
            If strarr(0) = "-1" Then
                dataset = objthedll.FnXMLToDS(strarr(1), "")
                FnAssignToDS(ds, "DPrdID", dataset.Tables(0).Rows(0)("Prddesc"))
                FnAssignToDS(ds, "DChrgID", dataset.Tables(1).Rows(0)("ChargeName"))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Must be set before any public method runs, because the parse calls and the validator read
    ''' it.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    'property to store Parent screen ID
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    'property to store Parent Menu Id
    Public Property ParentMnuId() As String
        Get
            ' When not empty, an NC, GC or MC save that inserts a new pending-approval entry also
            ' queues this parent menu.
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    'Parent screen XML string 
    Public Property ParentXML() As String
        Get
            ' XML stored as the parent menu's pending-approval entry.
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

End Class
End Namespace
