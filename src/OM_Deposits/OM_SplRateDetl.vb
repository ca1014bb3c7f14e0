' Maintains special-rate records for a product, keyed by product, rate id and effective date and
' stored as SAM_tPrdSPLRates rows, and picks the work from the request's evOprtnTag value: fetch
' and view modes, create, modify, approve, reject, draft and delete. Each database entry point
' first runs FnAssgnEvToStr, which unpacks the request XML into class fields such as mode, user,
' menu, branch, the key string and the connection id strunqid; everything later reads those
' fields, so that call must come first. Data goes from XML to DataSet, through objbl validation
' and objdal, objuna and objdraft calls on a connection named by strunqid, then back to XML with
' the collected messages. Writes run inside a ReadCommitted transaction that commits only when the
' checked steps return "-1". TxnFlag lets the Finally blocks roll back an open transaction, and
' those blocks close the connection.
Namespace OM_DEPOSITS
Public Class OM_SplRateDetl
    ''' <summary>
    ''' Message accumulator. The methods store each FuncAppendMessage result back here and embed it
    ''' in the reply XML, so new messages are added to whatever it already holds.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Screen record as XML, captured by FnAssgnEvToStr. The create and modify paths serialize it
    ''' again after editing, and drafts and pending entries store this text.
    ''' </summary>
    Dim strscreenxml As String
    Dim strconn, strunqid As String
    ''' <summary>
    ''' StrRet has indexes 0 to 2: element 0 carries the result code and element 1 the reply XML.
    ''' FnSetToDB and FnDeleteFrmDB reset element 0 to "-1" on entry because the array is a field
    ''' that keeps values between calls.
    ''' </summary>
    Dim StrRet(2), strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Holds the latest data-layer result. Some branches replace the whole array with a call's
    ''' return value, while others only set element 0, so element 0 is the code the branch acted on
    ''' last.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strScrChangXML, strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' FnAssgnEvToStr fills these key and context fields from each request. strKyFlds and
    ''' strScrMVal hold the same "PrdId|SplRateID|EffDate" string.
    ''' </summary>
    Dim strKyFlds, strPKID, strTblName, strlang, strMnuID, strxml As String
    Dim strrateid As String
    Dim StrdtTime, streffdate, strprdid, stropbrid, strdispfld As String
    Dim colnEntVar() As Collection
    Dim colparam, colln As Collection
    Dim dss As DataSet, DsMst As New DataSet
    Dim objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft, ds, dsDocType, dsHis, dssel, ds1, dssupd As New DataSet
    ''' <summary>
    ''' Set True right after a transaction begins and cleared after commit or rollback. While it is
    ''' True, the Finally blocks roll back, which covers an exception thrown between begin and
    ''' commit.
    ''' </summary>
    Dim TxnFlag As Boolean
    Private _ParentMnuId As String
    Private _ParentScrId As String
    ''' <summary>
    ''' XML for the parent screen's record. The save paths store it as the parent's pending entry
    ''' when ParentMnuId is set and the parent has no pending entry yet.
    ''' </summary>
    Private _ParentXML As String

    Dim objdal As New THEMEPROCBS.DAL_DEPOSITS.DAL_SplRateDetl
    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New THEMEPROCBS.BL_DEPOSITS.BL_SplRateDetl
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator


    ''' <summary>
    ''' Returns a two-part string array for the screen's read modes. M loads the pending copy if one
    ''' exists, otherwise the master row. N validates a new key and adds descriptions. U reopens a
    ''' pending copy by its HDU_PK_ID. V reads the master row after validation. H reads history and
    ''' G reads a draft. In most branches element 0 is "-1" when a record came back.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
        Try
            Dim dsnew1 As DataSet
            Dim dsret1 As New DataSet
            Dim ds As New DataSet
            Dim SplRateID As String
            Dim dsret(2), StrTmp(2) As String
            Dim StrLclRet(), StrLclRet1(), StrLclRet2(), StrLclRet3() As String


            ' Must run before anything else here: it rebuilds dsobj and sets strmode, strunqid,
            ' strprdid, streffdate and the other fields the branches below read.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' strTblName is the name of dsobj's first table, so this is the same row
            ' FnAssgnEvToStr took strrateid from.
            SplRateID = dsobj.Tables(strTblName).Rows(0).Item("SplRateID")
            strprdid = dsobj.Tables(0).Rows(0).Item("PrdID")

            ' The connection is registered under strunqid, the key every data call below passes,
            ' and the Finally block closes it on every exit path.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "M"


                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' For M, a "1" from validation means the key is usable. Any other code puts
                    ' the validator's message from element 1 into StrErrMsg on the error branch
                    ' further down.
                    StrTmp = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrTmp(0) = "1" Then
                        '''''''' UnAuth fecth''''''''''''''''
                        dsnew1 = New DataSet
                        ' Looks for a pending, unapproved copy of this key. "6" builds a P009
                        ' reply, "0" falls back to the master table, and any other code means a
                        ' pending copy was found.
                        StrTmp = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrTmp(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang, "MSG"), "")
                            ' This ds is the local empty DataSet declared at the top of the
                            ' method, so the reply carries the entity values and the P009 message
                            ' only.
                            StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        Else
                            If StrTmp(0) <> "0" Then

                                ' The reply wraps the stored screen XML in the first cell of its
                                ' first row, so it is decoded twice: once for the wrapper, then
                                ' for the record itself.
                                dsret1 = objthedll.FnXMLToDS(StrTmp(1), "")
                                ds = objthedll.FnXMLToDS(dsret1.Tables(0).Rows(0)(0), "")

                                ' When the decoded pending copy has no rows, nothing in this
                                ' branch returns. Control leaves the Select and reaches onlymast,
                                ' which returns StrTmp as the pending fetch set it.
                                If ds.Tables(0).Rows.Count > 0 Then

                                    ' Called with "N","N" where the data came from a pending copy.
                                    ' The master-table branches below pass "Y","N".
                                    objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                                    Dim dsret0 As New DataSet
                                    ' On "1", the record's SendToEdit, LstModBy and LstModDt are
                                    ' copied into evRecModifiedStatus, evModifiedBy and
                                    ' evModifiedDate. On any other code those entity values keep
                                    ' what the request sent.
                                    dsret = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, SplRateID)
                                    If dsret(0) = "1" Then
                                        dsret0 = objthedll.FnXMLToDS(dsret(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret0.Tables(0).Rows(0)("SendToEdit").ToString)
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret0.Tables(0).Rows(0)("LstModBy").ToString)
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret0.Tables(0).Rows(0)("LstModDt").ToString)
                                    End If

                                    ' Fills the DPrdID and DSplRateID description columns on the
                                    ' record before it is serialized.
                                    FnAssignDescrFlds(ds, strprdid, strrateid)

                                    StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                    Return StrTmp
                                End If
                            Else 'If UnAuth fetch fail 

                                ' No pending copy exists, so the current master row is read by
                                ' product, effective date and rate id; "1" means a row came back.
                                StrLclRet = objdal.Fngetdata(strunqid, strprdid, streffdate, SplRateID)
                                If StrLclRet(0) = "1" Then
                                    dssel = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    ' Renames the fetched table so the reply's record table
                                    ' carries the master table's name instead of whatever the
                                    ' decoder assigned.
                                    dssel.Tables(0).TableName = "SAM_tPrdSPLRates"

                                    Dim dtM, dtC As New DataTable
                                    ' A DataTable can belong to only one DataSet, so the request's
                                    ' control tables are copied before being added to dssel;
                                    ' adding the originals would throw.
                                    dtM = dsobj.Tables("TBLCONTROLDEF").Copy
                                    dtC = dsobj.Tables("TBLCONTROL").Copy
                                    dssel.Tables.Add(dtM)
                                    dssel.Tables.Add(dtC)
                                    objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                                    Dim dsret99 As DataSet
                                    dsret99 = New DataSet

                                    dsret = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, SplRateID)
                                    If dsret(0) = "1" Then
                                        dsret99 = objthedll.FnXMLToDS(dsret(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret99.Tables(0).Rows(0)("SendToEdit").ToString)
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret99.Tables(0).Rows(0)("LstModBy").ToString)
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret99.Tables(0).Rows(0)("LstModDt").ToString)
                                    End If
                                    FnAssignDescrFlds(dssel, strprdid, strrateid)
                                    ' Matches the DETAIL name FnInitPage gives its DataSet, so
                                    ' every screen reply has the same root.
                                    dssel.DataSetName = "DETAIL"
                                    StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)

                                    ' Assigning the integer -1 to a String element stores "-1".
                                    StrTmp(0) = -1
                                    Return StrTmp
                                Else 'If record is fetch fail from AL
                                    ' A failed master read answers "1" with message V017 and
                                    ' echoes the request's own record.
                                    StrTmp(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                                    StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                                    Return StrTmp
                                End If
                            End If
                        End If

                    Else 'If Key fileds is blank means nothing is selected then show error message and retun message
                        ' Validation did not pass. The validator's message replaces StrErrMsg, and
                        ' with no Return here control reaches onlymast with code "0".
                        StrErrMsg = StrTmp(1)
                        StrTmp(0) = "0"

                        StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                Case "N"

                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrTmp = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' In N mode the validator's pass code is "-1", unlike M, which tests for "1".
                    If StrTmp(0) = "-1" Then
                        '''''''''' Get comman default fields''''''''''''''''
                        FnAssignDescrFlds(dsobj, strprdid, strrateid)
                        StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrTmp(0) = "-1"
                    Else
                        StrErrMsg = StrTmp(1)
                        StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    End If
                    Return StrTmp

                Case "U"

                    'Check for primary key
                    If strPKID = "-1" Then
                        ' A key of "-1" means no pending entry is selected, so the method answers
                        ' "0" with V017 without touching the data layer.
                        StrTmp(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrTmp
                    Else
                        ' The key is read again from the request's control definition row;
                        ' FnGETUnAuth uses it to find the pending entry.
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        StrLclRet3 = objuna.FnGETUnAuth(strunqid, strPKID)
                        ' dsobj is replaced by the pending-entry wrapper, whose first cell holds
                        ' the screen XML decoded just below.
                        dsobj = objthedll.FnXMLToDS(StrLclRet3(1), "")
                        Dim dsnew0 As New DataSet
                        dsnew0 = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                        ' Effective date, rate id and product now come from the pending copy,
                        ' overriding the request values used for the status lookup below.
                        streffdate = dsnew0.Tables(0).Rows(0)("EffDate")
                        strrateid = dsnew0.Tables(0).Rows(0)("SplRateID")
                        strprdid = dsnew0.Tables(0).Rows(0)("PrdId")

                        '''''''''''''''''''''''' Fetch control data here'''''''''''''''''''
                        Dim dsret9 As DataSet
                        Dim ck As String
                        dsret9 = New DataSet
                        dsret = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, strrateid)
                        If dsret(0) = "1" Then
                            dsret9 = objthedll.FnXMLToDS(dsret(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret9.Tables(0).Rows(0)("SendToEdit").ToString)
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret9.Tables(0).Rows(0)("LstModBy").ToString)
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret9.Tables(0).Rows(0)("LstModDt").ToString)
                        End If
                        ' Only the decoded pending record, with the status entity values, goes
                        ' into the reply.
                        ck = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew0, StrErrMsg)
                        '''''''''''''''''''''''' Fetch control data here'''''''''''''''''''
                        StrTmp(0) = "-1"
                        StrTmp(1) = ck
                        Return StrTmp

                    End If

                Case "V" ' Validate reference field

                    Dim dsnew0 As New DataSet
                    Dim dtret As New DataTable

                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objbl.ScrXmlSchema = _ScrXmlSchema

                    ' The current entity values and dsobj are serialized straight into the
                    ' validator, without first assigning XMLStr as the other modes do.
                    dsret = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

                    ' Anything but "1" returns at once. The reply code is "1" even though
                    ' validation failed, and the validator's message is in the XML.
                    If dsret(0) <> "1" Then
                        StrErrMsg = dsret(1)
                        dsret(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        dsret(0) = "1"
                        Return dsret

                    End If
                    Dim strret As String()

                    ' Here Fngetdata is tested against "-1" rather than for "1" as in M. Any code
                    ' other than "-1" is treated as a fetched row.
                    strret = objdal.Fngetdata(strunqid, strprdid, streffdate, strrateid)
                    If strret(0) <> "-1" Then
                        dsnew0 = objthedll.FnXMLToDS(strret(1), "")
                        dsnew0.Tables(0).TableName = "SAM_tPrdSPLRates"

                        Dim dtC As New DataTable
                        dtret = dsobj.Tables("TBLCONTROLDEF").Copy
                        dtC = dsobj.Tables("TBLCONTROL").Copy
                        dsnew0.Tables.Add(dtret)
                        dsnew0.Tables.Add(dtC)
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        dsnew0.DataSetName = "DETAIL"

                        '''''''''''''''''''''''' Fetch control data here'''''''''''''''''''
                        Dim dsret9 As DataSet
                        dsret9 = New DataSet

                        ' SplRateID and strrateid come from the same request row, so this lookup
                        ' uses the key the fetch above used.
                        dsret = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, SplRateID)
                        If dsret(0) = "1" Then
                            dsret9 = objthedll.FnXMLToDS(dsret(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret9.Tables(0).Rows(0)("SendToEdit").ToString)
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret9.Tables(0).Rows(0)("LstModBy").ToString)
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret9.Tables(0).Rows(0)("LstModDt").ToString)
                        End If
                        '''''''''''''''''''''''' Fetch control data here'''''''''''''''''''
                        StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnew0, StrErrMsg)
                        StrTmp(0) = -1
                        Return StrTmp

                    Else
                        ' No master row: answers "1" with P019 and the request's own record.
                        StrTmp(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strlang, "MSG"), "")
                        StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrTmp
                    End If

                Case "H" ' History data

                    Dim dsHis As New DataSet
                    Dim dtHis As New DataTable
                    ' Opens the connection under the same strunqid again before the history read.
                    objDATxn.FuncCreateConnection(strunqid, strconn)

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    ' History is looked up by the record's HDU_PK_ID. "-1" jumps to onlymast,
                    ' which returns StrTmp with elements that were never assigned on this path, so
                    ' they are Nothing.
                    StrLclRet2 = objdal.FnFetchHis(strunqid, strPKID)
                    If StrLclRet2(0) = "-1" Then
                        GoTo onlymast
                    Else
                        dssel = objthedll.FnXMLToDS(StrLclRet2(1), "")
                        dssel.Tables(0).TableName = "SAM_tPrdSPLRates"

                        Dim dtC As New DataTable
                        dtHis = dsobj.Tables("TBLCONTROLDEF").Copy
                        dtC = dsobj.Tables("TBLCONTROL").Copy
                        dssel.Tables.Add(dtHis)
                        dssel.Tables.Add(dtC)
                        objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        dssel.DataSetName = "DETAIL"

                        Dim dsret9 As DataSet
                        dsret9 = New DataSet

                        dsret = objdal.FnFetchRecStat(strunqid, strprdid, streffdate, SplRateID)
                        If dsret(0) = "1" Then
                            dsret9 = objthedll.FnXMLToDS(dsret(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsret9.Tables(0).Rows(0)("SendToEdit").ToString)
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsret9.Tables(0).Rows(0)("LstModBy").ToString)
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsret9.Tables(0).Rows(0)("LstModDt").ToString)
                        End If

                        StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        StrTmp(0) = -1
                        Return StrTmp
                    End If

                Case "G"
                    Dim DsAFT As New DataSet
                    Dim DsetG As New DataSet

                    ' Drafts are keyed by HDU_PK_ID, the same key GF and GC use to update or
                    ' delete them.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    StrLclRet1 = objdraft.FnGetDraft(strunqid, strPKID)

                    DsAFT = objthedll.FnXMLToDS(StrLclRet1(1), "")
                    ' As with pending entries, the draft reply holds the saved screen XML in its
                    ' first cell and needs a second decode.
                    DsetG = objthedll.FnXMLToDS(DsAFT.Tables(0).Rows(0)(0), "")
                    ' Copies the request's key into the decoded draft, so the reply carries the
                    ' key GF or GC will send back to update or delete this draft.
                    DsetG.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrTmp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsetG, StrErrMsg)
                    StrTmp(0) = "-1"
                    Return StrTmp

            End Select
' Reached when a case neither returns nor jumps, and for a mode not listed. In those cases StrTmp
' holds whatever the branch last assigned, or Nothing elements.
onlymast:
            Return StrTmp



        Catch ex As Exception
            ' Rethrows without changing the stack trace; the Finally block still closes the
            ' connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Runs the write modes inside one transaction per call. Element 0 of the reply is "-1" for a
    ''' committed write and "0" for a rolled-back one; MC returns its own array. AllowOverride is
    ''' passed through to the data-layer writes unchanged.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim strerrorcode As String
        Try
            Dim strreturn As String
            Dim ds As DataSet = New DataSet

            ' strreturn starts at "-1", and later steps can only set it to "0". So the transaction
            ' commits only if none of the checked steps returned something other than "-1".
            strreturn = "-1"
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj) 'get xml from method and converted to dataset
            objDATxn.FuncCreateConnection(strunqid, strconn) 'pass uniqueid to dataaccess
            Dim dtGrClrs, DsMst2, DsMst20, dsstr As New DataSet
            Dim StrTmp, StrTmp20 As String()
            Dim QryApp As DataSet
            Dim strstatus, strstatus2 As String
            Dim yu As String
            Dim strtabname As String

            strtabname = "SAM_tPrdSPLRates"

            Select Case strmode
                ' NC saves a new record and GC saves one that was opened from a draft. Both share
                ' this path, and GC also deletes the draft at the end.
                Case "NC", "GC" ' New record authorize / NEW first time
                    strstatus = "N"
                    strstatus2 = "Y"

                    ' Works on the screen record captured from the request, not on dsobj, so the
                    ' edits below do not change dsobj, which the reply is built from.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objDATxn.FuncBeginTransaction(strunqid, System.Data.IsolationLevel.ReadCommitted)

                    Dim srid As String
                    srid = ds.Tables(0).Rows(0)("SplRateID")
                    TxnFlag = True

                    ' The description columns come from FnAssignDescrFlds on fetch and are dropped
                    ' before the record is stored.
                    ds.Tables(0).Columns.Remove("DSplRateID")
                    ds.Tables(0).Columns.Remove("DPrdID")

                    objdal.ScrXmlSchema = _ScrXmlSchema

                    ' A fresh sequence value for purpose "SRID" is placed in the record before the
                    ' record is serialized for any write.
                    ds.Tables(0).Rows(0)("SRID") = FnSetAutoNum(strunqid, "SRID")
                    yu = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    ' Element 0 of "0" means no approval policy applies; that case is handled by
                    ' the Else branch below.
                    strtmp20 = objuna.FnChkApprv(strunqid, strMnuID)
                    If strtmp20(0) <> "0" Then
                        ' Under an approval policy the record is still inserted, with status flags
                        ' "N","Y" and "N" in place of the "Y","N" and "Y" used when no policy
                        ' applies.
                        StrLclRet = objdal.FnInsPrdDetail(strunqid, strMnuID, yu, StrdtTime, strUsrID, strstatus, strstatus2, "N", AllowOverride, strmode, strlang)
                        StrErrMsg = StrLclRet(1)
                        If StrLclRet(0) <> "-1" Then strreturn = "0"

                        ' Serialized again after the SRID and column changes, so the pending entry
                        ' stores the same record that was inserted.
                        strscreenxml = objthedll.FnDSToXML(ds)
                        'for Setting the parent field info
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                            ' "0" means the parent has no pending entry yet. The parent's is
                            ' inserted from ParentXML first, and the child's is inserted only if
                            ' that returned "-1".
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, _ParentXML) 'Set authstatus to "N" when initial creator save
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml) 'Set authstatus to "N" when initial creator save
                                    If StrLclRet(0) <> "-1" Then strreturn = "0"
                                Else
                                    ' The parent insert failed, so the child entry is skipped and
                                    ' the transaction will roll back.
                                    strreturn = "0"
                                End If


                            Else
                                ' The parent already has a pending entry, so only this screen's
                                ' entry is added.
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml) 'Set authstatus to "N" when initial creator save
                                If StrLclRet(0) <> "-1" Then strreturn = "0"
                            End If
                        Else 'If parentmnuid=""
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml) 'Set authstatus to "N" when initial creator save
                            If StrLclRet(0) <> "-1" Then strreturn = "0"
                        End If 'end of parentmnuid condition

                    Else
                        ' With no approval policy, the record (with its new SRID) is written at once,
                        ' with LSTAPPRVDBY "AUTO" and both dates set to the request time.
                        strstatus = "Y"
                        strstatus2 = "N"
                        ' A copy takes the audit columns, leaving ds as it was.
                        dsstr = ds.Copy()
                        FnAssignToDS(dsstr, "LSTMODBY", strUsrID)
                        FnAssignToDS(dsstr, "LSTMODDT", StrdtTime)
                        FnAssignToDS(dsstr, "LSTAPPRVDBY", "AUTO")
                        FnAssignToDS(dsstr, "LSTAPPRVDDT", StrdtTime)

                        yu = objthedll.FnDSToXML(dsstr)
                        StrLclRet = objdal.FnInsPrdDetail(strunqid, strMnuID, yu, StrdtTime, strUsrID, strstatus, strstatus2, "Y", AllowOverride, strmode, strlang)
                        ' In a one-line If, both statements after Else belong to Else. A "-1"
                        ' result appends P020 and keeps strreturn. Any other result uses the data
                        ' layer's message and forces a rollback.
                        If StrLclRet(0) = "-1" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strlang, "MSG"), "") Else StrErrMsg = StrLclRet(1) : strreturn = "0"

                    End If
                    If strmode = "GC" Then
                        ' GC removes the draft it was opened from, keyed by the request's
                        ' HDU_PK_ID. A result other than "-1" appends P027 and forces a rollback.
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strreturn = "0"

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strlang, "MSG"), "")
                        End If
                    End If

                    If strreturn = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                    End If

                ' Saves changes to an existing record. Without an approval policy it writes the
                ' master row directly. With one, it creates or replaces the pending entry.
                Case "MC" ' Modify and save record
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    objDATxn.FuncBeginTransaction(strunqid, System.Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    Dim GcSplRateId As String = ds.Tables(0).Rows(0)("SplRateID")
                    StrTmp = objuna.FnChkApprv(strunqid, strMnuID)
                    ' The no-policy write uses dsobj, which still has its description columns. The
                    ' policy path writes ds, parsed from the screen XML.
                    yu = objthedll.FnDSToXML(dsobj)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    If StrTmp(0) = "0" Then 'If Appr policy is not applicable then update data into master
                        dsstr = objthedll.FnXMLToDS(yu, "") 'ds replaced with dsstr
                        FnAssignToDS(dsstr, "LSTMODBY", strUsrID)
                        FnAssignToDS(dsstr, "LSTMODDT", StrdtTime)
                        FnAssignToDS(dsstr, "LSTAPPRVDBY", "AUTO")
                        FnAssignToDS(dsstr, "LSTAPPRVDDT", StrdtTime)

                        strxml = objthedll.FnDSToXML(dsstr)
                        ' Audit columns are stamped with the user and "AUTO" before the master
                        ' update, using flags "N","Y".
                        StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, strxml, StrdtTime, strUsrID, AllowOverride, "N", "Y", strmode, strlang)
                        If StrLclRet(0) <> "-1" Then strreturn = "0"
                    Else
                        ' "0" means this record has no pending entry yet. The master is updated
                        ' with flag "Y", and a new pending entry is written with the same parent
                        ' handling as create.
                        StrTmp = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrTmp(0) = "0" Then
                            strstatus = "N"
                            strstatus2 = "Y"

                            yu = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, yu, StrdtTime, strUsrID, AllowOverride, strstatus2, "N", strmode, strlang)
                            If StrLclRet(0) <> "-1" Then strreturn = "0"

                            strscreenxml = objthedll.FnDSToXML(ds)

                            ' The same parent-first rule as create: the parent's pending entry is
                            ' inserted from ParentXML before this screen's entry when the parent
                            ' has none.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, _ParentXML) 'Set authstatus to "N" when initial creator save
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml) 'Set authstatus to "N" when initial creator save
                                        If StrLclRet(0) <> "-1" Then strreturn = "0"
                                    Else
                                        strreturn = "0"
                                    End If

                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml) 'Set authstatus to "N" when initial creator save
                                    If StrLclRet(0) <> "-1" Then strreturn = "0"
                                End If
                            Else 'If parentmnuid=""
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, StrdtTime, strscreenxml) 'Set authstatus to "N" when initial creator save
                                If StrLclRet(0) <> "-1" Then strreturn = "0"
                            End If 'end of parentmnuid condition

                        Else

                            strscreenxml = objthedll.FnDSToXML(ds)
                            ' A pending entry already exists, so it is overwritten in place with
                            ' the new screen XML.
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrdtTime)
                            If StrLclRet(0) <> "-1" Then strreturn = "0"


                        End If
                    End If 'Appr policy is applicable
                    If strreturn = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    ' P001 is appended after either the commit or the rollback. This mode returns
                    ' StrLclRet directly, skipping the shared tail, so StrRet is not updated.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' Approves a pending entry. FnApprove returns "1" with the approved record, and
                ' "2" to "5" are refusals that map to their own message codes.
                Case "A" 'approve mode

                    QryApp = New DataSet
                    dtGrClrs = New DataSet
                    DsMst2 = New DataSet
                    DsMst20 = New DataSet
                    Dim strstatus1, strstatus3 As String
                    strstatus1 = "N"
                    strstatus3 = "Y"
                    objDATxn.FuncBeginTransaction(strunqid, System.Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    Dim intcount As Integer
                    Dim StrApprRet As String()
                    StrApprRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, StrdtTime)
                    If StrApprRet(0) = "1" Then
                        QryApp = objthedll.FnXMLToDS(StrApprRet(1), "")
                        ' The first cell of the approval reply is the stored screen XML; it is
                        ' decoded into the record that goes to the master table.
                        DsMst20 = objthedll.FnXMLToDS(CStr(QryApp.Tables(0).Rows(0)(0)), "")
                        DsMst2 = DsMst20.Copy
                        ' Copies every approval-reply column after the first into all rows of the
                        ' record. With three columns, indexes 1 and 2 are written and index 0, the
                        ' XML, is skipped.
                        For intcount = 1 To QryApp.Tables(0).Columns.Count - 1
                            FnAssignToDS(DsMst2, QryApp.Tables(0).Columns(intcount).ToString(), CStr(QryApp.Tables(0).Rows(0)(intcount)))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        yu = objthedll.FnDSToXML(DsMst2)
                        StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, yu, StrdtTime, strUsrID, AllowOverride, strstatus1, strstatus3, strmode, strlang)
                        ' The pending entry is deleted only when the master update returned "-1",
                        ' so the outcome is "-1" only when both steps succeed.
                        If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        ' P003 reports a completed approval; E014 covers a failure in the update
                        ' or the delete.
                        If StrLclRet(0) = "-1" Then
                            strerrorcode = "P003"
                        Else
                            strerrorcode = "E014"
                        End If

                    ElseIf StrApprRet(0) = "2" Then
                        ' Each refusal code sets StrLclRet(0) to "0", which forces the rollback
                        ' below.
                        strerrorcode = "P014"
                        StrLclRet(0) = "0"
                    ElseIf StrApprRet(0) = "3" Then
                        strerrorcode = "P007"
                        StrLclRet(0) = "0"
                    ElseIf StrApprRet(0) = "4" Then
                        strerrorcode = "V040"
                        StrLclRet(0) = "0"
                    ElseIf StrApprRet(0) = "5" Then
                        strerrorcode = "P008"
                        StrLclRet(0) = "0"
                    End If

                    ' The commit happens when the master update and the pending delete both
                    ' returned "-1". Other results, the refusals "2" to "5" among them, roll back
                    ' and answer "0".
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        StrRet(0) = "0"
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                    ' strerrorcode is set by each branch above except when FnApprove answers
                    ' outside "1" to "5".
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strerrorcode, "PROCESS", objthedll.FNReadResource(strerrorcode, strlang, "MSG"), "")
                    ' The shared tail after the Select builds StrLclRet(1) again from dsobj, so
                    ' the reply carries dsobj with the messages, not DsMst2.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMst2, StrErrMsg)

                ' Stores the screen XML as a new draft inside its own transaction. "-1" appends
                ' P005 and commits; any other result appends P026 and rolls back.
                Case "NF" 'Insert Draft mode

                    Dim dsn As DataSet = New DataSet

                    objDATxn.FuncBeginTransaction(strunqid, System.Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, StrdtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        ' The empty dsn only carries the message here; the shared tail replaces
                        ' StrRet(1) with dsobj's XML.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsn, StrErrMsg)
                        StrRet(0) = "-1"
                    Else 'If Draft save sucessfull
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsn, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Case "GF" ' Modify draft mode

                    Dim dsn As DataSet = New DataSet
                    ' The draft to overwrite is the one whose key the G fetch placed in the
                    ' control definition row.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strunqid, System.Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True

                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, StrdtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsn, StrErrMsg)
                        StrRet(0) = "-1"
                    Else 'If Draft save sucessfull
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsn, StrErrMsg)
                    End If
                    If StrRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                ' Rejects a pending entry. When FnReject returns "-1", the master row is updated
                ' with status "R" and the integer 0 in the flag position.
                Case "R" 'Reject mode

                    Dim strstatus4 As String
                    Dim strrejint As Integer
                    strstatus4 = "R"
                    strrejint = 0
                    objDATxn.FuncBeginTransaction(strunqid, System.Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) = "-1" Then StrLclRet = objdal.FnUpdPrdRate(strMnuID, strunqid, strscreenxml, StrdtTime, strUsrID, AllowOverride, strstatus4, strrejint, strmode, strlang)

                    ' P004 follows a reject where both steps returned "-1"; E001 follows any other
                    ' result, and a rollback follows it.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strlang, "MSG"), "")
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

            End Select

            ' The shared tail for every mode except MC: the reply XML is rebuilt from dsobj and
            ' the accumulated messages, and StrRet(0) keeps the code set above.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Still True after an exception thrown inside a transaction, or on a path that did not
            ' clear it, so the open transaction is rolled back before the connection closes.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Serializes list data from objsys for the given purpose. It builds its own strunqid from the
    ''' request's screen, user and time, because FnAssgnEvToStr is not called here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim objcolnentvar, objcolnentdefvar As Collection
        Dim dsEntvar As New DataSet
        Dim dsdefva, dsRegData As New DataSet

        objcolnentvar = New Collection
        objcolnentdefvar = New Collection

        Try

            objxmlmsg.FuncGetXMLString(strxml, dsEntvar, dsdefva, StrErrMsg)

            strScrID = dsEntvar.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEntvar.Tables(0).Rows(0).Item("evUsrId")
            StrdtTime = dsEntvar.Tables(0).Rows(0).Item("evDateTime")
            ' Same composition as FnAssgnEvToStr: user, then screen, then time, joined with no
            ' separator. "U1", "S2" and "T3" give "U1S2T3".
            strunqid = strUsrID & strScrID & StrdtTime

            ' Both collections are new and empty when passed in.
            dsRegData = objsys.FnRtnListItem(strunqid, strPurpose, objcolnentvar, objcolnentdefvar)
            FnRtnListItem = objthedll.FnDSToXML(dsRegData)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets evTASKNAME from the record's IsParent flag and echoes the record back with code "-1".
    ''' No data-layer call is made.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
        Try

            ' Fills the class fields colnEntVar and ds, not locals.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' Only the exact value "Y" selects TopLevelDi; anything else selects TopLevelEn.
            If ds.Tables(0).Rows(0)("IsParent") = "Y" Then
                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TopLevelDi")
            Else
                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TopLevelEn")
            End If

            StrRet(0) = "-1"

            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen by stamping the business date and branch from the request's entity
    ''' values into the control row. No database call is made.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String) As String()
        Try
            Dim dsret As New DataSet
            Dim strrea(2) As String
            dsret.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsret, StrErrMsg, _ScrXmlSchema)
            ' Requires a TBLCONTROL table with at least one row in the request, or the row access
            ' throws.
            dsret.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            dsret.Tables("TBLCONTROL").Rows(0)("OpBrid") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")

            strrea(0) = "-1"
            strrea(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsret, StrErrMsg)
            Return strrea
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes a special rate in mode D: the pending entries go first, then the master row, inside
    ''' one transaction. "-1" in element 0 means committed.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String)
        Try
            StrRet(0) = "-1"

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            objDATxn.FuncBeginTransaction(strunqid, System.Data.IsolationLevel.ReadCommitted)
            TxnFlag = True

            Dim rtr As String
            rtr = "-1"
            strXML = objthedll.FnDSToXML(dsobj)

            ' Only D is handled. Any other mode leaves TxnFlag True, so the Finally block rolls
            ' back the empty transaction.
            Select Case strmode
                Case "D"
                    strXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' "-1" lets the delete go ahead directly. Any other answer sends it through
                    ' the FnSplRateSeditChk check below.
                    rtr = objdal.FnSplRateAppChk(strunqid, strprdid, streffdate, strrateid)
                    If rtr = "-1" Then
                        ' Pending entries for this key are removed before the master row. If
                        ' removal does not return "-1", the master delete is skipped and the
                        ' result code leads to a rollback.
                        StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelPrdRateDetl(strunqid, strprdid, streffdate, strrateid)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' Only element 0 is set here. "-1" allows the same two-step delete;
                        ' anything else appends V099 and rolls back.
                        StrLclRet(0) = objdal.FnSplRateSeditChk(strunqid, strprdid, streffdate)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelPrdRateDetl(strunqid, strprdid, streffdate, strrateid)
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

                    ' StrLclRet(0) is "-1" only when the master delete succeeded, so any earlier
                    ' failure rolls back and answers "0".
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
            End Select

            ' The reply is rebuilt from dsobj and the messages, replacing the text placed in
            ' StrLclRet(1) above.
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
    ''' Reserves the next value for strPurpose from the sequence creator and returns it as a string,
    ''' or Nothing when the sequence returns no row.
    ''' </summary>
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim strNxtNumVal As String
            Dim dtValNxtNumVal As New DataSet
            Dim dssav As New DataSet
            ' strBrID is not passed to this read; it is only passed to SetNextValue below.
            dtValNxtNumVal = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, ""), "")

            If dtValNxtNumVal.Tables.Count > 0 AndAlso dtValNxtNumVal.Tables(0).Rows.Count > 0 Then
                strNxtNumVal = dtValNxtNumVal.Tables(0).Rows(0).Item("Value")
                dssav = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strNxtNumVal, strPurpose, "", strBrID), "")
                ' If the set call reports Changed other than "0", its Value wins. A read of 105
                ' answered with Changed "1" and Value 106 returns 106; with Changed "0" it returns
                ' 105.
                If dssav.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strNxtNumVal = dssav.Tables(0).Rows(0).Item("Value")
                End If
                Return strNxtNumVal

            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw


        Finally

        End Try
    End Function

    ''' <summary>
    ''' Unpacks a request into the shared fields. Event tags give user, screen, mode, menu, branch,
    ''' language and time. The first record row gives the key fields, and the control definition row
    ''' gives HDU_PK_ID. It fills the class field colnEntVar directly and gives the caller the
    ''' record through DS.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim Ds1 As New DataSet
            ' The first parse, with the screen schema, fills colnEntVar and DS. The second gives
            ' the event tags as the first table of Ds1, which the lines below read.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, Ds1, DS, StrErrMsg)

            strScrID = Ds1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = Ds1.Tables(0).Rows(0).Item("evUsrId")
            strmode = Ds1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = Ds1.Tables(0).Rows(0).Item("evMnuId")
            stropbrid = Ds1.Tables(0).Rows(0).Item("evBrId")
            strlang = Ds1.Tables(0).Rows(0).Item("evUsrBrwLang")

            StrdtTime = Ds1.Tables(0).Rows(0).Item("evDateTime")
            strTblName = DS.Tables(0).TableName
            ' Concatenating user, screen and time names the connection and transaction for the
            ' whole call, so every data call in the request must get this same string.
            strunqid = strUsrID & strScrID & StrdtTime
            ' Reads the connection string fresh from configuration on each request.
            strconn = objconfig.GetCnStr
            streffdate = DS.Tables(0).Rows(0).Item("EffDate")
            ' Builds the pending-entry key from product, rate and date joined with "|". Product
            ' "10", rate "3" and date "D" give "10|3|D".
            strScrMVal = DS.Tables(0).Rows(0).Item("PrdId") + "|" + DS.Tables(0).Rows(0).Item("SplRateID") + "|" + DS.Tables(0).Rows(0).Item("EffDate")
            strrateid = DS.Tables(0).Rows(0).Item("SplRateID")
            strprdid = DS.Tables(0).Rows(0).Item("PrdId")
            ' The rate description column is used as the display text for pending entries and
            ' drafts, so the request record must carry a DSplRateID column.
            strdispfld = DS.Tables(0).Rows(0).Item("DSplRateID")
            strKyFlds = strScrMVal
            strscreenxml = objthedll.FnDSToXML(DS)
            ' The request must include a TBLCONTROLDEF table with an HDU_PK_ID column, or this
            ' line throws before any mode runs.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Looks up the product description and rate name and writes them into DPrdID and DSplRateID on
    ''' every row of the record table. Any result other than "-1" leaves the DataSet unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet, ByVal prdid As String, ByVal splrate As String)
        Try
            Dim strdspdba() As String
            Dim dsdspdba As New DataSet
            strdspdba = objdal.FnGetDescFld(strunqid, prdid, splrate)

            ' A "-1" reply is expected to hold two tables: the product description row first and
            ' the rate name row second.
            If strdspdba(0) = "-1" Then
                dsdspdba = objthedll.FnXMLToDS(strdspdba(1), "")

                FnAssignToDS(ds, "DPrdID", dsdspdba.Tables(0).Rows(0).Item("Prddesc"))
                FnAssignToDS(ds, "DSplRateID", dsdspdba.Tables(1).Rows(0).Item("SplRateName"))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets one named column to the same string in every row of the first table, adding the column
    ''' as a String column if it does not exist. Other tables are not touched.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim FndColn As Boolean = False
        Dim DtCol As New DataColumn
        Dim intcnt As Integer
        Try
            'Check for column existing
            For intcnt = 0 To DSet.Tables(0).Columns.Count - 1
                ' Finds the column by exact name; the first match ends the search.
                If DSet.Tables(0).Columns(intcnt).ColumnName = ItmName Then
                    FndColn = True
                    Exit For
                End If
            Next
            'If not column then create the column and assign value
            If FndColn = False Then
                ' A new column starts as DBNull in existing rows until the loop below writes them.
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            'Assign value to every row
            For intcnt = 0 To DSet.Tables(0).Rows.Count - 1
                ' An empty ItmName writes no row, and a table with no rows gets the column but no
                ' values.
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(intcnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The screen schema passed to FuncGetXMLString when requests are parsed, and copied to objbl
    ''' and objdal before validation and writes.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    'Added these properites for referancing the screenname,Mnuname,caption
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value makes the create and modify paths insert the parent's pending entry from
    ''' ParentXML before this screen's entry.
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
    ''' Stored as the parent's pending entry by the save paths when that parent has none.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

End Class
End Namespace
