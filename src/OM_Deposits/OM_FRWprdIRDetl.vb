' Serves one screen whose data is a header row keyed by RefID, BorrwID, ClaimNo, CyID, IRType and
' EffDate, plus a grid of slab rows carried as XML in TBLCONTROL.GrdIRDET_GrdXml. Each public
' entry point takes the screen XML, and FnAssgnEvToStr first fills the class fields (mode, keys,
' user, branch, connection key) that the later steps read. FnFetchFrmDB fills the screen for new,
' modify, pending, draft, view and history modes. FnSetToDB saves, queues for approval, approves,
' rejects or keeps drafts inside one transaction, and FnDeleteFrmDB removes a record. Results come
' back as a status code plus the screen XML with appended messages.
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports System.Data.SqlClient
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBS.BL_DEPOSITS
Imports THEMEPROCBS.DAL_DEPOSITS
Imports THEMEPROCBS.THEMEPROCBSGEN
Namespace OM_DEPOSITS

    Public Class OM_FRWprdIRDetl
        ''' <summary>
        ''' Messages accumulate here through FuncAppendMessage. As a field it is not reset by the
        ''' shown methods, so on an instance that serves several calls each call appends to the
        ''' messages left by the earlier ones.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>" 'Error String
        ''' <summary>
        ''' Passed on to objbl and to FuncGetXMLString. Callers set ScrXmlSchema and ScrXmlCaption
        ''' before using the entry points, so that validation and parsing use this screen's schema.
        ''' </summary>
        Dim _ScrXmlSchema As String 'XML CDU path in String 
        Dim _ScrXmlCaption As String 'Screen title string 
        Dim strDtTime As String 'Current Date and time format of YYYY-MM-DD 
        Dim streffdt As String 'EFFECITVE DATE
        Dim strconn As String 'Connection string
        ''' <summary>
        ''' Key under which objDATxn opens, uses and closes the connection and transaction.
        ''' FnAssgnEvToStr builds it from the user id, menu id and request date-time, so every data
        ''' call in one request has to pass this same value.
        ''' </summary>
        Dim strunqid As String 'User id
        ''' <summary>
        ''' Shared result array of FnSetToDB and FnDeleteFrmDB. Element 0 is the status (-1 success,
        ''' other values failure) and element 1 is the screen XML. FnFetchFrmDB declares its own
        ''' local StrRet, which hides this field.
        ''' </summary>
        Dim StrRet(2) As String 'Return String array
        Dim strdraft As String 'Draft id
        ''' <summary>
        ''' Holds the latest two-element reply from a business or data call. Several branches return
        ''' it directly, so its element 0 doubles as the status sent back.
        ''' </summary>
        Dim StrLclRet(2) As String   'Return String array
        Dim struniqueid As String 'Unique id
        Dim strmode As String 'Mode
        Dim strCrtdBy As String 'CreatedBy
        ''' <summary>
        ''' Pipe-joined record key built by FnAssgnEvToStr. The approval queue calls (fetch, insert,
        ''' approve, reject, delete) identify the record by it together with the menu id and branch.
        ''' </summary>
        Dim strScrMVal As String 'Screen main value
        Dim strScrID As String 'Screen id
        Dim strUsrID As String ' USer ID
        Dim strKyFlds As String 'Key field
        Dim strPKID As String 'Primary key Id
        ''' <summary>
        ''' Name of the first table in the request dataset. Key columns are read from that table, so
        ''' it has to carry RefID, BorrwID, ClaimNo, CyID and IRType.
        ''' </summary>
        Dim strTblName As String ' Table name
        Dim stropbrid As String ' Operating branch
        Dim strdispfld As String ' Display field
        Dim strMnuID As String ' Menu ID
        Dim strLang As String ' USer Language
        Dim strxml As String 'DS to XML string
        Dim strscreenxml As String 'String varaible to hold XML
        Dim strprdid As String 'Product id
        Dim strclaimno As String 'Claim number
        Dim strborrowid As String 'Borrower id
        Dim strcyid As String 'Currency id
        Dim strlinkid As String 'Link id
        Dim strsel() As String 'String array
        Dim colnEntVar() As Collection 'Collection Array
        Dim colparam As Collection 'Collection
        Dim colln As Collection 'Collection
        Dim dsun As New DataSet  ' Dataset holds Unauthorized
        Dim dsnew As New DataSet 'Dataset holds Normal/new mode DS
        ''' <summary>
        ''' Request dataset filled by FnAssgnEvToStr. U mode replaces it with the pending copy, R
        ''' mode strips its control tables before saving, and FnRtnListItem replaces it with a fresh
        ''' dataset.
        ''' </summary>
        Dim dsobj As New DataSet 'Dataset
        Dim dsapp As New DataSet 'Dataset 
        Dim dsdraft As New DataSet 'Dataset 
        ''' <summary>
        ''' Used by FnCallFrmUIEvent and by the modify branch of FnFetchFrmDB for the unwrapped
        ''' pending record, so both uses share this one field.
        ''' </summary>
        Dim ds As New DataSet 'Dataset 
        Dim dsHis As New DataSet 'Dataset 
        Dim dssel As New DataSet  ' Dataset holds Unauthorized
        Dim strirtype As String
        ''' <summary>
        ''' True from the moment a transaction begins until it is committed or rolled back. The
        ''' Finally blocks roll back whenever it is still True, which covers exceptions and early
        ''' returns.
        ''' </summary>
        Dim TxnFlag As Boolean
        Private _ParentMnuId As String
        Private _ParentScrId As String
        ''' <summary>
        ''' Read only together with ParentMnuId in FnSetToDB. When the parent menu has no pending
        ''' entry yet, this XML is queued for the parent before the record's own entry.
        ''' </summary>
        Private _ParentXML As String 'List Item purpose
        ''' <summary>
        ''' IsRevActLvl of the request header, passed as the last argument to each FnUpdate call.
        ''' </summary>
        Private strRev As String
        Dim objxmlmsg As New clsXMLMessage 'Object for XML Message
        Dim objsys As New clsTHEMEPROCBS  'Object for Channel
        Dim objTHEMEPROCBSGEN As New clsTHEMEPROCBSGEN
        Dim objtheysdll As New StrManip 'Object for string class
        Dim objdraft As New DAL_Draft  'Object for Draft class
        Dim objuna As New TTUnAuthorized  'Object for UnAuthorized class
        Dim objDATxn As New DAComCon 'Object for Dataccess class
        Dim objthedll As New StrManip 'Object for String class
        Dim objconfig As New CBS_Config 'Object for Config class
        Dim objbl As New BL_FRWIntRateDetail
        Dim objdal As New DAL_FRWIntRateDetl
        Dim objSeqGen As New DAComCon_SeqCreator
        Public Property ScrXmlSchema() As String
            Get
                'Set the property value to variable
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                'Set the property value to variable
                _ScrXmlSchema = value
            End Set
        End Property

        Public Property ScrXmlCaption() As String
            Get
                'Set the property value to variable
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                'Set the property value to variable
                _ScrXmlCaption = value
            End Set
        End Property
        Public Property ParentScrId() As String
            Get
                ParentScrId = _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property
        ''' <summary>
        ''' When this is non-empty, saves that queue a record for approval also make sure the parent
        ''' menu has a pending entry holding ParentXML.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                ParentMnuId = _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property
        Public Property ParentXML() As String
            Get
                ParentXML = _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads the request, opens the connection and fills the screen according to strmode.
        ''' Element 0 is -1 when the screen was filled and 1, 0 or 6 otherwise, and element 1 holds
        ''' the screen XML with messages. A mode not listed in the Select returns the empty local
        ''' array, and so does H when its history fetch fails.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
            Try
                Dim StrRet(2) As String   'Return String array
                Dim dtbDelvTrn As New DataTable 'Delivery channel data table
                Dim dtbDelvBrn As New DataTable 'Delivery Branch data table
                Dim dsDelvTrn As New DataSet  'Delivery channel data set
                Dim dsDelvBrn As New DataSet  'Delivery Branch data table
                Dim strbrid As String 'Branch ID declaration
                ' Must run before the connection is opened, because it sets strunqid and strconn
                ' as well as every key field that the branches below read.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strunqid, strconn)
                '======================================================================
                'Function              : FnFetchFrmDB
                '=======================================================================
                strbrid = dsobj.Tables(strTblName).Rows(0)("RefID")
                Select Case strmode

                    ' New mode needs FnRecValdtn to answer -1, the same answer that sends
                    ' FnSetToDB down its insert path. Any other answer returns status 1 with the
                    ' validator's text in place of the messages.
                    Case Is = "N" 'Normal mode
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                        If StrLclRet(0) = "-1" Then
                            ' For a valid new record, FnAssignDescrFlds is called and the screen
                            ' is returned with status -1.
                            FnAssignDescrFlds(dsobj, strprdid)
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = StrLclRet(1)
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(1) = XMLStr
                        End If

                    ' Modify mode needs the opposite answer, 1, which FnSetToDB treats as the
                    ' modify path. The record is then shown from the approval queue if a pending
                    ' copy exists, and otherwise from the stored rows.
                    Case Is = "M"   'Modify mode
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                        If StrLclRet(0) = "1" Then
                            ' Code 6 stops with message P009. Code 0 means there is no pending
                            ' copy and leads to the stored record. Any other code means StrRet(1)
                            ' holds the queue rows, whose first cell is the screen XML that
                            ' FnSetToDB queued.
                            StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrRet(0) = "6" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Exit Select
                            End If

                            If StrRet(0) <> "0" Then 'Unauthorized records found
                                dsun = objthedll.FnXMLToDS(StrRet(1))

                                ' Unwraps the nested XML. The queue row is itself XML, and its
                                ' first column holds the full screen dataset saved at submission,
                                ' so ds becomes that screen as it was when queued.
                                ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))

                                ' An empty pending screen leaves the Select with StrRet still
                                ' holding the queue reply and its non-zero code.
                                If ds.Tables(0).Rows.Count <= 0 Then Exit Select

                                ' The pending branches pass N as the first flag and the
                                ' stored-record branches pass Y; keep that pairing when adding a
                                ' branch.
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                Dim dsRec As New DataSet

                                ' FnFetchRecStat reports code 1 with the row's SendToEdit,
                                ' LstModBy and LstModDt, which are copied into
                                ' evRecModifiedStatus, evModifiedBy and evModifiedDate. Any other
                                ' code leaves those entity values as they came in. The same block
                                ' repeats in U, V and H.
                                StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                                If StrLclRet(0) = "1" Then
                                    dsRec = objthedll.FnXMLToDS(StrLclRet(1))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRec.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRec.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRec.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                                ' OpBrid is overwritten with the branch of the current request, so
                                ' the returned screen carries the caller's branch rather than the
                                ' one stored in the queued XML.
                                ds.Tables("TBLCONTROL").Rows(0)("OpBrid") = stropbrid

                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                                Return StrRet

                            Else 'Authorized record 

                                ' For this fetch, code 1 means found, unlike the history fetch in
                                ' H, where success is -1. The reply holds two tables: the header
                                ' first and the slab rows second.
                                strsel = objdal.FnFetchIntDetl(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                                If strsel(0) = "1" Then

                                    dsHis = objthedll.FnXMLToDS(strsel(1))
                                    ' The header fields are read from Tables(0) before its
                                    ' removal below. The detail table left afterwards is
                                    ' renamed ITEMDET and sent as the grid XML.
                                    dsHis.Tables(0).TableName = "Ref_tFRWPrdIRHdr"
                                    dsHis.Tables(1).TableName = "Ref_tFRWPrdIRDetl"

                                    ' Modify mode copies only the slab types and IRID into the
                                    ' request header. V and H also copy IsRevActLvl.
                                    dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                                    dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                                    dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                                    dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("Irid")

                                    dsHis.Tables.Remove("Ref_tFRWPrdIRHdr")
                                    dsHis.Tables("Ref_tFRWPrdIRDetl").TableName = "ITEMDET"
                                    dsHis.DataSetName = "NewDataSet"
                                    ' FnXMLInAttrFrmt stores the slab rows in attribute form in
                                    ' GrdIRDET_GrdXml. FnSetToDB later reads this same cell back
                                    ' with FnXMLToDS and expects the GrdRecStatus and IRID columns
                                    ' there.
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                                    FnAssignDescrFlds(dsobj, strprdid)
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                                    Dim dsRec As New DataSet
                                    StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                                    If StrLclRet(0) = "1" Then
                                        dsRec = objthedll.FnXMLToDS(StrLclRet(1))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRec.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRec.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRec.Tables(0).Rows(0).Item("LstModDt"))
                                    End If

                                    dsobj.Tables("TBLCONTROL").Rows(0)("OpBrid") = stropbrid
                                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    ' Assigning the integer -1 to a String element stores the text
                                    ' -1, the same value the other branches compare against.
                                    StrRet(0) = -1
                                    Return StrRet
                                Else
                                    ' When no stored rows are found for the key, the reply is
                                    ' status 1 with message V017.
                                    StrRet(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrRet
                                End If
                            End If
                        Else
                            ' When the validator does not answer 1, its text replaces StrErrMsg
                            ' entirely instead of being appended to it.
                            StrRet(0) = "1"
                            StrErrMsg = StrLclRet(1)
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If

                    Case Is = "U" 'Unauthorised
                        ' U mode opens a queued record by its HDU_PK_ID. A value of -1 means no
                        ' record was chosen, and the reply is status 0 with message V017.
                        If strPKID = "-1" Then
                            StrRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If

                        Dim strUnAuth() As String
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        strUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                        ' dsobj is replaced by the queue reply and then unwrapped into dsRec,
                        ' whose first cell holds the screen XML saved when the record was queued.
                        dsobj = objthedll.FnXMLToDS(strUnAuth(1))
                        Dim dsRec As New DataSet
                        dsRec = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                        ' The key fields are re-read from the pending copy, so FnFetchRecStat
                        ' looks up the record that was queued rather than the one in the request.
                        ' strTblName still names the request's first table, so the pending copy
                        ' must contain a table of that name.
                        strprdid = dsRec.Tables(strTblName).Rows(0).Item("RefID")
                        strborrowid = dsRec.Tables(strTblName).Rows(0).Item("BorrwID")
                        strclaimno = dsRec.Tables(strTblName).Rows(0).Item("ClaimNo")
                        strcyid = dsRec.Tables(strTblName).Rows(0).Item("CyID")
                        strirtype = dsRec.Tables(strTblName).Rows(0).Item("IRType")
                        streffdt = dsRec.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("EffDate")

                        Dim dsRec1 As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                        If StrLclRet(0) = "1" Then
                            dsRec1 = objthedll.FnXMLToDS(StrLclRet(1))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRec1.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRec1.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRec1.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        dsRec.Tables("TBLCONTROL").Rows(0)("OpBrid") = stropbrid
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsRec, StrErrMsg)

                        'Return the XML
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr

                    ' Draft mode reads the draft stored by FnSetToDB in mode NF. Its first cell
                    ' holds strscreenxml, which is the whole request dataset as it was at that
                    ' time.
                    Case Is = "G" 'Draft
                        Dim strxml As String 'String
                        Dim dsDraftRec As New DataSet 'Dataset 
                        Dim strDraftRet() As String
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") 'Pk id fetchen
                        strDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                        strxml = strDraftRet(1)
                        dsDraftRec = objthedll.FnXMLToDS(strxml)
                        dsdraft = objthedll.FnXMLToDS(dsDraftRec.Tables(0).Rows(0).Item(0))

                        ' HDU_PK_ID is written back into the draft so that a later save in mode GF
                        ' updates this draft and mode GC deletes it, since both take strPKID from
                        ' that cell.
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        dsdraft.Tables("TBLCONTROL").Rows(0).Item("OpBrid") = stropbrid
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft, StrErrMsg)
                        'Return the XML
                        StrRet(0) = -1

                    Case Is = "V" ' View

                        objbl.ScrXmlCaption = _ScrXmlCaption
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                        ' View needs the validator to answer 1. Otherwise StrLclRet itself is
                        ' returned with status 1 and the validator's text in place of StrErrMsg.
                        If Not StrLclRet(0) = "1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrLclRet(0) = "1"
                            Return StrLclRet
                        End If

                        Dim strsel() As String
                        strsel = objdal.FnFetchIntDetl(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                        If strsel(0) = "1" Then
                            dsHis = objthedll.FnXMLToDS(strsel(1))
                            dsHis.Tables(0).TableName = "Ref_tFRWPrdIRHdr"
                            dsHis.Tables(1).TableName = "Ref_tFRWPrdIRDetl"

                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")

                            dsHis.Tables.Remove("Ref_tFRWPrdIRHdr")
                            dsHis.Tables("Ref_tFRWPrdIRDetl").TableName = "ITEMDET"
                            dsHis.DataSetName = "NewDataSet"
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dsRec As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                            If StrLclRet(0) = "1" Then
                                dsRec = objthedll.FnXMLToDS(StrLclRet(1))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRec.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRec.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRec.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            dsobj.Tables("TBLCONTROL").Rows(0)("OpBrid") = stropbrid
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        End If
                        ' Reached only when no stored rows were found, and answered with status 1
                        ' and message P019.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1"
                        StrRet(1) = XMLStr
                        Return StrRet

                    Case Is = "H"

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        ' History is looked up by the request's HDU_PK_ID used as a link id, not
                        ' by the key fields. The key fields are still used for FnFetchRecStat
                        ' below.
                        strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        Dim strsel() As String
                        strsel = objdal.FnFetchIntDetl_H(strunqid, strlinkid)
                        If strsel(0) = "-1" Then
                            dsHis = objthedll.FnXMLToDS(strsel(1))
                            dsHis.Tables(0).TableName = "Ref_tFRWPrdIRHdr"
                            dsHis.Tables(1).TableName = "Ref_tFRWPrdIRDetl"

                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") = dsHis.Tables(0).Rows(0).Item("DurSlabType")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") = dsHis.Tables(0).Rows(0).Item("AmtSlabType")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") = dsHis.Tables(0).Rows(0).Item("PerSlabType")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = dsHis.Tables(0).Rows(0).Item("IRID")
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IsRevActLvl") = dsHis.Tables(0).Rows(0).Item("IsRevActLvl")

                            dsHis.Tables.Remove("Ref_tFRWPrdIRHdr")
                            dsHis.Tables("Ref_tFRWPrdIRDetl").TableName = "ITEMDET"
                            dsHis.DataSetName = "NewDataSet"
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = objthedll.FnXMLInAttrFrmt(dsHis)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            Dim dsRec As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                            If StrLclRet(0) = "1" Then
                                dsRec = objthedll.FnXMLToDS(StrLclRet(1))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsRec.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsRec.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsRec.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        End If

                End Select
                Return StrRet

            Catch ex As Exception

                Throw

            Finally

                ' Runs on every exit from the Try, including the early Returns and rethrown
                ' exceptions, and closes the connection opened under strunqid.
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
        ''' <summary>
        ''' Saves according to strmode inside one transaction on the connection keyed by strunqid.
        ''' NC, GC and MC write the record and queue it for approval when the menu needs it. NF and
        ''' GF keep drafts, A approves a queued record and R rejects one. For NC, GC, MC and A the
        ''' reply is StrLclRet, with -1 on commit and 0 on rollback, and its XML carries the
        ''' messages gathered along the way.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Try

                Dim dsunauth As New DataSet 'Dataset holds value from XML String
                Dim dsout As New DataSet 'Dataset holds value from XML String
                Dim dsrel As New DataSet 'Dataset holds value from XML String
                Dim dsRec As New DataSet 'Dataset holds value from XML String
                Dim dsapp As New DataSet 'Dataset holds value from XML String
                Dim dsmod As New DataSet 'Dataset holds value from XML String
                Dim dsnwfrmt As New DataSet 'Dataset holds value from XML String
                Dim dsAuth As New DataSet 'Dataset holds value from XML String

                Dim strAdvAccID As String ' Advance Acc ID
                Dim strIsSameDB As String  ' To check same data blase
                Dim dsrec1 As New DataSet
                Dim i As Integer
                Dim selstr() As String

                Dim selstr1() As String
                Dim StrRectrn As String = "-1"
                Dim strAprvMsg As String
                Dim strIsRev As String
                Dim strcheck As String
                Dim strXMLVal As String
                StrRet(0) = -1
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strunqid, strconn)
                '*****************************************************
                'Function Name          :FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
                'Purpose                :To set values to the database
                '*****************************************************
                Select Case strmode 'Condition started
                    ' Commit modes. The same steps serve a new record, a draft being committed and
                    ' a modification; only the messages and the draft deletion for GC differ.
                    Case "NC", "GC", "MC"

                        strIsSameDB = "N"
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        ' From here each path either reaches the commit-or-rollback step or leaves
                        ' TxnFlag True, so that the Finally block rolls back, as happens when
                        ' validation fails.
                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True


                        dsnew = dsobj.Copy

                        dsnew.Tables.Remove("TBLCONTROLDEF")
                        dsnew.Tables.Remove("TBLOMTASK")

                        ' A new header arrives with an empty IRID and gets the next value of the
                        ' IRID sequence. An IRID that is already present is kept.
                        If dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = "" Then
                            dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID") = FuncGenChrgID(strunqid, "IRID")
                        End If

                        'Assign proper values of IRID on slab details

                        strxml = dsnew.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml")
                        dsnew = objthedll.FnXMLToDS(strxml)


                        ' Stamps the header IRID on newly inserted grid rows. Example: with rows
                        ' whose GrdRecStatus is NI, NI and D and a header IRID just generated,
                        ' both NI rows receive that IRID and the D row keeps its own.
                        For i = 0 To dsnew.Tables(0).Rows.Count - 1
                            If dsnew.Tables(0).Rows(i).Item("GrdRecStatus") = "NI" Then
                                dsnew.Tables(0).Rows(i).Item("IRID") = dsobj.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("IRID")
                            End If
                        Next i

                        strxml = objthedll.FnDSToXML(dsnew)
                        ' The stamped grid goes back into dsobj before dsnwfrmt is parsed from the
                        ' same cell, so dsnwfrmt sees the new IRIDs.
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = strxml

                        '-------------------------

                        dsnwfrmt = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdIRDET_GrdXml"))

                        ' XMLStr was built before the IRID and grid changes above, so validation
                        ' sees the request as sent. An answer of -1 leads to an insert and 1 to a
                        ' modification. Any other answer returns the validator's text while the
                        ' transaction is still open.
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                        If StrLclRet(0) = "-1" Then

                            ' FnChkApprv code 0 means the menu needs no approval, so the row is
                            ' inserted already approved, marked AUTO, with message P020. Any other
                            ' code inserts it with Approve N and SendToEdit Y, waiting in the
                            ' queue.
                            selstr = objuna.FnChkApprv(strunqid, strMnuID)
                            If selstr(0) <> 0 Then
                                ' FnAssignToDS writes the value to every row of dsobj's first
                                ' table and adds the column as text if it is missing. The other
                                ' tables are left untouched.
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
                            strxml = objthedll.FnDSToXML(dsobj)

                            ' strcheck is set to Y only in this auto-approved insert, and that
                            ' value later suppresses message P006.
                            If selstr(0) = "0" Then
                                strcheck = "Y"
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strcheck, strmode, strLang)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"))
                            Else
                                StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strIsSameDB, strmode, strLang)
                                If StrLclRet(0) = "-1" Then

                                    Dim TmpStrLcl As String()
                                    ' After a pending insert, the new slab keys are fetched and
                                    ' copied into the grid by position: row i of the grid gets
                                    ' PK_ID from row i of the reply. The reply must therefore list
                                    ' the rows in grid order and have at least as many rows as the
                                    ' grid.
                                    TmpStrLcl = objdal.FngetPrdIRDetlPKID(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)
                                    If TmpStrLcl(0) = "1" Then
                                        Dim dsTmp As DataSet
                                        dsTmp = objthedll.FnXMLToDS(TmpStrLcl(1))
                                        For i = 0 To dsnwfrmt.Tables(0).Rows.Count - 1
                                            dsnwfrmt.Tables(0).Rows(i)("PKID") = dsTmp.Tables(0).Rows(i)("PK_ID")
                                        Next i
                                    End If
                                    strxml = objthedll.FnDSToXML(dsnwfrmt)
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = strxml
                                    ' A value of -1 in strAdvAccID asks the queue step below to
                                    ' create a new pending entry, and 1 asks it to replace the
                                    ' existing one. When it is left unset nothing is queued, which
                                    ' is the case for auto-approved records.
                                    strAdvAccID = "-1"
                                End If
                            End If

                            ' Any failed data call sets StrRectrn to 0, and that value later
                            ' decides the rollback.
                            If StrLclRet(0) <> "-1" Then
                                StrRectrn = "0"
                            End If
                        ElseIf StrLclRet(0) = "1" Then

                            ' Modify path. Without approval, the stored row is updated at once
                            ' through FnUpdate with A and Y, and nothing is queued.
                            selstr = objuna.FnChkApprv(strunqid, strMnuID)

                            If selstr(0) = "0" Then

                                FnAssignToDS(dsobj, "LstModBy", strUsrID)
                                FnAssignToDS(dsobj, "LstModDt", strDtTime)
                                strxml = objthedll.FnDSToXML(dsobj)
                                StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, "A", "Y", strLang, strRev)
                                If StrLclRet(0) <> "-1" Then
                                    StrRectrn = "0"
                                End If
                            Else
                                ' With approval, FnFetchFrmUnAuth tells whether this key is
                                ' already waiting in the queue. Code 0 means it is not, so a new
                                ' entry is created (strAdvAccID -1). Otherwise the existing entry
                                ' is replaced after a successful insert (strAdvAccID 1).
                                selstr1 = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                                FnAssignToDS(dsobj, "CrtdDt", strDtTime)
                                FnAssignToDS(dsobj, "CrtdBy", strUsrID)
                                FnAssignToDS(dsobj, "Approve", "N")
                                FnAssignToDS(dsobj, "Reject", "N")
                                FnAssignToDS(dsobj, "SendToEdit", "Y")
                                strxml = objthedll.FnDSToXML(dsobj)

                                If selstr1(0) = "0" Then
                                    StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strIsSameDB, strmode, strLang)

                                    If StrLclRet(0) <> "-1" Then
                                        StrRectrn = "0"
                                    End If
                                    strAdvAccID = "-1"
                                    If StrLclRet(0) <> "-1" Then
                                        StrRectrn = "0"
                                    End If
                                Else
                                    StrLclRet = objdal.FnInsert(strunqid, strMnuID, strxml, strIsSameDB, strmode, strLang)
                                    If StrLclRet(0) <> "-1" Then
                                        StrRectrn = "0"
                                    Else
                                        strAdvAccID = "1"
                                    End If
                                End If
                            End If
                        Else
                            ' The validator answered neither -1 nor 1. Its text replaces StrErrMsg
                            ' and StrLclRet returns at once. TxnFlag is still True, so the Finally
                            ' block rolls the transaction back.
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' NC and GC report P006 (when pending), and MC reports P001. The message is appended even
                        ' when the save later rolls back.
                        If strmode = "NC" Or strmode = "GC" Then ' Means 'if NC then insert message.
                            If strcheck <> "Y" Then StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objthedll.FNReadResource("P006", strLang, "MSG"))
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                        End If

                        If StrLclRet(0) <> "-1" Then
                            StrRectrn = "0"
                        End If
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml")

                        dsAuth = objthedll.FnXMLToDS(strxml)

                        ' Every slab row in the queued copy but a deleted one (D) is marked U.
                        For i = 0 To dsAuth.Tables(0).Rows.Count - 1
                            If dsAuth.Tables(0).Rows(i).Item("GrdRecStatus") <> "D" Then dsAuth.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                        Next i
                        ' The U marks exist only in the queued copy. The data calls above already
                        ' received the grid with its original statuses, and strXMLVal below takes
                        ' dsobj with the marked grid.
                        strxml = objthedll.FnDSToXML(dsAuth)
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdIRDET_GrdXml") = strxml

                        ' strXMLVal is the full screen dataset, control tables included.
                        ' FnFetchFrmDB in modes M and U unwraps exactly this XML from the first
                        ' column of the queue row.
                        strXMLVal = objthedll.FnDSToXML(dsobj)

                        If strAdvAccID = "-1" Then
                            ' With a parent menu, the parent first gets its own queue entry
                            ' holding ParentXML. If that insert fails, the record's own entry is
                            ' skipped and the transaction rolls back. If the parent is already
                            ' waiting, only the record's entry is added.
                            If _ParentMnuId <> "" Then
                                selstr = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If selstr(0) = "0" Then
                                    selstr = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If selstr(0) = "-1" Then
                                        selstr = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strXMLVal)
                                        If selstr(0) <> "-1" Then
                                            StrRectrn = "0"
                                        End If
                                    Else
                                        StrRectrn = "0"
                                    End If
                                Else
                                    selstr = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strXMLVal)
                                    If selstr(0) <> "-1" Then
                                        StrRectrn = "0"
                                    End If
                                End If
                            Else
                                selstr = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strXMLVal)
                                If selstr(0) <> "-1" Then
                                    StrRectrn = "0"
                                End If
                            End If
                        ElseIf strAdvAccID = "1" Then
                            ' Replaces the XML of the entry already waiting for this key instead
                            ' of adding another entry.
                            selstr = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strXMLVal, strUsrID, strDtTime)
                            If selstr(0) <> "-1" Then
                                StrRectrn = "0"
                            End If
                        End If

                        If strmode = "GC" Then
                            ' strPKID is the HDU_PK_ID that mode G wrote back into the draft, so
                            ' the draft the user opened is removed in the same transaction as the
                            ' save.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P027", "validation", objthedll.FNReadResource("P027", strLang, "MSG"))
                                StrRectrn = "0"
                            End If
                        End If

                        ' StrRectrn is the single gate for the commit. Example: approval is
                        ' required and the insert succeeds, but FnInsertUnAuth fails. StrRectrn
                        ' becomes 0, the insert is rolled back, and status 0 is returned with the
                        ' messages appended so far.
                        If StrRectrn = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = -1
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrRet(0) = 0
                            TxnFlag = False
                        End If
                        StrLclRet(0) = StrRet(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    ' NF stores the whole request dataset (strscreenxml) as a new draft without
                    ' validation. Success gives message P005 and a commit; failure gives P026 and
                    ' a rollback.
                    Case Is = "NF" ' Draft


                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True

                        StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)

                        If StrRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        End If

                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                        'Return the XML
                        Return StrRet

                    ' GF overwrites the draft identified by HDU_PK_ID with the current screen,
                    ' using the same messages and commit rule as NF.
                    Case Is = "GF" 'Draft
                        Dim dsDraftRec As New DataSet 'Dataset holds value from XML String
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") 'PK Id
                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True
                        StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                        If StrRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftRec, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P026", "validation", objthedll.FNReadResource("P026", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDraftRec, StrErrMsg)
                        End If

                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                        'Return the XML
                        Return StrRet

                    Case Is = "A" ' Authorized

                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True
                        ' FnApprove returns code 1 with the pending record. Codes 2 to 5 are
                        ' refusals: they select a message, answer "0" and roll back.
                        selstr = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                        strIsRev = "Y"
                        If selstr(0) = "1" Then
                            dsRec = objthedll.FnXMLToDS(selstr(1))
                            ' The queue row's first column holds the screen XML saved at
                            ' submission. That saved screen, not the approver's request, is what
                            ' gets written.
                            dsapp = objthedll.FnXMLToDS(dsRec.Tables(0).Rows(0).Item(0))

                            dsmod = dsapp.Copy

                            ' Columns from index 1 onward, which are the queue row's other fields,
                            ' are added to every row of the copy's first table. Example: a queue
                            ' row with columns XML, X and Y adds X and Y with their values, and
                            ' column 0 is skipped because it is the XML itself.
                            For i = 1 To dsRec.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsmod, dsRec.Tables(0).Columns(i).ToString, dsRec.Tables(0).Rows(0).Item(i))
                            Next

                            strxml = objthedll.FnDSToXML(dsmod)

                            ' FnUpdate gets mode A and revision flag Y. The queue entry is deleted
                            ' only after the update succeeds, and a failure in either step gives
                            ' E014 and a rollback.
                            StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strIsRev, strLang, strRev)

                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            End If

                            If StrLclRet(0) = "-1" Then
                                strAprvMsg = "P003"
                            Else
                                strAprvMsg = "E014"
                            End If

                        ElseIf selstr(0) = "2" Then
                            strAprvMsg = "P014"
                            StrLclRet(0) = "0"
                        ElseIf selstr(0) = "3" Then
                            strAprvMsg = "P007"
                            StrLclRet(0) = "0"
                        ElseIf selstr(0) = "4" Then
                            strAprvMsg = "V040"
                            StrLclRet(0) = "0"
                        ElseIf selstr(0) = "5" Then
                            strAprvMsg = "P008"
                            StrLclRet(0) = "0"
                        End If

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                        ' The message is appended after the transaction has been settled, so it
                        ' reports the outcome even on a rollback.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strAprvMsg, "PROCESS", objthedll.FNReadResource(strAprvMsg, strLang, "MSG"))
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrLclRet

                    Case Is = "R"  'Reject
                        strIsRev = "N"
                        ' The control tables are removed before serializing, so FnUpdate receives
                        ' only the data tables. dsobj stays without them for the reply built
                        ' below.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        dsobj.Tables.Remove("TBLOMTASK")
                        strxml = objthedll.FnDSToXML(dsobj)

                        objDATxn.FuncBeginTransaction(strunqid, 4096)
                        TxnFlag = True

                        ' The queue entry is rejected first, and the stored row is updated with
                        ' mode R and flag N only if that worked. A failure in either step gives
                        ' E001 and a rollback.
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnUpdate(strunqid, strMnuID, strxml, strmode, strIsRev, strLang, strRev)
                        End If

                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"))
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

                End Select
            Catch
                Throw

            Finally

                ' TxnFlag is still True here only when a path left before settling the transaction
                ' or an exception was thrown. In that case the transaction is rolled back before
                ' the connection closes.
                If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)

                objDATxn.FuncCloseConnection(strunqid)

            End Try
        End Function

        ''' <summary>
        ''' Answers a UI event by rebuilding the control-state rows: the task table is emptied and
        ''' FnTask refills it from the slab types. The control and event names are not consulted, so
        ''' every event produces the same rows for the same data.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal CtrlSpecvalue As String = "")

            Try
                '===============================================================================================
                'Function               : FnCallFrmUIEvent
                '================================================================================================
                'Arguments
                '	xmlstr - XML String from UI.
                '	ctlname - Control name from which the function is triggered
                '	Eventname - Event from which the function is triggered
                '	CtrlSpecvalue - Any value to be used (optional)

                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

                'Clear the task dataset
                ds.Tables("TBLOMTASK").Rows.Clear()
                'Calling task loop for set all task
                FnTask(ds)

                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Return StrRet

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one row of TBLOMTASK for control CtlID. With IsNewDataRow True a new row is
        ''' appended and filled; with False the last existing row is overwritten. An omitted flag is
        ''' the Char default, which compares equal to Nothing and is written as an empty string. For
        ''' FocusToCtlID, both Nothing and an empty string are written as an empty string.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                '===============================================================================================
                'Function               : FnTaskGroup
                '================================================================================================
                Dim rowcount As Integer
                rowcount = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                ' rowcount becomes the current row count, so the check that follows is always met
                ' and a new row is added at exactly that index.
                If IsNewDataRow = True Then
                    rowcount = rowcount + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= rowcount Then
                        Dim dr As DataRow
                        dr = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(rowcount)("CTLID") = CtlID
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("CLEARCTL") = ""
                End If

                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowcount)("FOCUSTOCTRL") = ""
                End If

            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Prepares the screen for a new entry. It parses the request into dsInit and the event
        ''' values into dsScrVal, runs FnAssgnEvToStr to fill the class fields, defaults the header
        ''' currency and the operating branch, and returns -1 with the screen XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, ByVal blnallowoverride As Boolean) As String()
            Try
                Dim dsInit As New DataSet
                Dim dsScrVal As New DataSet
                Dim strScrValues As String
                Dim strRetInit(2) As String
                dsInit.DataSetName = "DETAIL"
                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsInit, StrErrMsg, _ScrXmlSchema)
                ' dsScrVal receives the event values, read here for evBrId, in the same way that
                ' FnAssgnEvToStr reads them from dstemp.
                objxmlmsg.FuncGetXMLString(strxml, dsScrVal, dsInit, StrErrMsg)

                FnAssgnEvToStr(strxml, colnEntVar, dsobj)
                strScrValues = dsobj.Tables(strTblName).Rows(0).Item("RefID")

                ' The header currency is set to INR on every new screen, whatever the request
                ' carried.
                dsInit.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("CyID") = "INR"

                dsInit.Tables("TBLCONTROL").Rows(0).Item("OpbrId") = dsScrVal.Tables(0).Rows(0).Item("evBrId")

                strRetInit(0) = "-1"
                strRetInit(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInit, StrErrMsg)
                Return strRetInit
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Appends six rows to TBLOMTASK, one for each slab field and one for its TTF counterpart.
        ''' A non-empty slab type enables both controls and an empty one disables them; all of them
        ''' stay visible, editable and uncleared. Example: an empty DurSlabType with AmtSlabType set
        ''' gives TXTDurSlab ENABLE n and TXTAmtSlab ENABLE y.
        ''' </summary>
        Public Function FnTask(ByVal ds As DataSet) As DataSet

            Try
                If ds.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("DurSlabType") <> "" Then
                    FnTaskGroup(ds, "TXTDurSlab", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTFTXTDurSlab", "y", "y", "n", "n", "n", Nothing, True)

                Else
                    FnTaskGroup(ds, "TXTDurSlab", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTFTXTDurSlab", "n", "y", "n", "n", "n", Nothing, True)
                End If
                If ds.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("AmtSlabType") <> "" Then
                    FnTaskGroup(ds, "TXTAmtSlab", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTFTXTAmtSlab", "y", "y", "n", "n", "n", Nothing, True)

                Else
                    FnTaskGroup(ds, "TXTAmtSlab", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTFTXTAmtSlab", "n", "y", "n", "n", "n", Nothing, True)
                End If
                If ds.Tables("Ref_tFRWPrdIRHdr").Rows(0).Item("PerSlabType") <> "" Then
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
        ''' Takes the next value of the sequence named by strPurpose in two steps. GetNextValue
        ''' yields ClientVal, and SetNextValue called with that value yields the Value that is
        ''' returned. When the first reply has no table or no row, strNxtID is never assigned and
        ''' Nothing is returned.
        ''' </summary>
        Public Function FuncGenChrgID(ByVal strunqid As String, ByVal strPurpose As String) As String
            Dim strNxtID As String
            Try
                'Local Variable Declaration

                Dim dsSeqDtls, dsForUpdate As New DataSet
                Dim strSeqID As String
                dsSeqDtls = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose))
                If dsSeqDtls.Tables.Count > 0 AndAlso dsSeqDtls.Tables(0).Rows.Count > 0 Then
                    strSeqID = dsSeqDtls.Tables(0).Rows(0)("ClientVal")
                    dsForUpdate = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strSeqID, strPurpose))
                    strNxtID = dsForUpdate.Tables(0).Rows(0)("Value")
                End If

            Catch ex As Exception
                Throw
            Finally
            End Try
            Return strNxtID
        End Function


        ''' <summary>
        ''' Deletes the record for the key in the class fields inside one transaction. Only mode D
        ''' does any work. For other modes the transaction opened above is still flagged, so the
        ''' Finally block rolls it back.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean)
            Try

                ' The returned status element is set here and becomes 0 on a rollback. The outcome
                ' is reported through the messages in StrRet(1).
                StrRet(0) = "-1"
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strunqid, strconn)
                '*****************************************************
                'Function Name          :FnDeleteFrmDB
                '*****************************************************

                objDATxn.FuncBeginTransaction(strunqid, 4096)
                TxnFlag = True

                strxml = objthedll.FnDSToXML(dsobj)

                Select Case strmode

                    Case Is = "D" ' Delete

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        ' Two checks guard the delete and are tried in order: FnPrdIRDetAppChk,
                        ' then FnPrdIRseditChk if the first does not answer -1. When either
                        ' answers -1, the queue entries for the key are removed first and then the
                        ' stored rows. When both refuse, V099 is appended and the transaction
                        ' rolls back.
                        StrLclRet(0) = objdal.FnPrdIRDetAppChk(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)

                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt, strLang)

                                If StrLclRet(0) = "-1" Then

                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"))

                                    StrLclRet(1) = StrErrMsg

                                Else

                                    ' A failed delete replaces StrErrMsg with the data layer's
                                    ' text and forces status 0, so the transaction rolls back.
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"

                                End If

                            End If

                        Else
                            StrLclRet(0) = objdal.FnPrdIRseditChk(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt)

                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objuna.FnDelUnAuthRecs(strunqid, strMnuID, strScrMVal, strLang)

                                If StrLclRet(0) = "-1" Then

                                    StrLclRet = objdal.FnDelPrdIR(strunqid, strprdid, strborrowid, strclaimno, strcyid, strirtype, streffdt, strLang)


                                    If StrLclRet(0) = "-1" Then

                                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strLang, "MSG"))

                                    Else

                                        StrErrMsg = StrLclRet(1)
                                        StrLclRet(0) = "0"

                                    End If

                                End If

                            Else
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objthedll.FNReadResource("V099", strLang, "MSG"))
                            End If
                        End If

                        ' The commit happens only on -1. The rollback branch also sets StrRet(0)
                        ' to 0, which is the status returned to the caller.
                        If StrLclRet(0) = "-1" Then

                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False

                        Else

                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrRet(0) = "0"
                            TxnFlag = False

                        End If

                End Select
                ' The reply XML is built from dsobj and the gathered messages after the
                ' transaction has been settled.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                Return StrRet
            Catch
                Throw
            Finally
                If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

#Region "Private Functions"

        ''' <summary>
        ''' Returns list data as XML. For Amount, Duration and Percentage it filters the slab rows
        ''' held in TBLCONTROL.SlabDet by SlabType; any other purpose is passed to
        ''' objsys.FnRtnListItem. Here strunqid joins the user, screen id and date-time, whereas
        ''' FnAssgnEvToStr uses the menu id.
        ''' </summary>
        Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

            Try
                '===============================================================================================
                'Function               : FnRtnListItem()
                'Purpose                : Common function to get different List item
                '                         OUT_XML is the XML of entity Hash Table with data
                '================================================================================================
                'Arguments
                ' Purpose   - string value to specify the list type

                'Return schemes string list of (Value|Text) of XML format
                Dim dsSelect As New DataSet

                Dim flatvalues As New Collection
                Dim arrvalues As New Collection

                Dim dsOpr As DataSet
                Dim dsAddnl As DataSet
                Dim dsTmp As DataSet
                Dim ds As New DataSet

                Dim dtbTmp As DataTable
                objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                strScrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
                strUsrID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strDtTime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                strunqid = strUsrID & strScrID & strDtTime

                dsobj = New DataSet
                dsOpr = New DataSet
                dsAddnl = New DataSet

                dtbTmp = New DataTable

                ' FuncInitComp is called on objsys before that object serves the list request in
                ' the non-slab branch.
                objsys.FuncInitComp()
                If (purpose = "Amount" Or purpose = "Duration" Or purpose = "Percentage") Then
                    ' A null SlabDet returns the XML of the fresh, empty dsobj.
                    If IsDBNull(ds.Tables("TBLCONTROL").Rows(0).Item("SlabDet")) = True Then
                        Return objthedll.FnDSToXML(dsobj)
                    Else
                        strxml = ds.Tables("TBLCONTROL").Rows(0).Item("SlabDet")
                        dsTmp = objthedll.FnXMLToDS(strxml)
                        Dim drTmp As DataRow
                        Dim ObjArr2() As Object
                        drTmp = dtbTmp.NewRow()
                        Dim stringReader As System.IO.StringReader
                        ' dsAddnl is given the schema of the parsed slab data but none of its
                        ' rows, so only the matching rows copied below reach the reply.
                        Dim sSchema As String = dsTmp.GetXmlSchema.ToString()
                        stringReader = New System.IO.StringReader(sSchema)

                        dsAddnl.ReadXmlSchema(stringReader)

                        Dim i As Integer
                        ' The purpose goes straight into the filter. Example: Amount gives
                        ' SlabType='Amount', which keeps only the amount slabs.
                        ObjArr2 = dsTmp.Tables(0).Select("SlabType='" & purpose & "'")
                        For i = 0 To ObjArr2.Length - 1
                            ' taking the values from the dataset(dsTmp) row by row.
                            Dim objRow As Object()
                            objRow = CType(ObjArr2(i), DataRow).ItemArray()
                            ' LoadDataRow with False adds each row without accepting changes,
                            ' leaving it in the Added state.
                            dsAddnl.Tables(0).LoadDataRow(objRow, False)
                        Next
                        Return objthedll.FnDSToXML(dsAddnl)
                    End If

                Else
                    dsobj = objsys.FnRtnListItem(strunqid, purpose, flatvalues, arrvalues)
                    Return objthedll.FnDSToXML(dsobj)
                End If


            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Sets one text column to the same value on every row of the first table, adding the
        ''' column as String when it is missing. An empty table gets the column but no values.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

            Dim FldCount As Integer
            Dim FlgExists As Boolean = False
            Dim objCol As New DataColumn
            Dim obj As Object
            Dim RowCount As Integer
            Try
                'Check whether the filed is already exists
                For FldCount = 0 To DSet.Tables(0).Columns.Count - 1
                    If DSet.Tables(0).Columns(FldCount).ColumnName = ItmName Then
                        FlgExists = True
                        Exit For
                    End If
                Next
                If FlgExists = False Then
                    'Addin the fields with string/char only
                    DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                End If
                'Assign value
                For RowCount = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmName <> "" Then
                        DSet.Tables(0).Rows(RowCount).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Catch ex As Exception

                Throw

            End Try

        End Function
        ''' <summary>
        ''' Sets one column on a single row of the first table. The column is added only when RowID
        ''' is 0, so row 0 has to be written first for each new column.
        ''' </summary>
        Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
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
        ''' Parses the request once against the screen schema into DS and once more into dstemp for
        ''' the event values, then fills the class fields that the other methods read. DS is
        ''' replaced with a new dataset, so the caller's variable ends up pointing at the parsed
        ''' request.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                '===============================================================================================
                'Function               : FnAssgnEvToStr().
                '================================================================================================
                DS = New DataSet
                Dim dstemp As New DataSet
                objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
                objxmlmsg.FuncGetXMLString(strXML, dstemp, DS, StrErrMsg)

                strScrID = dstemp.Tables(0).Rows(0)("evScrId")
                strUsrID = dstemp.Tables(0).Rows(0)("evUsrId")
                strmode = dstemp.Tables(0).Rows(0)("evOprtnTag")
                strMnuID = dstemp.Tables(0).Rows(0)("evMnuId")
                stropbrid = dstemp.Tables(0).Rows(0)("evBrId")
                strDtTime = dstemp.Tables(0).Rows(0)("evDateTime")
                ' The first table of the parsed request is taken as the main table, and its name
                ' drives the key reads below.
                strTblName = DS.Tables(0).TableName
                ' strunqid joins the user, menu and date-time without separators. The same text
                ' must reach FuncCreateConnection, every data call and FuncCloseConnection.
                strunqid = strUsrID & strMnuID & strDtTime
                DS.Tables("TBLCONTROL").Rows(0)("OpBrid") = stropbrid

                strconn = objconfig.GetCnStr
                strprdid = DS.Tables(strTblName).Rows(0)("RefID")
                strborrowid = DS.Tables(strTblName).Rows(0)("BorrwID")
                strclaimno = DS.Tables(strTblName).Rows(0)("ClaimNo")
                strcyid = DS.Tables(strTblName).Rows(0)("CyID")
                strLang = dstemp.Tables(0).Rows(0)("evUsrBrwLang")
                strirtype = DS.Tables(strTblName).Rows(0)("IRType")
                streffdt = DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("EffDate")
                strKyFlds = DS.Tables(0).Columns("RefID").ColumnName

                strdispfld = DS.Tables(strTblName).Rows(0)("EffDate")
                ' The record key used by the approval queue joins six header fields with pipes.
                ' Example: RefID R1, BorrwID B7, ClaimNo C3, CyID INR, IRType X and EffDate E give
                ' R1|B7|C3|INR|X|E.
                strScrMVal = DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("RefID") + "|" + _
                             DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("BorrwID") + "|" + _
                               DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("ClaimNo") + "|" + _
                                 DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("CyID") + "|" + _
                                 DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("IRType") + "|" + _
                                   DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("EffDate")
                '************CBSWP23************
                'These part was written so as to solve the problem in other mnu -
                ':To solve mnu choosed just (1tab) resulted to error
                strscreenxml = objthedll.FnDSToXML(DS)
                '************CBSWP23************
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' IsRevActLvl is read last, so a request whose header lacks it fails here after
                ' all the other fields have been set.
                strRev = DS.Tables("Ref_tFRWPrdIRHdr").Rows(0)("IsRevActLvl")

            Catch ex As Exception
                Throw

            End Try
        End Function
        ''' <summary>
        ''' Asks the data layer for the product's description fields and, when the reply code is -1,
        ''' parses the reply into a local dataset.
        ''' </summary>
        Private Function FnAssignDescrFlds(ByVal ds As DataSet, ByVal prdid As String)
            Try
                Dim ds1 As New DataSet
                Dim strFldVal(2) As String
                strFldVal = objdal.FnGetDescFld(strunqid, prdid)
                If strFldVal(0) = "-1" Then
                    ds1 = objthedll.FnXMLToDS(strFldVal(1))

                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

    End Class
End Namespace
