Imports System
Imports System.Diagnostics
Namespace OM_DEPOSITS
''' <summary>
''' Handles the interest-rate detail screen for a product, currency and rate type. Each public entry
''' point takes the screen XML and, except for the list and UI-event helpers, first unpacks it
''' through FnAssgnEvToStr into dsobj and the key fields below. It then branches on the operation
''' tag held in strmode and calls the validation object, the data-access object, the draft store and
''' the unauthorised queue. Most entry points return a string array with a status code in slot 0 and
''' the response XML in slot 1.
''' </summary>
Public Class OM_PrdIRDetl
    ''' <summary>
    ''' Accumulated message XML sent back with every response. FuncAppendMessage adds entries to it,
    ''' and some paths replace it with the error text returned by a validation or data call. No
    ''' method here resets it to this initial value.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strDtTime As String
    Dim streffdt As String
    Dim strconn As String
    ''' <summary>
    ''' Connection and transaction key passed to every objDATxn, objdal and objuna call.
    ''' FnAssgnEvToStr rebuilds it on each call, so it must run before any connection is opened.
    ''' </summary>
    Dim strunqid As String
    ''' <summary>
    ''' Shared result pair: index 0 holds the status code and index 1 the response XML. The array
    ''' has three slots (0 to 2), but only the first two are used here.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    ''' <summary>
    ''' Scratch result pair for calls into the validation, data-access and unauthorised-queue
    ''' objects. It is often returned directly as the method's result.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    ''' <summary>
    ''' Pipe-joined key made of PrdID|CyID|IRType|EffDate. It identifies the record in the
    ''' unauthorised queue and in the draft store.
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    ''' <summary>
    ''' Value of TBLCONTROLDEF.HDU_PK_ID from the incoming screen XML. It is the key for draft
    ''' lookup and deletion and for the unauthorised fetch in mode "U".
    ''' </summary>
    Dim strPKID As String
    Dim strTblName As String
    Dim stropbrid As String
    ''' <summary>
    ''' Display value stored alongside drafts and unauthorised entries. FnAssgnEvToStr sets it to
    ''' the header's EffDate.
    ''' </summary>
    Dim strdispfld As String
    Dim strMnuID As String
    Dim strLang As String
    Dim strxml As String
    ''' <summary>
    ''' Serialized form of the whole incoming screen dataset, taken after OpBrid has been
    ''' overwritten. Modes NF and GF store it as the draft body.
    ''' </summary>
    Dim strscreenxml As String
    Dim strprdid As String
    Dim strcyid As String
    Dim strlinkid As String
    Dim strsel() As String

    ''' <summary>
    ''' Entity-variable collections filled by FuncGetXMLString. FuncSetXMLString writes them back
    ''' into each response, and FnChngEntColValues alters them to carry record status fields.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colln As Collection
    Dim dsun As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Working copy of the screen data. FnAssgnEvToStr replaces it with a freshly parsed dataset on
    ''' every entry point that calls it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim strirtype As String
    ''' <summary>
    ''' True between FuncBeginTransaction and the explicit commit or rollback. If an exception or
    ''' early return leaves it True, the Finally blocks roll back before closing the connection.
    ''' </summary>
    Dim TxnFlag As Boolean
    ''' <summary>
    ''' The parent menu id, screen id and XML fields are set by the caller through the properties at
    ''' the end of the class. FnSetToDB uses the parent menu id and parent XML to queue a parent
    ''' entry alongside this record.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    ''' <summary>
    ''' Header IsRevActLvl value. FnUpdate receives it on update, approve and reject.
    ''' </summary>
    Dim strRev As String

    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
	Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
	Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business-validation object. Its ScrXmlSchema and ScrXmlCaption must be copied from this
    ''' class before FnRecValdtn is called.
    ''' </summary>
    Dim objbl As New THEMEPROCBS.BL_DEPOSITS.BL_IntRateDetail
	''' <summary>
	''' Data-access object for the header and detail rows. Its result codes are not uniform:
	''' FnFetchIntDetl succeeds with "1", FnFetchIntDetl_H and FnGetDescFld with "-1".
	''' </summary>
	Dim objdal As New THEMEPROCBS.DAL_DEPOSITS.DAL_IntRateDetl
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Loads a record for display according to strmode. N validates a new entry. M validates, then
    ''' loads from the unauthorised queue or the authorised tables. U loads from the queue by
    ''' primary key. G loads a saved draft. V validates and loads authorised detail. H loads history
    ''' by link id. Success is "-1" in slot 0.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            ' This local array hides the class-level StrRet, so the shared field is left untouched
            ' by this method.
            Dim StrRet(2) As String
            Dim dtProd As New DataTable
            Dim dtCust As New DataTable
            Dim dsPrdDet As New DataSet
            Dim dsLnDet As New DataSet
            Dim objDs As DataSet
            Dim StrArr() As String
            Dim strPrdCode As String

            'Pass the xmlstring to the global dataset through local replicated dataset

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Must follow FnAssgnEvToStr, which fills strunqid and strconn. The Finally block
            ' closes the connection under the same key.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strPrdCode = CType(dsobj.Tables(strTblName).Rows(0)("PrdID"), String)

            Select Case strmode
                'For New Mode
                Case "N"

                    'SET XMLSCHEMA OF BL CLASS THROUGH GUI CLASS
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' The validation object reads schema and caption from its own properties, so
                    ' they are copied in before FnRecValdtn.
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' For mode N, a "-1" from validation is treated as success. The product
                    ' description is then filled in and the XML rebuilt so the response carries
                    ' it.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' FnAssignDescrFlds adds a DPrdID column to dsobj's first table and fills
                        ' it. This is why the XML is serialized again on the next line.
                        FnAssignDescrFlds(dsobj, strprdid)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    Else
                        StrRet(0) = "1"
                        ' Replaces rather than appends, so the response carries only the
                        ' validation object's message XML.
                        StrErrMsg = StrLclRet(1)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(1) = XMLStr
                    End If

                    'For Modify Mode
                Case "M"

                    'SET XMLSCHEMA OF BL CLASS THROUGH GUI CLASS
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' Modify continues only when validation returns "1". Any other code falls to
                    ' the else branch below and is returned with status "1".
                    If StrLclRet(0) = "1" Then
                        ' Looks up the record in the unauthorised queue. Code "6", code "0" and
                        ' any other code each take a different branch below.
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        'For Modify Mode and record is not available
                        If StrRet(0) = "6" Then
                            ' The response for code "6" is built from the class field ds, not from
                            ' dsobj.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                            'For Not Modify Mode and record is not available
                        ElseIf StrRet(0) <> "0" Then

                            ' The queue returns XML whose first table's first cell holds the
                            ' stored screen XML, so the value is parsed twice to reach the record.
                            dsun = objthedll.FnXMLToDS(StrRet(1), "")
                            ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")

                            If ds.Tables(0).Rows.Count > 0 Then

                                ' Fills the record-status entity variables. The two trailing flags
                                ' are "N","N" here and "Y","N" where the record comes from the
                                ' authorised tables.
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                Dim dsHeader As New DataSet
                                ' FnFetchRecStat signals success with "1". SendToEdit, LstModBy
                                ' and LstModDt from its first row are then copied into the entity
                                ' collection so the screen can show the modification state.
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                                If StrLclRet(0) = "1" Then
                                    dsHeader = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHeader.Tables(0).Rows(0)("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHeader.Tables(0).Rows(0)("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHeader.Tables(0).Rows(0)("LstModDt"))
                                End If
                                ' The queued copy is stamped with the current user's branch before
                                ' it is returned.
                                ds.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                                Return StrRet
                            End If
                        Else
                            ' Queue code "0": the record is read from the authorised header and
                            ' detail tables instead.
                            strsel = objdal.FnFetchIntDetl(strunqid, strprdid, strcyid, strirtype, streffdt)

                            If strsel(0) = "1" Then

                                dsHis = objthedll.FnXMLToDS(strsel(1), "")

                                ' The fetch returns the header as table 0 and the detail as table
                                ' 1. Renaming them lets the header fields be copied by name and
                                ' the header table be dropped afterwards.
                                dsHis.Tables(0).TableName = "SAM_tPrdIRHdr"
                                dsHis.Tables(1).TableName = "SAM_tPrdIRDetl"
                                dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                                dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                                dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                                ' Unlike modes V and H, this path does not copy IsRevActLvl into
                                ' the screen header.
                                dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("Irid")
                                ' Only the detail rows remain after this removal. Renaming them to
                                ' ITEMDET in a NewDataSet gives the grid's expected layout before
                                ' they are serialized into TBLCONTROL.GrdIRDET_GrdXml.
                                dsHis.Tables.Remove("SAM_tPrdIRHdr")
                                dsHis.Tables("SAM_tPrdIRDetl").TableName = "ITEMDET"
                                dsHis.DataSetName = "NewDataSet"
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                                FnAssignDescrFlds(dsobj, strprdid)

                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                                Dim dsHeader As New DataSet
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                                If StrLclRet(0) = "1" Then
                                    dsHeader = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHeader.Tables(0).Rows(0)("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHeader.Tables(0).Rows(0)("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHeader.Tables(0).Rows(0)("LstModDt"))
                                End If
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                ' Assigning the number -1 to a String element stores the text
                                ' "-1". The status is therefore the same as the "-1" used
                                ' elsewhere.
                                StrRet(0) = -1
                                Return StrRet

                            End If
                            ' Reached only when the authorised fetch did not return "1". Status
                            ' "1" with message V017 is returned.
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = StrLclRet(1)
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                    'For Unauthorized ID when called from UnAuthorised Summary
                Case "U"

                    ' A primary key of "-1" means there is no queued entry to open. Status "0"
                    ' with message V017 is returned without touching the queue.
                    If strPKID = "-1" Then
                        StrRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                    ' The key is read again from the incoming TBLCONTROLDEF row. FnGETUnAuth then
                    ' fetches the queued XML by it.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strprevxml() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strprevxml(1), "")
                    Dim dsFetch As New DataSet
                    ' As in mode M, the queue result wraps the screen XML in the first cell, so it
                    ' is unwrapped into dsFetch.
                    dsFetch = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")

                    'SET RECSTATUS
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                    ' The product, currency, rate type and effective date are taken from the
                    ' queued record rather than the incoming screen. FnFetchRecStat below
                    ' therefore looks up the stored record's status.
                    strprdid = CType(dsFetch.Tables(strTblName).Rows(0)("PrdID"), String)
                    strcyid = CType(dsFetch.Tables(strTblName).Rows(0)("CyID"), String)
                    strirtype = CType(dsFetch.Tables(strTblName).Rows(0)("IRType"), String)
                    streffdt = CType(dsFetch.Tables("SAM_tPrdIRHdr").Rows(0)("EffDate"), String)
                    Dim dsHeader As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                    If StrLclRet(0) = "1" Then
                        dsHeader = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHeader.Tables(0).Rows(0)("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHeader.Tables(0).Rows(0)("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHeader.Tables(0).Rows(0)("LstModDt"))
                    End If

                    dsFetch.Tables("TBLCONTROL").Rows(0)("OpBrid") = stropbrid
                    Dim strOutXml As String = objxmlmsg.FuncSetXMLString(colnEntVar, dsFetch, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strOutXml

                    'For Not Modify Mode and record is present get the record
                Case "G"
                    Dim dsTemp As New DataSet
                    ' Mode G opens a saved draft by HDU_PK_ID. The draft body is screen XML
                    ' wrapped in the first cell of the returned table.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strdraft() As String = objdraft.FnGetDraft(strunqid, strPKID)
                    dsTemp = objthedll.FnXMLToDS(strdraft(1), "")

                    dsdraft = objthedll.FnXMLToDS(dsTemp.Tables(0).Rows(0)(0), "")
                    ' The key and branch are written back into the restored draft so a later save
                    ' in mode GC can delete the same draft.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    dsdraft.Tables("TBLCONTROL").Rows(0)("OpBrid") = stropbrid
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                    StrRet(0) = -1

                Case "V"
                    'SET XMLSCHEMA OF BL CLASS THROUGH GUI CLASS
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Mode V validates the header before showing detail.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    'validation is done before going into detail screen
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

                    ' Only "1" lets mode V go on. Any other code returns the validation message
                    ' with status "1" through StrLclRet.
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "1"
                        Return StrLclRet
                    End If
                    ' Reads authorised detail with the keys captured by FnAssgnEvToStr. It is then
                    ' reshaped into the grid XML the same way as in mode M.
                    Dim strIntDetl() As String = objdal.FnFetchIntDetl(strunqid, strprdid, strcyid, strirtype, streffdt)

                    If strIntDetl(0) = "1" Then

                        dsHis = objthedll.FnXMLToDS(strIntDetl(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPrdIRHdr"
                        dsHis.Tables(1).TableName = "SAM_tPrdIRDetl"
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                        ' The revision flag travels with the header so a later save can pass it to
                        ' FnUpdate through strRev.
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")
                        dsHis.Tables.Remove("SAM_tPrdIRHdr")
                        dsHis.Tables("SAM_tPrdIRDetl").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)

                        'SET RECSTATUS
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsHeader As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                        If StrLclRet(0) = "1" Then
                            dsHeader = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHeader.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHeader.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHeader.Tables(0).Rows(0)("LstModDt"))
                        End If
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    End If


                    ' No authorised detail was found. Status "1" with message P019 is returned.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "1"
                    StrRet(1) = XMLStr
                    Return StrRet

                Case "H"

                    'SET XMLSCHEMA OF BL CLASS THROUGH GUI CLASS
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' History is looked up by the row's HDU_PK_ID, used here as a link id rather
                    ' than by the composite key.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    Dim strHisDetl() As String = objdal.FnFetchIntDetl_H(strunqid, strlinkid)
                    ' Unlike FnFetchIntDetl, this history call signals success with "-1". Any
                    ' other code falls through to the final return.
                    If strHisDetl(0) = "-1" Then
                        dsHis = objthedll.FnXMLToDS(strHisDetl(1), "")

                        dsHis.Tables(0).TableName = "SAM_tPrdIRHdr"
                        dsHis.Tables(1).TableName = "SAM_tPrdIRDetl"
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")

                        dsHis.Tables.Remove("SAM_tPrdIRHdr")
                        dsHis.Tables("SAM_tPrdIRDetl").TableName = "ITEMDET"
                        dsHis.DataSetName = "NewDataSet"
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)

                        'SET RECSTATUS
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        Dim dsHeader As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strcyid, strirtype, streffdt)
                        If StrLclRet(0) = "1" Then
                            dsHeader = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsHeader.Tables(0).Rows(0)("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsHeader.Tables(0).Rows(0)("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsHeader.Tables(0).Rows(0)("LstModDt"))
                        End If
                        ' This path does not overwrite OpBrid, unlike modes M, U, G and V.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    End If
            End Select
            ' Modes N and U and any unmatched tag reach here and return the local pair as built.
            Return StrRet

        Catch ex As Exception

            ' Rethrows with the original stack. The Finally block still closes the connection.
            Throw

        Finally

            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function
    ''' <summary>
    ''' Saves or changes the record inside one ReadCommitted transaction, according to strmode. NC,
    ''' GC and MC save the record and queue it for approval unless auto-approval applies. NF and GF
    ''' store drafts. A approves a queued entry, and R rejects one. The transaction commits only
    ''' when every step reported success.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        ' Set only on the paths that queue the record. "-1" leads to a new unauthorised entry and
        ' "1" to an update of an existing one. When it is left unset, nothing is queued.
        Dim strseq As String
        Dim strtsk As String
        Try
            Dim dssir As New DataSet
            Dim dsir As New DataSet
            Dim dsirnew As New DataSet
            Dim dsirdetl As New DataSet
            Dim dsir2 As New DataSet
            Dim dschk As New DataSet
            Dim dsflinsndisd As New DataSet
            Dim dschkhis As New DataSet
            Dim dsirhdr As New DataSet
            Dim dsaudit As New DataSet

            Dim i As Integer
            Dim strPkRet(2) As String
            Dim strobjxml As String
            ' Overall outcome. It starts at "-1" and any failing step sets it to "0", which turns
            ' the final commit into a rollback.
            Dim strStatus As String = "-1"
            ' This writes the class-level StrRet, not a local copy.
            StrRet(0) = "-1"

            'Pass the xmlstring to the global dataset through local replicated dataset
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                ' All three save tags share this path. Only NC and GC differ, in the final message
                ' and, for GC, in deleting the draft.
                Case "NC", "GC", "MC"
                    ' "N" is passed to FnInsert unless auto-approval sets it to "Y" below.
                    strtsk = "N"

                    ' The XML for validation is built before the IRID is generated and the grid
                    ' rows are tagged. FnRecValdtn therefore sees the screen as submitted.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' TxnFlag is raised straight after the transaction starts, so any exception or
                    ' early return before commit is rolled back in Finally.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    ' A copy without TBLCONTROLDEF and TBLOMTASK, used here only to read the grid
                    ' XML.
                    dsirhdr = dsobj.Copy

                    dsirhdr.Tables.Remove("TBLCONTROLDEF")

                    dsirhdr.Tables.Remove("TBLOMTASK")

                    ' An empty header IRID gets a new value from the sequence generator under
                    ' purpose "IRID". An existing IRID is kept.
                    If dsobj.Tables("SAM_tPrdIRHdr").Rows(0)("IRID") = "" Then

                        dsobj.Tables("SAM_tPrdIRHdr").Rows(0)("IRID") = FuncGenChrgID(strunqid, "IRID")

                    End If

                    strxml = dsirhdr.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml")
                    dsnew = objthedll.FnXMLToDS(strxml, "")

                    ' Grid rows tagged "NI" take the header IRID. For example, rows tagged NI, U,
                    ' NI give rows 0 and 2 the IRID and leave row 1 unchanged.
                    For i = 0 To dsnew.Tables(0).Rows.Count - 1
                        If dsnew.Tables(0).Rows(i)("GrdRecStatus") = "NI" Then
                            dsnew.Tables(0).Rows(i)("IRID") = dsobj.Tables("SAM_tPrdIRHdr").Rows(0)("IRID")
                        End If
                    Next
                    strxml = objthedll.FnDSToXML(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = strxml
                    ' A separate parsed copy of the updated grid. On the queued insert path its
                    ' rows receive the primary keys that the database assigned.
                    dsaudit = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml"), "")
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    'All the validation are done and pass the XMLString to the DAL class after converting to the
                    'DataSet.
                    If StrLclRet(0) = "-1" Then
                        ' FnChkApprv decides how control columns are set. A result of "0" means
                        ' the record is written as already approved (LstApprvdBy "AUTO"). Any
                        ' other value writes it with Approve "N" and SendToEdit "Y" so it waits in
                        ' the queue.
                        Dim strprevxml() As String = objuna.FnChkApprv(strunqid, strMnuID)
                        ' The string result is compared with the number 0 under late binding, so
                        ' "0" takes the else branch.
                        If strprevxml(0) <> 0 Then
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
                        strobjxml = objthedll.FnDSToXML(dsobj)
                        ' On the auto-approved path, FnInsert is told "Y". P020 is appended, and
                        ' strseq stays unset so nothing is queued later.
                        If strprevxml(0) = "0" Then
                            strtsk = "Y"
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strobjxml, strtsk, strmode, strLang)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                        Else
                            StrLclRet = objdal.FnInsert(strunqid, strMnuID, strobjxml, strtsk, strmode, strLang)
                            If StrLclRet(0) = "-1" Then
                                Dim ds2 As New DataSet
                                ' Primary keys are copied to audit rows by position. Row i of the
                                ' key result must match grid row i, and the key result must have
                                ' at least as many rows as the grid.
                                strPkRet = objdal.FngetPrdIRDetlPKID(strunqid, strprdid, strcyid, strirtype, streffdt)
                                If strPkRet(0) = "1" Then
                                    ds2 = objthedll.FnXMLToDS(strPkRet(1), "")
                                    For i = 0 To dsaudit.Tables(0).Rows.Count - 1
                                        dsaudit.Tables(0).Rows(i).Item("PKID") = ds2.Tables(0).Rows(i).Item("PK_ID")
                                    Next
                                End If
                                strxml = objthedll.FnDSToXML(dsaudit)
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = strxml
                                ' Marks the record for a fresh unauthorised entry after the detail
                                ' has been written.
                                strseq = "-1"
                            End If
                        End If
                        If StrLclRet(0) <> "-1" Then
                            strStatus = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        ' Validation code "1" takes the change path. With auto-approval the stored
                        ' record is updated directly. Otherwise the record is inserted with
                        ' pending control columns and queued.
                        Dim strprevxml() As String = objuna.FnChkApprv(strunqid, strMnuID)
                        If strprevxml(0) = "0" Then
                            FnAssignToDS(dsobj, "LstModBy", strUsrID)
                            FnAssignToDS(dsobj, "LstModDt", strDtTime)
                            strxml = objthedll.FnDSToXML(dsobj)

                            ' FnUpdate is called in approve form ("A", "Y") so the change takes
                            ' effect at once, carrying the revision flag from the header.
                            StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, "A", "Y", strLang, strRev)
                            If StrLclRet(0) <> "-1" Then

                                'if the record is not inserted into the database set the RetStatus to"0"
                                strStatus = "0"
                            End If
                        Else

                            'Check whether the Record is already available in Unauthorised
                            Dim strFetCh() As String = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                            'set all control columns based on the value of the boolean variable
                            FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                            ' The control columns mark the change as pending. The earlier queue
                            ' lookup decides whether strseq later inserts a new unauthorised entry
                            ' ("0" found nothing) or updates the existing one.
                            FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                            FnAssignToDS(dsobj, "Approve", "N")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "Y")

                            strxml = objthedll.FnDSToXML(dsobj)
                            ' Code "0" from the queue lookup: insert and set strseq "-1" so a new
                            ' queue entry is added below.
                            If strFetCh(0) = "0" Then

                                'Insert the record into the database by calling DataAccess Layer
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strtsk, strmode, strLang)

                                'if the record is not inserted into the database set the RetStatus to"0"
                                If StrLclRet(0) <> "-1" Then
                                    strStatus = "0"
                                End If

                                ' strseq is set even when the insert failed. The failure is still
                                ' carried by strStatus, which forces a rollback.
                                strseq = "-1"
                                If StrLclRet(0) <> "-1" Then

                                    'if the record is not inserted into the database set the RetStatus to"0"
                                    strStatus = "0"
                                End If

                            Else

                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strtsk, strmode, strLang)

                                If StrLclRet(0) <> "-1" Then

                                    'if the record is not inserted into the database set the RetStatus to"0"
                                    strStatus = "0"
                                Else
                                    ' An entry already exists in the queue, so strseq "1" updates
                                    ' it instead of adding another.
                                    strseq = "1"
                                End If


                            End If
                        End If
                    Else


                        ' A validation failure returns early without commit or rollback. TxnFlag
                        ' is still True, so Finally rolls back.
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    End If

                    ' NC and GC append P006 unless auto-approval already added P020. MC always
                    ' appends P001.
                    If strmode = "NC" Or strmode = "GC" Then
                        If strtsk <> "Y" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                    End If


                    If StrLclRet(0) <> "-1" Then
                        'if the record is not inserted into the database set the RetStatus to"0"
                        strStatus = "0"
                    End If

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml")
                    dschk = objthedll.FnXMLToDS(strxml, "")

                    ' After saving, every grid row not tagged "D" is re-tagged "U". For example,
                    ' NI, U, D becomes U, U, D, and this is what the queued XML stores.
                    For i = 0 To dschk.Tables(0).Rows.Count - 1
                        If dschk.Tables(0).Rows(i)("GrdRecStatus") <> "D" Then dschk.Tables(0).Rows(i)("GrdRecStatus") = "U"

                    Next

                    strxml = objthedll.FnDSToXML(dschk)

                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = strxml

                    strobjxml = objthedll.FnDSToXML(dsobj)

                    Dim strUnAuth() As String
                    ' Queueing runs only when strseq was set above.
                    If strseq = "-1" Then
                        'Check whether the Record is already available in Unauthorised

                        If _ParentMnuId <> "" Then
                            ' With a parent menu, the parent entry is queued first from _ParentXML
                            ' if the queue does not hold it yet, and only then this record. If the
                            ' parent is already present, only this record is inserted.
                            strUnAuth = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                            If strUnAuth(0) = "0" Then
                                strUnAuth = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                If (strUnAuth(0) = "-1") Then


                                    strUnAuth = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strobjxml)
                                    If strUnAuth(0) <> "-1" Then
                                        strStatus = "0"
                                    End If

                                Else
                                    strStatus = "0"
                                End If

                            Else

                                ' insert the new xml into unauthorised db
                                strUnAuth = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strobjxml)

                                'if the record is not inserted into the database set the RetStatus to"0"
                                If strUnAuth(0) <> "-1" Then
                                    strStatus = "0"
                                End If
                            End If
                        Else

                            ' Without a parent menu, only this record's XML is queued.
                            strUnAuth = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strobjxml)

                            'if the record is not inserted into the database set the RetStatus to"0"
                            If strUnAuth(0) <> "-1" Then
                                strStatus = "0"
                            End If
                        End If

                    ElseIf strseq = "1" Then


                        ' Replaces the existing queue entry's XML and display value.
                        strUnAuth = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strobjxml, strUsrID, strDtTime)

                        'if the record is not inserted into the database set the RetStatus to"0"
                        If strUnAuth(0) <> "-1" Then
                            strStatus = "0"
                        End If
                    End If


                    ' A save that started from a draft (GC) removes the draft by HDU_PK_ID in the
                    ' same transaction. A failed delete appends P027 and forces a rollback.
                    If strmode = "GC" Then

                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"), "")
                            strStatus = "0"
                        End If

                    End If
                    ' Commit only if no step reported failure. Clearing TxnFlag afterwards stops
                    ' Finally from rolling back again.
                    If strStatus = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
                    ' The shared status is mirrored into StrLclRet, which is returned with the
                    ' rebuilt screen XML.
                    StrLclRet(0) = StrRet(0)
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                Case "NF"

                    ' Mode NF stores the whole screen as a new draft, keyed by menu, screen key
                    ' and branch, without validation.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        ' A failed draft write appends P026. Its status is left as the draft call
                        ' returned it, which causes the rollback below.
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
                    Return StrRet

                Case "GF"

                    Dim scrdraft As New DataSet
                    ' Mode GF overwrites the draft identified by HDU_PK_ID with the current screen
                    ' XML.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                        ' The response is built from an empty dataset, so only entity variables
                        ' and messages go back.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, scrdraft, StrErrMsg)
                        StrRet(0) = "-1"
                    Else

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, scrdraft, StrErrMsg)
                    End If

                    If StrRet(0) = "-1" Then

                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else

                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    Return StrRet


                ' Approves the queued entry and moves it into the stored tables in one
                ' transaction.
                Case "A"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnApprove reports "1" on success. It reports "2" to "5" for conditions that
                    ' are mapped to message codes below.
                    Dim strAprove() As String = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    Dim straprv, strerrno As String


                    If strAprove(0) = "1" Then

                        dsir = objthedll.FnXMLToDS(strAprove(1), "")
                        dsirnew = objthedll.FnXMLToDS(dsir.Tables(0).Rows(0)(0), "")
                        dssir = dsirnew.Copy
                        ' Column 0 of the approval result holds the stored screen XML. Every later
                        ' column is copied as a control value onto all rows of the record's first
                        ' table. For example, a result with three columns copies columns 1 and 2.
                        For i = 1 To dsir.Tables(0).Columns.Count - 1
                            FnAssignToDS(dssir, dsir.Tables(0).Columns(i).ToString, dsir.Tables(0).Rows(0)(i))
                        Next
                        straprv = "Y"
                        strxml = objthedll.FnDSToXML(dssir)

                        ' Writes the approved record in mode "A". The queue entry is deleted only
                        ' after this update succeeds.
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, straprv, strLang, strRev)

                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        End If

                        If StrLclRet(0) = "-1" Then
                            strerrno = "P003"
                        Else
                            strerrno = "E014"
                        End If
                    ElseIf strAprove(0) = "2" Then
                        ' Codes "2" to "5" each set a message code and force StrLclRet(0) to "0"
                        ' so the transaction rolls back.
                        strerrno = "P014"
                        StrLclRet(0) = "0"
                    ElseIf strAprove(0) = "3" Then
                        strerrno = "P007"
                        StrLclRet(0) = "0"
                    ElseIf strAprove(0) = "4" Then
                        strerrno = "V040"
                        StrLclRet(0) = "0"
                    ElseIf strAprove(0) = "5" Then
                        strerrno = "P008"
                        StrLclRet(0) = "0"
                    End If

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                    ' The message chosen above is appended whether the transaction committed or
                    ' rolled back.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strerrno, "PROCESS", objthedll.FNReadResource(strerrno, strLang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                ' Rejects the queued entry and updates the stored record in mode "R" with task
                ' flag "N".
                Case "R"
                    Dim strRjtTsk As String = "N"
                    ' The control tables are removed so they are not part of the XML sent to
                    ' FnUpdate.
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    dsobj.Tables.Remove("TBLOMTASK")
                    strxml = objthedll.FnDSToXML(dsobj)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)

                    If StrLclRet(0) = "-1" Then

                        ' FnUpdate runs only if the queue rejection succeeded. A failure in either
                        ' step ends in E001 and a rollback.
                        StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strRjtTsk, strLang, strRev)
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
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' Any other tag does nothing. The function then returns Nothing, and Finally still
                ' closes the connection.
                Case Else


            End Select

        Catch ex As Exception
            Throw
        Finally
            ' Still True only when an exception or early return skipped the explicit commit or
            ' rollback.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Recomputes which slab controls are enabled for a UI event. It parses the screen into the
    ''' class field ds, regenerates the task rows and returns status "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal CtrlSpecvalue As String = "") As Object
        Dim xmlstrpassed As String
        Dim purpose As String

        Try
            'Call FnGetXMLString() method of FRW_XMLMessage class to convert the XML string in to Dataset
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Existing task rows from the incoming XML are cleared so FnTask's appended rows are
            ' the only ones returned.
            ds.Tables("TBLOMTASK").Rows.Clear()

            FnTask(ds)

            'Collects the Task fields and Error code if any as a result of calling FnTask
            'and Enable or disable the Controls
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes one control-state row into TBLOMTASK. Chr(0), the default for each flag, means "not
    ''' given" and is written as an empty string. With IsNewDataRow False the last existing row is
    ''' overwritten, so the table must already hold a row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Chr(0), Optional ByVal yRnVisible As Char = Chr(0), Optional ByVal yRnReadOnly As Char = Chr(0), Optional ByVal yRnRowHide As Char = Chr(0), Optional ByVal yRnClearCtl As Char = Chr(0), Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try

            ' Index of the last row. It is -1 for an empty table.
            Dim nRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                ' For example, with two rows nRow goes from 1 to 2. Count 2 is not above 2, so a
                ' new row is added and row 2 is written.
                nRow = nRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= nRow Then
                    Dim dataRow As DataRow

                    dataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dataRow)
                End If
            End If

            'asssign Control ID to the dataset
            dsTask.Tables("TBLOMTASK").Rows(nRow)("CTLID") = CtlID

            If yRnEnable <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow)("ENABLE") = ""
            End If
            If yRnVisible <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow)("READONLY") = ""
            End If
            If yRnRowHide <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(nRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow)("CLEARCTL") = ""
            End If

            ' Under VB string comparison an empty string equals Nothing, so an empty id also
            ' writes "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(nRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(nRow)("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Prepares the screen for first display. It sets a default currency on the header and the
    ''' branch from the header's evBrId, then returns status "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal blnallowoverride As Boolean) As String()
        Try
            Dim dsMain As New DataSet
            Dim dsTemp As New DataSet
            Dim strPrdCode As String
            Dim strSegID As String
            Dim strretarray(2) As String
            Dim strArr() As String
            Dim strActRoscd As String
            Dim strarr1() As String

            dsMain.DataSetName = "DETAIL"

            ' The first parse fills dsMain and the entity collection using the screen schema. The
            ' second parse fills dsTemp, whose first table supplies evBrId below.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsMain, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strxml, dsTemp, dsMain, StrErrMsg)

            FnAssgnEvToStr(strxml, colnEntVar, dsobj)

            strPrdCode = CType(dsobj.Tables(strTblName).Rows(0)("PrdID"), String)

            ' Every new entry starts with the literal currency "INR", whatever the incoming XML
            ' held.
            dsMain.Tables("SAM_tPrdIRHdr").Rows(0).Item("CyID") = "INR"
            dsMain.Tables("TBLCONTROL").Rows(0)("OpbrId") = dsTemp.Tables(0).Rows(0)("evBrId")

            strretarray(0) = "-1"
            strretarray(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMain, StrErrMsg)
            Return strretarray
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets control states from the header's three slab types. For each of duration, amount and
    ''' percentage, the text box and its TTF control are enabled ("y") when the slab type is
    ''' non-empty and disabled ("n") when it is empty. Both are always visible and not read-only.
    ''' Six rows are appended on every call.
    ''' </summary>
    Public Function FnTask(ByVal ds As DataSet) As DataSet
        Try


            If ds.Tables("SAM_tPrdIRHdr").Rows(0).Item("DurSlabType") <> "" Then

                FnTaskGroup(ds, "TXTDurSlab", "y", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "y", "y", "n", "n", "n", , True)


            Else

                FnTaskGroup(ds, "TXTDurSlab", "n", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTDurSlab", "n", "y", "n", "n", "n", , True)
            End If
            If ds.Tables("SAM_tPrdIRHdr").Rows(0).Item("AmtSlabType") <> "" Then
                FnTaskGroup(ds, "TXTAmtSlab", "y", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "y", "y", "n", "n", "n", , True)
            Else
                FnTaskGroup(ds, "TXTAmtSlab", "n", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTAmtSlab", "n", "y", "n", "n", "n", , True)
            End If

            If ds.Tables("SAM_tPrdIRHdr").Rows(0).Item("PerSlabType") <> "" Then

                FnTaskGroup(ds, "TXTPerSlab", "y", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "y", "y", "n", "n", "n", , True)

            Else


                FnTaskGroup(ds, "TXTPerSlab", "n", "y", "n", "n", "n", , True)
                FnTaskGroup(ds, "TTFTXTPerSlab", "n", "y", "n", "n", "n", , True)
            End If


        Catch ex As System.Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gets the next value of a named sequence. It reads ClientVal from GetNextValue, passes it to
    ''' SetNextValue and returns that call's Value. If the first result has no table or no row, the
    ''' function returns Nothing.
    ''' </summary>
    Public Function FuncGenChrgID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try
            Dim strSeqCode As String
            Dim str() As String
            Dim dsSeqCode As New DataSet
            Dim ds As New DataSet

            ' The parameter strunqid hides the class field of the same name, so the caller's key
            ' is used for the sequence calls.
            strSeqCode = objSeqGen.GetNextValue(strunqid, strPurpose, "")
            dsSeqCode = objthedll.FnXMLToDS(strSeqCode, "")
            If dsSeqCode.Tables.Count > 0 Then
                If dsSeqCode.Tables(0).Rows.Count > 0 Then
                    FuncGenChrgID = dsSeqCode.Tables(0).Rows(0)("ClientVal")
                    ds = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, FuncGenChrgID, strPurpose, "", ""), "")
                    FuncGenChrgID = ds.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Deletes the record in mode "D" inside one transaction. Status "-1" is returned on success,
    ''' and "0" when any step failed and the transaction was rolled back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean)
        Try
            ' The class-level StrRet is reset here. Only a failure below changes its status.
            StrRet(0) = "-1"
            'Pass the xmlstring to the global dataset through local replicated dataset
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The transaction starts before the mode is checked. For any tag other than "D" it is
            ' left open, and Finally rolls it back.
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True
            strxml = objthedll.FnDSToXML(dsobj)

            Select Case strmode
                'For Delete Mode
                Case "D"

                    'SET XMLSCHEMA OF BL CLASS THROUGH GUI CLASS
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    'check if the record present in Authorised table
                    StrLclRet(0) = objdal.FnPrdIRDetAppChk(strunqid, strprdid, strcyid, strirtype, streffdt)
                    ' FnPrdIRDetAppChk returns a single code. "-1" goes straight to the delete.
                    ' Any other code requires FnPrdIRseditChk to return "-1" before deleting, and
                    ' otherwise V099 is reported.
                    If StrLclRet(0) = "-1" Then


                        'check if the record present in Unathorised table
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) = "-1" Then

                            ' Queue entries are removed first. The stored rows are deleted only if
                            ' that succeeded, and both steps must succeed for a commit.
                            StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strcyid, strirtype, streffdt, strLang)

                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else 'if record is deleted from Unauthorised table and not from Authorised table
                                ' The error text from FnDelPrdIR replaces the message XML, and
                                ' status "0" forces a rollback.
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"

                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnPrdIRseditChk(strunqid, strprdid, strcyid, strirtype, streffdt)
                        'Check if the record present in Authorised table and also send to Edit='Y'
                        If StrLclRet(0) = "-1" Then
                            'Check if the record present in Unathorised table
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strcyid, strirtype, streffdt, strLang)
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
                    ' Any code other than "-1", including a failed queue removal, rolls back and
                    ' returns status "0".
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If

            End Select
            ' The response XML is built for every tag, including the ones that did nothing.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Returns list data as XML. For "Amount", "Duration" and "Percentage", it filters the slab
    ''' rows already held in TBLCONTROL.SlabDet. Any other purpose goes to the shared list lookup.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        Try

            Dim dsList As New DataSet
            Dim colUniqueId As New Collection
            Dim colDesc As New Collection
            Dim objDs As DataSet
            Dim StrArr() As String
            Dim indatarepeatcoll As Collection
            Dim coldataset As New DataSet
            'Pass the xmlstring to the global dataset through local replicated dataset function
            ' Added for List Description.

            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, coldataset, StrErrMsg, _ScrXmlSchema)

            strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            ' This key joins user, screen id and time, whereas FnAssgnEvToStr uses the menu id in
            ' the middle.
            strunqid = strUsrID & strScrID & strDtTime
            dsobj = New DataSet
            Dim dsdet As New DataSet
            Dim dsSlab As New DataSet
            Dim dt As New DataTable
            objsys.FuncInitComp()
            If purpose = "Amount" Or purpose = "Duration" Or purpose = "Percentage" Then
                ' With no slab data, the serialization of an empty dataset is returned.
                If IsDBNull(coldataset.Tables("TBLCONTROL").Rows(0).Item("SlabDet")) Then
                    Return objthedll.FnDSToXML(dsobj)
                Else

                    strxml = coldataset.Tables("TBLCONTROL").Rows(0).Item("SlabDet")
                    dsdet = objthedll.FnXMLToDS(strxml, "")
                    Dim i As Integer
                    Dim dr As DataRow = dt.NewRow
                    Dim objStringReader As Object
                    ' The slab dataset's schema is copied into dsSlab through its XML schema text,
                    ' so loaded rows keep the same columns.
                    Dim xmlschema As String = dsdet.GetXmlSchema.ToString
                    objStringReader = New System.IO.StringReader(xmlschema)
                    dsSlab.ReadXmlSchema(objStringReader)
                    ' Keeps rows whose SlabType equals the purpose. For example, "Amount" gives
                    ' the filter SlabType='Amount'.
                    Dim rows() As DataRow = dsdet.Tables(0).Select("SlabType='" & purpose & "'")
                    For i = 0 To rows.Length - 1
                        Dim moveObject() As Object = rows(i).ItemArray
                        ' LoadDataRow with False leaves the loaded rows in the Added state rather
                        ' than accepting the changes.
                        dsSlab.Tables(0).LoadDataRow(moveObject, False)
                    Next

                    Return objthedll.FnDSToXML(dsSlab)
                End If
            End If
            dsobj = objsys.FnRtnListItem(strunqid, purpose, colUniqueId, colDesc)
            Return objthedll.FnDSToXML(dsobj)
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Sets one named column to the same text on every row of the dataset's first table. The column
    ''' is added as a string column if it does not yet exist. An empty name adds the column but
    ''' writes no value.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Dim colExist As Boolean = False
        Dim newColumn As New DataColumn
        Dim i As Integer

        Try
            ' Column names are matched exactly as written, so only an exact match avoids adding a
            ' new column.
            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    colExist = True
                    Exit For
                End If
            Next
            If colExist = False Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If

            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If (ItmName <> "") Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes a value into one row of the first table. The column is created only when RowID is 0,
    ''' so callers must write row 0 before later rows, and the row must already exist.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses screen XML into dsScr and the entity collection, then fills every class-level key and
    ''' context field from the header and data tables. Connection setup, dispatch and queue keys all
    ''' depend on these values, which is why each entry point calls it first.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsScr As DataSet)
        Try
            ' Because dsScr is ByRef, the caller's dataset (usually dsobj) is replaced by a new
            ' one each time.
            dsScr = New DataSet
            Dim dshead As New DataSet

            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsScr, StrErrMsg, _ScrXmlSchema)
            ' The second parse fills dshead, whose first row supplies the ev fields read below.
            objxmlmsg.FuncGetXMLString(strXML, dshead, dsScr, StrErrMsg)

            strScrID = CType(dshead.Tables(0).Rows(0)("evScrId"), String)
            strUsrID = CType(dshead.Tables(0).Rows(0)("evUsrId"), String)
            strmode = CType(dshead.Tables(0).Rows(0)("evOprtnTag"), String)
            strMnuID = CType(dshead.Tables(0).Rows(0)("evMnuId"), String)
            stropbrid = CType(dshead.Tables(0).Rows(0)("evBrId"), String)
            strDtTime = CType(dshead.Tables(0).Rows(0)("evDateTime"), String)

            strTblName = dsScr.Tables(0).TableName
            ' The connection key joins user, menu and time. Two calls by the same user on the same
            ' menu with the same time value share a key.
            strunqid = strUsrID & strMnuID & strDtTime
            ' The branch from the header overwrites whatever OpBrid the screen sent, before
            ' strscreenxml is serialized.
            dsScr.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
            strconn = objconfig.GetCnStr()
            strprdid = CType(dsScr.Tables(strTblName).Rows(0)("PrdID"), String)
            strcyid = CType(dsScr.Tables(strTblName).Rows(0)("CyID"), String)
            strLang = CType(dshead.Tables(0).Rows(0)("evUsrBrwLang"), String)
            strirtype = CType(dsScr.Tables(strTblName).Rows(0)("IRType"), String)
            streffdt = CType(dsScr.Tables("SAM_tPrdIRHdr").Rows(0)("EffDate"), String)

            strKyFlds = dsScr.Tables(0).Columns("PrdID").ColumnName
            ' The display value for drafts and queue entries is the effective date from the first
            ' table.
            strdispfld = dsScr.Tables(strTblName).Rows(0)("EffDate")

            ' For example, PrdID "P1", CyID "C1", IRType "T" and EffDate "E" give "P1|C1|T|E".
            strScrMVal = CType(dsScr.Tables("SAM_tPrdIRHdr").Rows(0)("PrdID") + "|" + dsScr.Tables("SAM_tPrdIRHdr").Rows(0)("CyID") + "|" + dsScr.Tables("SAM_tPrdIRHdr").Rows(0)("IRType") + "|" + dsScr.Tables("SAM_tPrdIRHdr").Rows(0)("EffDate"), String)

            ' The serialization includes the OpBrid set above. Drafts store exactly this text.
            strscreenxml = objthedll.FnDSToXML(dsScr)

            strPKID = CType(dsScr.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
            ' This is read on every call, so the header must always carry an IsRevActLvl column.
            strRev = CType(dsScr.Tables("SAM_tPrdIRHdr").Rows(0)("IsRevActLvl"), String)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Looks up the product description and writes it as DPrdID on every row of the first table of
    ''' ds. The dataset is passed by reference value, so the caller sees the change. Nothing is
    ''' written unless the lookup returns "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet, ByVal prdid As String)
        Try
            Dim dstemp As New DataSet

            Dim strarr() As String
            strarr = objdal.FnGetDescFld(strunqid, prdid)

            If strarr(0) = "-1" Then

                dstemp = objthedll.FnXMLToDS(strarr(1), "")

                FnAssignToDS(ds, "DPrdID", dstemp.Tables(0).Rows(0).Item("Prddesc"))

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Screen XML schema. It is copied to the validation object and used for parsing in
    ''' FuncGetXMLString, so it must be set before any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Dim i As Integer
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Screen caption XML. It is only passed on to the validation object before FnRecValdtn.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Dim i As Integer
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Parent screen id, stored and returned only.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value makes FnSetToDB queue the parent entry under this menu before queueing the
    ''' current record.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' Parent screen XML that FnSetToDB queues under ParentMnuId when the queue does not yet hold
    ''' the parent entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
End Class
End Namespace
