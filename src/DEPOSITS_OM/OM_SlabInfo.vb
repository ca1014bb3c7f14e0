' Serves a slab-range maintenance screen whose slabs are Duration, Amount or Percentage ranges.
' Most public entry points follow the same steps: parse the request XML with objXMLMsg into the
' DataSet dsOM and the entity-variable collection ColnEntVar, act on the operation tag, and answer
' a string array whose slot 0 is "-1" on success or "0" otherwise and whose slot 1 is the response
' XML rebuilt from those two objects. Loading goes through FnFetchFrmDB (tags N, V, M, U, G, H),
' saving goes through FnSetToDB (NC, MC, GC, A, R, NF, GF), and deletion goes through
' FnDeleteFrmDB. Database work runs on an objTXN connection keyed by menu, user and request time,
' and every data-layer call receives that same key. Confirmed records go to the main table; when
' the menu requires approval, a pending copy is filed with objUnAuth until FnApprove or FnReject
' settles it. Per-request values live in fields, so calls made on one instance overwrite each
' other's state.
Imports TTDataAccess.FRW.TTDataAccess

Namespace DEPOSITS_OM
Public Class OM_SlabInfo

    ''' <summary>
    ''' Working copy of the screen data for the current request. Almost every method parses it again
    ''' from the request XML. It is replaced wholesale when a stored record is loaded, and it is
    ''' serialized back into the response.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Entity variables read from each request envelope and written back into each response, such
    ''' as screen, user, menu, operation tag, time, language, branch and task name.
    ''' FnChngEntColValues edits made here are what the client sees.
    ''' </summary>
    Private ColnEntVar As Collection()
    Private strLang As String
    ''' <summary>
    ''' Holds Y while a transaction begun by this instance is open. Each Catch block checks it so
    ''' that a rollback is attempted only when a transaction exists, and each commit or rollback
    ''' path resets it to N.
    ''' </summary>
    Private strTxnFlg As String = "N"
    Private strKeyID As String
    ''' <summary>
    ''' Slab ID of the record being handled. It is the record key passed to the pending-approval,
    ''' draft and record-status calls, so it must be set before FnSetUnAuthorize or
    ''' FnReturnRecStatusEnt run.
    ''' </summary>
    Private strScrMVal As String
    Private strConn As String
    Private StrErrMsg As String
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    Private strScrID, strUsrID, OprBrID As String
    Private strOPRTN, strMnuID, strLogDt, strUnqID As String
	Private strslabID As String
    Private strLyears As String
    Private strLMon As String
    Private strLDay As String
    Private strUYears As String
    Private strUmon As String
    Private strUday As String
    Private strLAmt As String
    Private strUAmt As String
    ''' <summary>
    ''' Snapshot taken in FnSetDetl and filed as the pending copy when approval is required. For new
    ''' records it is copied before CRTDBY and CRTDDT are stamped; for modifications it is copied
    ''' before the approval flags are added.
    ''' </summary>
    Private dsUna As New DataSet()
    Private strLper As String
    Private strUper As String
	''' <summary>
	''' Readable range text built by FnSlabDetails, for example "1000 - 5000". It is stored in the
	''' SlabDetail column and passed along to the pending-approval and draft calls.
	''' </summary>
	Private strslabdet As String

    ''' <summary>
    ''' Filled by a calling screen. When _ParentMnuId is not empty, FnSetUnAuthorize first files a
    ''' pending entry under that menu carrying _ParentXML, and only then files this screen's entry.
    ''' </summary>
    Private _ParentMnuId, _ParentScrId, _ParentXML As String

    Dim objAdds As New THEMEPROCBS.DAL_Address
    Dim objBSyGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objDALBSy As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objBL As New THEMEPROCBS.BL_SlabInfo
    Dim objDAL As New THEMEPROCBS.DAL_SlabInfo
    ''' <summary>
    ''' Connection and transaction broker addressed by a string key. Every create, begin, commit,
    ''' rollback and close in this class passes strUnqID, and the data-layer calls receive the same
    ''' key.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and handed to objBL before validation, so it
    ''' must be set before any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get

        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption schema used to read the SlabID caption for the P010 renumbering message; it is
    ''' handed to objBL together with the schema before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get

        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property



    ''' <summary>
    ''' Loads the screen. It parses the request, opens the connection keyed by menu, user and
    ''' request time, then either reserves a new slab ID (tag N) or routes view-type tags to FnView.
    ''' Any other tag returns an array whose slots are Nothing. Finally closes the connection on
    ''' every path, including exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()

        Try

            Dim SlabID As String

            Dim RetArr(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' This read happens before the tag is checked, so every request reaching this method
            ' must carry a SAM_tSlabInfo table with at least one row; otherwise the row index
            ' throws.
            SlabID = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")
            strScrMVal = SlabID
            ' Connection key. FnConfirm, FnApprove and FnSetDraft rebuild it with the same
            ' concatenation so they all address one connection; for example, menu M1, user U9 and
            ' time T give M1U9T.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN

                ' New record: FnGenID takes the next Slab sequence value and writes it into row 0
                ' of the first table, which this path treats as SAM_tSlabInfo. On confirm, FnSetID
                ' reconciles this provisional value with the sequence.
                Case "N"

                    strslabID = FnGenID(strUnqID, "Slab")
                    dsOM.Tables(0).Rows(0).Item("SlabID") = strslabID
                    RetArr(0) = "-1"
                    RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                ' V and M pass key validation and read by slab ID; U, H and G load by the
                ' HDU_PK_ID key in FnFetchHDU.
                Case "V", "U", "M", "H", "G" : RetArr = FnView(strUnqID, XMLStr)

            End Select

            Return RetArr

        Catch
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Saves the screen. It parses the request to fill the user, menu, time and language fields
    ''' that FnConfirm and FnSetDraft depend on, then dispatches by tag. It opens no connection
    ''' itself, because each branch opens its own. Unlisted tags return an array of Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim RetArr(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")

            ' NC, MC and GC confirm a new, modified or draft record; A approves and R rejects a
            ' pending one; NF inserts a draft and GF updates an existing draft.
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"

                    RetArr = FnConfirm(XMLStr, AllowOverride)

                Case "NF", "GF"
                    RetArr = FnSetDraft(XMLStr)

            End Select

            Return RetArr

        Catch
            Throw

        End Try

    End Function

    ' DELETE 

    Public Function FnDeleteFrmDB(ByVal XMLStr As String) As String()

        ' Handles a delete request by validating the key and then calling objDAL.FnUPDSlabInfo
        ' inside one transaction, always with AllowOverride False. Slot 0 is -1 only when both the
        ' validation and the update answer -1; any other answer rolls back. On a validation
        ' failure, the validator's slot 1 becomes the message text. The connection is closed in
        ' Finally.
        Try

            Dim retArr(2) As String
            Dim Arr(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strConn = objBConfg.GetCnStr()
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' strTxnFlg is set right after Begin so that an exception thrown during validation or
            ' update triggers the rollback in Catch.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            objBL.ScrXmlSchema = XMLSchema
            objBL.ScrXmlCaption = ScrCaptnSchema
            retArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

            If retArr(0) = "-1" Then

                retArr = objDAL.FnUPDSlabInfo(strUnqID, XMLStr, False)
                If retArr(0) = "-1" Then
                    ' P002 is appended before the commit, so the success message is already in
                    ' StrErrMsg when the response is built.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    Arr(0) = "-1"
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    Arr(0) = "0"
                End If
            Else
                StrErrMsg = retArr(1)
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                Arr(0) = "0"
            End If

            ' The response is rebuilt from the request's dsOM rather than from the data layer's
            ' answer, so the client gets back what it sent plus the messages.
            Arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return Arr

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Reacts to a change of the CBOSlabType control: it shows the group matching the chosen
    ''' SlabType, hides the other two, and records the choice in evTaskName. Other controls, or a
    ''' SlabType other than Duration, Amount or Percentage, pass the data back unchanged. Slot 0 is
    ''' always -1, and no database call is made.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String) As String()

        Try
            Dim RetArr(2) As String
            Dim ds As New DataSet()

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            If Ctrl = "CBOSlabType" Then

                ' The three tests are independent, but a given SlabType value matches at most one
                ' of them.
                If dsOM.Tables(0).Rows(0).Item("SlabType") = "Duration" Then

                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "show duration")

                    ' Each FnTaskGroup call appends one TBLOMTASK row. The chosen group gets
                    ' enable Y and visible Y; the other two get enable N, visible N and row-hide
                    ' Y. Each change event therefore adds three rows after whatever rows the
                    ' request already carried.
                    FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                    FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)
                    FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)

                End If

                If dsOM.Tables(0).Rows(0).Item("SlabType") = "Amount" Then

                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Amount")

                    FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                    FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                    FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)
                End If

                If dsOM.Tables(0).Rows(0).Item("SlabType") = "Percentage" Then

                    objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show percentage")

                    FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                    FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                    FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)

                End If

            End If

            RetArr(0) = "-1"
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetArr
        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Prepares an empty screen. It parses the request into a fresh DataSet and writes the caller's
    ''' branch (evBrID) into TBLCONTROL row 0, which the request must already contain.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String) As String()

        Try
            Dim RetArr(2) As String

            dsOM = New DataSet()

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            RetArr(0) = "-1"
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)


            Return RetArr

        Catch
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Returns list data for a lookup as XML. The query-parameter collections are passed empty for
    ''' every purpose, SLAB included. The connection key is built, but objTxn opens no connection in
    ''' this method.
    ''' </summary>
    Public Function FnRtnListItem(purpose As String, ByVal XMLStr As String) As String

        Try

            dsOM = New DataSet()

            Dim colQPValues As New Collection 'Query Parameter Values
            Dim colQPNames As New Collection 'Query Parameter Name 


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt

            Select Case purpose
                Case "SLAB"

            End Select


            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colQPNames, colQPValues)

            ' The dataset is converted with FnDSToXML rather than wrapped by FuncSetXMLString, so
            ' the result carries no entity-variable envelope.
            Return objTTDepr.FnDSToXML(dsOM)

        Catch
            Throw

        End Try

    End Function


    ''' <summary>
    ''' Opens the connection shared by the confirm, approve and reject paths and closes it in
    ''' Finally. FnSetDetl, FnApprove and FnReject therefore only begin and end transactions on it.
    ''' For NC, MC and GC, a validation answer of 0 stops here and is returned as is; any other
    ''' answer goes on to FnSetDetl.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try

            Dim RetArr(2) As String

            strConn = objBConfg.GetCnStr()
            strUnqID = strMnuID + strUsrID + strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then

                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                ' AllowOverride False runs FnRecordValdtion and True runs FnRecordAmtValdtion.
                ' Both continue to save unless the answer is 0, and AllowOverride is also passed
                ' through to the data layer.
                If AllowOverride = False Then
                    RetArr = objBL.FnRecordValdtion(strUnqID, XMLStr)

                    If RetArr(0) <> "0" Then

                        RetArr = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                    End If
                ElseIf AllowOverride = True Then
                    RetArr = objBL.FnRecordAmtValdtion(strUnqID, XMLStr)

                    If RetArr(0) <> "0" Then

                        RetArr = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                    End If
                End If

            ElseIf strOPRTN = "A" Then

                RetArr = FnApprove(strUnqID, XMLStr, AllowOverride)

            ElseIf strOPRTN = "R" Then

                RetArr = FnReject(strUnqID, XMLStr, AllowOverride)

            End If

            Return RetArr

        Catch
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Writes a confirmed record. It stamps approval and audit columns onto a copy of the request
    ''' (dsTemp) and writes it to the main table inside a transaction. If the menu requires
    ''' approval, it then files the snapshot dsUna as a pending entry. The commit needs every step
    ''' to answer -1; otherwise everything rolls back. The response comes from dsOM, which carries
    ''' the final slab ID but not the stamped columns.
    ''' </summary>
    Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim dsTemp, dsHDU As New DataSet()
            Dim RetArr(2), UnAuthAry(2), HDUArr(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            Dim SlabID As String


            SlabID = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")
            strScrMVal = SlabID
            ' HDU_PK_ID names the draft to remove for GC. It is read for NC and MC too, so
            ' TBLCONTROLDEF row 0 must always be present.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' Audit and approval columns are added to a copy so that dsOM, which becomes the
            ' response, keeps its original shape.
            dsTemp = dsOM.Copy

            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' An answer of 0 takes the auto-approval path, storing the record as approved by
                ' Auto at the request time. Any other answer stores it unapproved with SENDTOEDIT
                ' set to Y.
                UnAuthAry = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If UnAuthAry(0) = "0" Then

                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", strLogDt)
                    FnAssignToDS(dsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N")

                    strslabdet = FnSlabDetails(dsTemp)
                    dsTemp.Tables(0).Rows(0).Item("SlabDetail") = strslabdet
                    dsUna = dsTemp.Copy

                Else
                    ' Empty values still add their columns but leave the cells unset, because
                    ' FnAssignToDS skips empty values. A record awaiting approval therefore has no
                    ' LSTAPPRVDBY, LSTAPPRVDDT or REJECT value.
                    FnAssignToDS(dsTemp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTemp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTemp, "APPROVE", "N")
                    FnAssignToDS(dsTemp, "REJECT", "")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")

                    strslabdet = FnSlabDetails(dsTemp)
                    dsTemp.Tables(0).Rows(0).Item("SlabDetail") = strslabdet
                    ' Taken before CRTDBY and CRTDDT are added, so the pending copy carries the
                    ' approval flags and SlabDetail but no create stamps.
                    dsUna = dsTemp.Copy

                End If



                FnAssignToDS(dsTemp, "CRTDBY", strUsrID)
                FnAssignToDS(dsTemp, "CRTDDT", strLogDt)

                ' The transaction starts only after all in-memory preparation, so nothing above
                ' needs rolling back.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                strslabID = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")

                'Set System ID 
                strslabID = FnSetID(strUnqID, strslabID, "Slab")
                ' When the sequence reports a change, FnSetID returns a different ID. The new ID
                ' is written into dsOM, and a P010 message reports it to the user; the message is
                ' filled with the SlabID caption in both parameters and followed by the new value.
                If dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID") <> strslabID Then
                    dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID") = strslabID
                    Dim strTemp As String
                    strTemp = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrCaptnSchema, "SAM_tSlabInfo", "SlabID")
                    strTemp = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strTemp & "|" & strTemp, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strTemp & " : " & strslabID, "")
                End If

                ' dsTemp receives the reconciled ID separately because it was copied from dsOM
                ' before the change.
                dsTemp.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID") = strslabID
                strScrMVal = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")

                ' The insert receives the stamped copy serialized with the current messages. Its
                ' slot 1 replaces StrErrMsg, so the data layer's messages become the ones
                ' returned.
                HDUArr = objDAL.FnInsSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)
                StrErrMsg = HDUArr(1)

                ' For GC, a successful insert removes the draft named by HDU_PK_ID. If that
                ' deletion answers 0, P027 is appended and the 0 left in HDUArr forces the
                ' rollback below; on success, slot 1 is reset to the message text.
                If strOPRTN = "GC" And HDUArr(0) = "-1" Then

                    HDUArr = objDrafts.FnDeleteDraft(strUnqID, strKeyID)

                    If HDUArr(0) = "0" Then

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")

                    Else

                        HDUArr(1) = StrErrMsg

                    End If

                End If

            ElseIf strOPRTN = "MC" Then
                ' For MC, the snapshot is taken before any approval or modify columns are added,
                ' so the pending copy is the user's edit plus SlabDetail only.
                strslabdet = FnSlabDetails(dsTemp)
                dsTemp.Tables(0).Rows(0).Item("SlabDetail") = strslabdet

                dsUna = dsTemp.Copy

                UnAuthAry = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                ' Auto-approval (0) marks the update approved; otherwise SENDTOEDIT is set to Y
                ' and APPROVE is not added. Both paths stamp LSTMODDT and LSTMODBY.
                If UnAuthAry(0) = "0" Then

                    FnAssignToDS(dsTemp, "APPROVE", "Y")
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "N")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
                Else
                    FnAssignToDS(dsTemp, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsTemp, "REJECT", "N")
                    FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' On success the update's messages replace StrErrMsg; on failure StrErrMsg keeps
                ' its earlier text.
                HDUArr = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)

                If HDUArr(0) = "-1" Then
                    StrErrMsg = HDUArr(1)
                End If

            End If

            ' A second FnChkApprv call runs inside the transaction. On -1 the pending copy is
            ' filed through FnSetUnAuthorize; any other answer becomes -1 so the write can commit.
            ' Example: insert -1, approval check -1, pending insert 0 gives Err009 and a rollback.
            If HDUArr(0) = "-1" Then
                HDUArr = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If HDUArr(0) = "-1" Then

                    ' dsUna is sent as plain dataset XML together with the branch, request time
                    ' and user. FnSetUnAuthorize also reads strMnuID, strScrMVal and strslabdet
                    ' from the fields set above.
                    HDUArr = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)

                    If HDUArr(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"), "")
                    End If
                Else
                    HDUArr(0) = "-1"
                End If
            End If

            ' Single commit point for both the insert and update paths. Any non -1 result from the
            ' write, the draft removal or the pending filing rolls back everything, including the
            ' main-table write.
            If HDUArr(0) = "-1" Then

                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"

                RetArr(0) = "-1"
                RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else

                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                RetArr(0) = "0"
                RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return RetArr

        Catch
            ' There is no Finally work here because FnConfirm owns the connection and closes it
            ' after this method returns or throws.
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Approves the pending copy and writes it to the main table. objUnAuth.FnApprove codes: "1"
    ''' approved; the refusals "2" P014, "3" P007, "4" V040, "5" P008 answer "0". Only a final
    ''' "-1" commits.
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim ds, dsTemp As New DataSet()
            Dim ErrMsg As String
            Dim dsApprove As New DataSet()
            Dim RetArr(2) As String
            Dim UnAuthAry(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' Rebuilds the key FnConfirm used, overwriting the parameter, so the transaction below
            ' runs on the connection FnConfirm opened.
            strUnqID = strMnuID & strUsrID & strLogDt
            Dim SlabID As String
            SlabID = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")
            strScrMVal = SlabID
            'Authorize and Insert 
            With objUnAuth
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"

                ' On 1, slot 1 is XML whose first row holds the stored screen XML in column 0 and
                ' further values in the remaining columns.
                UnAuthAry = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)

                If UnAuthAry(0) = "1" Then

                    'Un_Authorize Successfull
                    ds = objTTDepr.FnXMLToDS(UnAuthAry(1), "")
                    ' dsOM is replaced by the stored pending copy so that the response shows the
                    ' approved record rather than the request.
                    dsTemp = objTTDepr.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                    dsOM = dsTemp.Copy()


                    dsApprove = dsTemp.Copy()
                    Dim ColIndx As Integer
                    ' The loop starts at 1 so the stored XML in column 0 is not copied. Every
                    ' other column is added to dsApprove's first table as a new string column
                    ' holding its value.
                    For ColIndx = 1 To ds.Tables(0).Columns.Count - 1
                        FnAssignToDS(dsApprove, ds.Tables(0).Columns(ColIndx).ToString, ds.Tables(0).Rows(0).Item(ColIndx))
                    Next


                    ' APPROVE and SENDTOEDIT are added only when absent, because FnAssignToDS adds
                    ' a new column and Columns.Add rejects a duplicate name. REJECT is added
                    ' unconditionally, so the stored copy must not already hold that column.
                    If Not dsApprove.Tables(0).Columns.Contains("Approve") Then
                        FnAssignToDS(dsApprove, "APPROVE", "Y")
                        FnAssignToDS(dsApprove, "SENDTOEDIT", "N")

                    Else
                        dsApprove.Tables(0).Rows(0).Item("Approve") = "Y"
                        dsApprove.Tables(0).Rows(0).Item("SENDTOEDIT") = "N"

                    End If

                    FnAssignToDS(dsApprove, "REJECT", "N")

                    ' Only when the main-table update answers -1 is the pending entry deleted. The
                    ' code stays -1 and P003 applies only when that deletion also answers -1; any
                    ' failure gives Err014 and leaves a non -1 code.
                    UnAuthAry = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsApprove, StrErrMsg), AllowOverride)


                    If UnAuthAry(0) = "-1" Then
                        If UnAuthAry(0) = "-1" Then
                            UnAuthAry = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                            If UnAuthAry(0) = "-1" Then
                                ErrMsg = "P003"
                            Else
                                ErrMsg = "Err014"
                            End If
                        Else
                            ErrMsg = "Err014"
                        End If
                    Else
                        ErrMsg = "Err014"
                    End If

                ElseIf UnAuthAry(0) = "2" Then
                    ErrMsg = "P014"
                    ' Code 2 is changed to 0 here. Codes 3, 4 and 5 keep their own values, which
                    ' are still not -1 and so also roll back.
                    UnAuthAry(0) = "0"
                ElseIf UnAuthAry(0) = "3" Then

                    ErrMsg = "P007"

                ElseIf UnAuthAry(0) = "4" Then
                    ErrMsg = "V040"
                ElseIf UnAuthAry(0) = "5" Then
                    ErrMsg = "P008"
                End If
            End With

            ' Every branch's message, the success code P003 included, is appended here with its
            ' resource text in the user's language.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ErrMsg, "PROCESS", objTTDepr.FNReadResource(ErrMsg, strLang, "MSG"), "")

            If UnAuthAry(0) = "-1" Then
                RetArr(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                RetArr(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            ' Built from dsOM, which holds the stored pending copy after a successful approval and
            ' the request otherwise.
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return RetArr

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Rejects a pending record inside a transaction on FnConfirm's connection. objUnAuth.FnReject
    ''' handles the pending entry, and unless it answers 0 the main record is updated with REJECT Y
    ''' plus the rejecting user and time. Only a final -1 commits with P004; anything else,
    ''' including a 0 from FnReject, appends Err006 and rolls back.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim dsTemp As New DataSet()
            Dim RetArr(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Dim SlabID As String
            SlabID = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")
            strScrMVal = SlabID
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            RetArr = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

            If RetArr(0) <> "0" Then

                ' The flags go on a copy so the response still shows the request's data.
                dsTemp = dsOM.Copy
                FnAssignToDS(dsTemp, "REJECT", "Y")
                FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)

                RetArr = objDAL.FnUPDSlabInfo(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)

            End If

            If RetArr(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"

            End If
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetArr

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen as a draft. It writes SlabDetail into dsOM first so the serialized draft
    ''' includes it, then inserts (NF) or updates (GF) the draft on its own connection and
    ''' transaction. Success commits with P005, and anything else rolls back with P026. Finally
    ''' closes the connection.
    ''' </summary>
    Private Function FnSetDraft(ByVal Xmlstr As String) As String()

        Try
            Dim RetArr(2) As String
            Dim DrftStr As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


            strslabdet = FnSlabDetails(dsOM)
            dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabDetail") = strslabdet
            DrftStr = objTTDepr.FnDSToXML(dsOM)

            Dim SlabID As String
            SlabID = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")
            strScrMVal = SlabID
            strConn = objBConfg.GetCnStr()
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            strTxnFlg = "Y"

            With objDrafts
                .FnInitComp()

                ' GF updates the draft whose id is the request's HDU_PK_ID. NF inserts a new draft
                ' keyed by menu, slab ID and branch, passing the slab detail text and the full
                ' dataset XML.
                If strOPRTN = "GF" Then
                    RetArr = .FnUpdateDraft(strUnqID, dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), strslabdet, DrftStr, strUsrID, strLogDt)
                Else
                RetArr = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strslabdet, DrftStr, strUsrID, strLogDt)
                End If
            End With

            If RetArr(0) = "-1" Then

                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")

                RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            Return RetArr

        Catch
            If strTxnFlg = "Y" Then objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into every row. An
    ''' empty ItmVal still adds the column but leaves its cells unset. The column must not exist
    ''' yet, because Columns.Add throws on a duplicate name, so each name can be assigned only once
    ''' per DataSet. The function returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            Dim RowIndx As Integer
            For RowIndx = 0 To DSet.Tables(0).Rows.Count - 1

                If ItmVal <> "" Then

                    DSet.Tables(0).Rows(RowIndx).Item(ItmName) = ItmVal.ToString


                End If

            Next


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence generator for the next value of strPurpose and returns the Value column of
    ''' the first row. If the answer has no table or no row, execution falls off the end and the
    ''' function returns Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, _
                            Optional ByVal strBrID As String = "") As String
        Try

            Dim strXMLTemp, strNewVal As String
            Dim dsTmp, dsVar As New DataSet
            strXMLTemp = objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID)

            dsTmp = objTTDepr.FnXMLToDS(strXMLTemp, "")
            If dsTmp.Tables.Count > 0 AndAlso dsTmp.Tables(0).Rows.Count > 0 Then
                strNewVal = dsTmp.Tables(0).Rows(0).Item("Value")
                Return strNewVal
            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reconciles a proposed value with the sequence: when the answer's Changed column is not 0,
    ''' the sequence's Value is returned instead of strCurVal. There is no count check, so the
    ''' answer must contain a table with a row.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, _
                             Optional ByVal strBrID As String = "") As String
        Try


            Dim strXMLTemp, strNewVal As String
            Dim dsTmp, dsVar As New DataSet
            strXMLTemp = objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID)
            dsTmp = objTTDepr.FnXMLToDS(strXMLTemp, "")
            If dsTmp.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strNewVal = dsTmp.Tables(0).Rows(0).Item("Value")
            Else
                strNewVal = strCurVal
            End If
            Return strNewVal

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Produces a sequence value, creating the sequence first if needed. When GetCurrentValue finds
    ''' a row, the next value is fetched. Otherwise InitializeSeqProperties is called with the fixed
    ''' settings shown and must answer above 0 before fetching. Any path that finds no next-value
    ''' row returns Nothing.
    ''' </summary>
    Private Function FuncAcctID(ByVal UniqueId As String, ByVal strPurpose As String, Optional ByVal strBranchID As String = "", Optional ByVal strOprn As String = "", Optional ByVal strPrefix As String = "", Optional ByVal strSufix As String = "") As String
        Dim dsg, dsn As New DataSet()
        Dim colnQP As New Collection
        Dim colnQPValues As New Collection
        Dim colnErrors As New Collection
        Try
            Dim Ret As Integer
            Dim strXMLStr, strCurXML, strSetXML As String

            strCurXML = objSeqGen.GetCurrentValue(UniqueId, strPurpose, strBranchID)
            dsg = objTTDepr.FnXMLToDS(strCurXML, "")

            If dsg.Tables.Count > 0 Then

                If dsg.Tables(0).Rows.Count > 0 Then

                    strXMLStr = objSeqGen.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                    dsn = objTTDepr.FnXMLToDS(strXMLStr, "")

                    If dsn.Tables.Count > 0 Then
                        If dsn.Tables(0).Rows.Count > 0 Then

                            ' A tag ending in C, such as NC or MC, also commits the value with
                            ' SetNextValue; other tags get the next value without committing it.
                            If Right(strOprn, 1) = "C" Then
                                Dim dsR As DataSet

                                strSetXML = objSeqGen.SetNextValue(UniqueId, dsn.Tables(0).Rows(0).Item("Value"), strPurpose, dsn.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                dsR = objTTDepr.FnXMLToDS(strSetXML, "")

                                ' When the commit reports Changed = 1, one more next value is
                                ' fetched and committed, and the value from that second commit is
                                ' returned. There is no further retry.
                                If dsR.Tables(0).Rows(0).Item("Changed") = "1" Then

                                    strXMLStr = objSeqGen.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                                    dsn = objTTDepr.FnXMLToDS(strXMLStr, "")
                                    If dsn.Tables.Count > 0 AndAlso dsn.Tables(0).Rows.Count > 0 Then
                                        strSetXML = objSeqGen.SetNextValue(UniqueId, dsn.Tables(0).Rows(0).Item("Value"), strPurpose, dsn.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                    End If

                                    Return objTTDepr.FnXMLToDS(strSetXML, "").Tables(0).Rows(0).Item("Value")

                                Else

                                    Return objTTDepr.FnXMLToDS(strXMLStr, "").Tables(0).Rows(0).Item("Value")

                                End If

                            Else
                                Return objTTDepr.FnXMLToDS(strXMLStr, "").Tables(0).Rows(0).Item("Value")
                            End If

                        End If

                    End If

                Else

                    ' The sequence has no current row, so it is initialized before the first value
                    ' is taken; the remaining steps mirror the branch above.
                    Ret = objSeqGen.InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID, 0, 0)

                    If Ret > 0 Then

                        strXMLStr = objSeqGen.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                        dsn = objTTDepr.FnXMLToDS(strXMLStr, "")

                        If dsn.Tables.Count > 0 AndAlso dsn.Tables(0).Rows.Count > 0 Then

                            If Right(strOprn, 1) = "C" Then
                                Dim dsR As DataSet

                                strSetXML = objSeqGen.SetNextValue(UniqueId, dsn.Tables(0).Rows(0).Item("Value"), strPurpose, dsn.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                dsR = objTTDepr.FnXMLToDS(strSetXML, "")
                                If dsR.Tables(0).Rows(0).Item("Changed") = "1" Then

                                    strXMLStr = objSeqGen.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                                    dsn = objTTDepr.FnXMLToDS(strXMLStr, "")
                                    If dsn.Tables.Count > 0 AndAlso dsn.Tables(0).Rows.Count > 0 Then
                                        strSetXML = objSeqGen.SetNextValue(UniqueId, dsn.Tables(0).Rows(0).Item("Value"), strPurpose, dsn.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                    End If

                                    Return objTTDepr.FnXMLToDS(strSetXML, "").Tables(0).Rows(0).Item("Value")


                                Else
                                    Return objTTDepr.FnXMLToDS(strXMLStr, "").Tables(0).Rows(0).Item("Value")

                                End If
                            Else
                                Return objTTDepr.FnXMLToDS(strXMLStr, "").Tables(0).Rows(0).Item("Value")

                            End If


                        End If

                    End If

                End If


            Else
                ' Same steps as the branch above, taken when GetCurrentValue returns no table at
                ' all.
                Ret = objSeqGen.InitializeSeqProperties(UniqueId, strPurpose, 1, 1, 10000, strPrefix, strSufix, "", "", strBranchID, 0, 0)

                If Ret > 0 Then

                    strXMLStr = objSeqGen.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                    dsn = objTTDepr.FnXMLToDS(strXMLStr, "")

                    If dsn.Tables.Count > 0 AndAlso dsn.Tables(0).Rows.Count > 0 Then

                        If Right(strOprn, 1) = "C" Then
                            Dim dsR As DataSet

                            strSetXML = objSeqGen.SetNextValue(UniqueId, dsn.Tables(0).Rows(0).Item("Value"), strPurpose, dsn.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                            dsR = objTTDepr.FnXMLToDS(strSetXML, "")
                            If dsR.Tables(0).Rows(0).Item("Changed") = "1" Then

                                strXMLStr = objSeqGen.GetNextValue(UniqueId, strPurpose, strPrefix, strSufix, strBranchID)
                                dsn = objTTDepr.FnXMLToDS(strXMLStr, "")
                                If dsn.Tables.Count > 0 AndAlso dsn.Tables(0).Rows.Count > 0 Then
                                    strSetXML = objSeqGen.SetNextValue(UniqueId, dsn.Tables(0).Rows(0).Item("Value"), strPurpose, dsn.Tables(0).Rows(0).Item("ErrMsg"), strBranchID)
                                End If

                                Return objTTDepr.FnXMLToDS(strSetXML, "").Tables(0).Rows(0).Item("Value")

                            Else
                                Return objTTDepr.FnXMLToDS(strXMLStr, "").Tables(0).Rows(0).Item("Value")

                            End If
                        Else
                            Return objTTDepr.FnXMLToDS(strXMLStr, "").Tables(0).Rows(0).Item("Value")

                        End If


                    End If

                End If

            End If

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Routes view-type tags. V and M must pass objBL key validation before FnFetchDetls reads the
    ''' record; G, U and H skip validation and load by HDU_PK_ID in FnFetchHDU. The schema and
    ''' caption are set on objBL just before use.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try

            Dim RetArr(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN

                Case "V", "M"


                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema

                    RetArr = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)

                    If RetArr(0) = "-1" Then
                        RetArr = FnFetchDetls(strUnqID, XMLStr)
                    End If

                Case "G", "U", "H"
                    RetArr = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return RetArr

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads a record for view (V) or modify (M). For M, a pending copy awaiting approval takes
    ''' precedence; otherwise the main table is read by slab ID and dsOM is rebuilt from it plus the
    ''' request's control tables. Record-status entity values are refreshed on every outcome. Slot 0
    ''' is -1 on success, 0 with P009 for code 6, and 0 with V017 (M) or P019 (other tags)
    ''' otherwise.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()

        Try

            Dim RetArr(2), UnAuthAry(2) As String
            Dim dsFetch, dsNew As New DataSet
            Dim dtTemp As DataTable
            Dim TBLTABLE, TBLHOLDING, TBLTASK As DataTable
            Dim strStatusCheck As String
            Dim ReadStatus As String


            dtTemp = New DataTable("SAM_tSlabInfo")
            TBLTABLE = New DataTable("TBLCONTROLDEF")
            TBLTASK = New DataTable("TBLOMTASK")
            TBLHOLDING = New DataTable("TBLCONTROL")

            With objDAL

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' SlabID is held as Integer, so the key in the request must be numeric text;
                ' strScrMVal then holds the integer's text form.
                Dim SlabID As Integer
                SlabID = dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID")
                strScrMVal = SlabID

                ' The control tables are copied because dsOM is about to be replaced and a
                ' DataTable can belong to only one DataSet at a time; adding the originals to the
                ' new DataSet would throw.
                TBLTABLE = dsOM.Tables("TBLCONTROLDEF").Copy()
                TBLTASK = dsOM.Tables("TBLOMTASK").Copy()
                TBLHOLDING = dsOM.Tables("TBLCONTROL").Copy()

                If strOPRTN = "M" Then

                    ' The Case was when the user in partial approval form will
                    ' modify the fields and want to send back for approval
                    UnAuthAry = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

                    ' -1 means a pending copy exists. FnChkRtnDS then loads it into dsOM, and its
                    ' answer decides the outcome.
                    If UnAuthAry(0) = "-1" Then
                        UnAuthAry = FnChkRtnDS(objTTDepr.FnXMLToDS(UnAuthAry(1), ""), XMLstr, strOPRTN)

                    End If


                End If


                ' And binds tighter than Or, so this reads as (M with no pending copy) or any tag
                ' other than M. For M with a pending copy, the main table is not read.
                If strOPRTN = "M" And UnAuthAry(0) = "0" Or strOPRTN <> "M" Then

                    UnAuthAry = objDAL.Fngetdata(strUnqID, "N", SlabID, "")

                    If UnAuthAry(0) <> "0" Then

                        dsFetch = objTTDepr.FnXMLToDS(UnAuthAry(1), "")
                        dtTemp = dsFetch.Tables(0).Copy()
                        dtTemp.TableName = "SAM_tSlabInfo"
                        ' dsOM is rebuilt under the name DETAIL from the fetched row, renamed
                        ' SAM_tSlabInfo, plus the three saved control tables.
                        dsOM = New DataSet()
                        dsOM.Tables.Add(dtTemp)


                        dsOM.Tables.Add(TBLTABLE)
                        dsOM.Tables.Add(TBLTASK)
                        dsOM.Tables.Add(TBLHOLDING)
                        dsOM.DataSetName = "DETAIL"

                        dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")

                        ' V leaves TBLOMTASK as sent. Other tags get the group for the stored
                        ' SlabType shown and the other two hidden.
                        If strOPRTN <> "V" Then

                            If dsFetch.Tables(0).Rows(0).Item("SlabType") = "Duration" Then

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "show duration")

                                FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)

                            End If

                            If dsFetch.Tables(0).Rows(0).Item("SlabType") = "Amount" Then

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Amount")

                                FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)

                            End If

                            If dsFetch.Tables(0).Rows(0).Item("SlabType") = "Percentage" Then

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show percentage")

                                FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)

                            End If

                        End If


                        ' Any non-0 answer from Fngetdata counts as found and is normalized to -1
                        ' here.
                        UnAuthAry(0) = "-1"

                        strStatusCheck = "Y"
                        ReadStatus = "N"

                        Dim dsTmp As New DataSet

                        ' SendToEdit, LstModBy and LstModDt are copied into entity variables only
                        ' when the status call answers non-0 with at least one row.
                        RetArr = objDAL.Func_SAM_sSlabRecdStat(strUnqID, SlabID)

                        If RetArr(0) <> "0" Then

                            dsTmp = objTTDepr.FnXMLToDS(RetArr(1), "")

                            If dsTmp.Tables.Count > 0 AndAlso dsTmp.Tables(0).Rows.Count > 0 Then
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTmp.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTmp.Tables(0).Rows(0).Item("LstModBy"))
                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTmp.Tables(0).Rows(0).Item("LstModDt"))
                            End If


                        End If

                    End If

                End If
                ' Runs for every outcome. strStatusCheck and ReadStatus hold Y and N only when the
                ' main-table branch ran; otherwise they are Nothing.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strStatusCheck, ReadStatus)
                UnAuthAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                If UnAuthAry(0) = "-1" Then
                    RetArr(0) = "-1"
                    RetArr(1) = UnAuthAry(1)

                ElseIf UnAuthAry(0) = "6" Then

                    RetArr(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)


                Else

                    If strOPRTN = "M" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    End If

                    RetArr(0) = "0"
                    RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)


                End If

            End With

            Return RetArr

        Catch
            Throw


        End Try


    End Function


    ''' <summary>
    ''' Files the pending-approval copy. For MC, an existing pending entry for this menu and slab is
    ''' updated. When none exists, or for any other tag, a new entry is inserted. When _ParentMnuId
    ''' is set and the parent menu has no pending entry, a parent entry holding _ParentXML is
    ''' inserted first, and the child is inserted only if that succeeds. Insert failures are
    ''' normalized to 0, while the update's answer is returned as is.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Try
            Dim RetArr, UnAuthArr As String()
            RetArr = New String(2) {}
            UnAuthArr = New String(2) {}

            With objUnAuth
                .FuncInitComp()

                If Oprtn = "MC" Then
                    UnAuthArr = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)

                    If UnAuthArr(0) = "0" Then
                        ' Example: parent menu P is set and P has no pending entry, so an entry is
                        ' inserted under P. On -1 a second entry is inserted under this menu; a
                        ' failure at either step yields 0.
                        If _ParentMnuId <> "" Then

                            UnAuthArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If UnAuthArr(0) = "0" Then
                                UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, _ParentXML)

                                If UnAuthArr(0) = "-1" Then
                                    UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                    If UnAuthArr(0) <> "-1" Then
                                        UnAuthArr(0) = "0"
                                    End If

                                Else
                                    UnAuthArr(0) = "0"

                                End If

                            Else
                                UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                If UnAuthArr(0) <> "-1" Then
                                    UnAuthArr(0) = "0"
                                End If
                            End If


                        Else

                            UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                            If UnAuthArr(0) <> "-1" Then
                                UnAuthArr(0) = "0"
                            End If

                        End If

                    Else
                        ' The existing pending entry is overwritten with the new XML and stamped
                        ' with ModBy and ModDt.
                        UnAuthArr = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, Xmlstr, ModBy, ModDt)

                    End If

                Else
                    If _ParentMnuId <> "" Then
                        UnAuthArr = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If UnAuthArr(0) = "0" Then
                            UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, _ParentXML)

                            If UnAuthArr(0) = "-1" Then
                                UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                                If UnAuthArr(0) <> "-1" Then
                                    UnAuthArr(0) = "0"
                                End If

                            Else
                                UnAuthArr(0) = "0"

                            End If
                        Else
                            UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                            If UnAuthArr(0) <> "-1" Then
                                UnAuthArr(0) = "0"
                            End If
                        End If
                    Else

                        UnAuthArr = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strslabdet, strUsrID, strLogDt, Xmlstr)
                        If UnAuthArr(0) <> "-1" Then
                            UnAuthArr(0) = "0"
                        End If
                    End If

                End If
            End With
            Return UnAuthArr
        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Loads a record by the request's HDU_PK_ID key. G reads the draft and U reads the pending
    ''' copy, both through FnChkRtnDS; H reads the main table with Fngetdata and rebuilds dsOM. An
    ''' empty key, or any answer other than -1, ends with slot 0 not -1 and V017 appended to a
    ''' response built from dsOM.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()

        Try
            Dim dtTemp, TBLTABLE, TBLTASK As DataTable

            Dim RetArr, UnAuthAry As String()
            UnAuthAry = New String(2) {}
            RetArr = New String(2) {}
            Dim ds As New DataSet
            dtTemp = New DataTable("SAM_tSlabInfo")
            TBLTABLE = New DataTable("TBLCONTROLDEF")
            TBLTASK = New DataTable("TBLOMTASK")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


            If strKeyID <> "" Then

                If strOPRTN = "G" Then


                    UnAuthAry = objDrafts.FnGetDraft(strUnqID, strKeyID)

                    If UnAuthAry(0) = "-1" Then

                        UnAuthAry = FnChkRtnDS(objTTDepr.FnXMLToDS(UnAuthAry(1), ""), XMLstr, strOPRTN)

                    End If


                ElseIf strOPRTN = "U" Then

                    UnAuthAry = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)

                    If UnAuthAry(0) = "-1" Then
                        UnAuthAry = FnChkRtnDS(objTTDepr.FnXMLToDS(UnAuthAry(1), ""), XMLstr, strOPRTN)
                    End If

                ElseIf strOPRTN = "H" Then

                    ' H rebuilds dsOM with only SAM_tSlabInfo, TBLCONTROLDEF and TBLOMTASK, so
                    ' TBLCONTROL is not carried over on this path.
                    TBLTABLE = dsOM.Tables("TBLCONTROLDEF").Copy()
                    TBLTASK = dsOM.Tables("TBLOMTASK").Copy()

                    UnAuthAry = objDAL.Fngetdata(strUnqID, "Y", "", strKeyID)
                    If UnAuthAry(0) = "-1" Then

                        ds = objTTDepr.FnXMLToDS(UnAuthAry(1), "")
                        dtTemp = ds.Tables(0).Copy()
                        dtTemp.TableName = "SAM_tSlabInfo"
                        dsOM = New DataSet()
                        dsOM.Tables.Add(dtTemp)
                        dsOM.Tables.Add(TBLTABLE)
                        dsOM.Tables.Add(TBLTASK)
                        dsOM.DataSetName = "DETAIL"


                        If ds.Tables(0).Rows(0).Item("SlabType") = "Duration" Then

                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "show duration")

                            FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)

                        End If
                        If ds.Tables(0).Rows(0).Item("SlabType") = "Amount" Then

                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Amount")

                            FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)

                        End If
                        If ds.Tables(0).Rows(0).Item("SlabType") = "Percentage" Then

                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show percentage")

                            FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                            FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)

                        End If



                        If UnAuthAry(0) = "-1" Then
                            Dim dsTmp As New DataSet

                            RetArr = objDAL.Func_SAM_sSlabRecdStat(strUnqID, dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID"))

                            If RetArr(0) <> "0" Then

                                dsTmp = objTTDepr.FnXMLToDS(RetArr(1), "")
                                If dsTmp.Tables.Count > 0 AndAlso dsTmp.Tables(0).Rows.Count > 0 Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTmp.Tables(0).Rows(0).Item("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTmp.Tables(0).Rows(0).Item("LstModBy"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTmp.Tables(0).Rows(0).Item("LstModDt"))


                                End If
                            End If

                            ' This path passes N for both status flags, while FnFetchDetls passes
                            ' Y and N.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            UnAuthAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If

                End If

            Else

                ' Without a key nothing can be fetched. The request XML placed in slot 1 is
                ' replaced by the V017 response built below.
                UnAuthAry(0) = "0"
                UnAuthAry(1) = XMLstr
            End If

            If UnAuthAry(0) <> "-1" Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")

                UnAuthAry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return UnAuthAry

        Catch
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Turns a stored screen copy into the response. DS must hold the screen XML saved with a draft
    ''' or pending entry in row 0, column 0 of its first table. That XML is parsed and replaces
    ''' dsOM, the group for its SlabType is shown, and the request's HDU_PK_ID and branch are
    ''' written back. If either level has no table or row, slot 0 stays Nothing or becomes 0, and
    ''' the response comes from the request's dsOM.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim dsTmp As New DataSet
            Dim strkey As String
            Dim RetArr As String()
            RetArr = New String(2) {}

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strkey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then

                    Dim Str As String
                    Str = DS.Tables(0).Rows(0).Item(0)

                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(Str, "")


                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then

                            dsOM = New DataSet
                            ' The stored XML must contain SAM_tSlabInfo as its first table plus
                            ' TBLCONTROLDEF, TBLCONTROL and TBLOMTASK, each of which is written
                            ' below.
                            dsOM = DS.Copy

                            If dsOM.Tables(0).Rows(0).Item("SlabType") = "Duration" Then

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "show duration")

                                FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)

                            ElseIf dsOM.Tables(0).Rows(0).Item("SlabType") = "Amount" Then

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Amount")

                                FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "N", "N", "N", "Y", "N", Nothing, True)

                            ElseIf dsOM.Tables(0).Rows(0).Item("SlabType") = "Percentage" Then

                                objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show percentage")

                                FnTaskGroup(dsOM, "LTXTGN_PercentageSlab", "Y", "Y", "N", "N", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_DurationSlab", "N", "N", "N", "Y", "N", Nothing, True)
                                FnTaskGroup(dsOM, "LTXTGN_AmountSlab", "N", "N", "N", "Y", "N", Nothing, True)

                            End If



                            ' The stored copy carries the key and branch from when it was saved.
                            ' These lines overwrite them with the current request's values so
                            ' later saves address this request's HDU key and branch.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strkey
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID

                            RetArr(0) = "-1"
                            If Oprtn = "U" Or Oprtn = "M" Then

                                Dim dsTmp1 As New DataSet
                                ' RetArr is replaced by the status call's answer, so for U and M
                                ' slot 0 ends as that answer rather than the -1 set above.
                                RetArr = objDAL.Func_SAM_sSlabRecdStat(strUnqID, dsOM.Tables("SAM_tSlabInfo").Rows(0).Item("SlabID"))

                                If RetArr(0) <> "0" Then

                                    dsTmp1 = objTTDepr.FnXMLToDS(RetArr(1), "")
                                    If dsTmp1.Tables.Count > 0 AndAlso dsTmp1.Tables(0).Rows.Count > 0 Then
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTmp1.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTmp1.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTmp1.Tables(0).Rows(0).Item("LstModDt"))

                                    End If
                                End If
                                ' Function for the screen Read only case 
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            RetArr(0) = "0"
                        End If
                    Else
                        RetArr(0) = "0"
                    End If
                End If
            End If
            RetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RetArr

        Catch
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Builds the readable range text from the first row's SlabType. Duration joins its non-zero
    ''' parts per side as N Years, N Months, N Days; Amount puts spaces around the dash and
    ''' Percentage does not. Any other SlabType returns Nothing. Worked duration example: lower 1,
    ''' 0, 15 and upper 2, 6, 0 give "1 Years, 15 Days-2 Years, 6 Months".
    ''' </summary>
    Private Function FnSlabDetails(ByVal dsslab As DataSet) As String

        Dim strdrtn As String

        Try

            If dsslab.Tables(0).Rows(0).Item("SlabType") = "Duration" Then

                Dim strSlbDRYear As String = dsslab.Tables(0).Rows(0).Item("LowerLmtYrs")
                Dim strSlbDRMonths As String = dsslab.Tables(0).Rows(0).Item("LowerLmtMns")
                Dim strSlbDRDays As String = dsslab.Tables(0).Rows(0).Item("LowerLmtDays")
                Dim strSlbDRUprYear As String = dsslab.Tables(0).Rows(0).Item("UpperLmtYrs")
                Dim strSlbDRUprMonths As String = dsslab.Tables(0).Rows(0).Item("UpperLmtMns")
                Dim strSlbDRUprDays As String = dsslab.Tables(0).Rows(0).Item("UpperLmtDays")

                Dim strSlbDurDetail1 As String = ""
                Dim strSlbDurDetail2 As String = ""
                Dim strSlbDurDetail3 As String = ""

                ' Each side starts as "0", a marker meaning no part has been added yet; a side
                ' whose three parts are all "0" keeps it, so all-zero limits give "0-0". The test
                ' is textual, so only the exact string "0" counts as zero.
                strSlbDurDetail1 = "0"
                strSlbDurDetail2 = "0"

                If strSlbDRYear <> "0" Then

                    strSlbDurDetail1 = strSlbDRYear & " Years"

                End If

                If strSlbDRMonths <> "0" Then

                    ' The marker picks the joiner: if a part is already present, a comma and space
                    ' are appended; otherwise the "0" is cleared first. Example: years "0" and
                    ' months "3" go "0" -> "" -> "3 Months".
                    If strSlbDurDetail1 <> "0" Then
                        strSlbDurDetail1 = strSlbDurDetail1 & ", "
                    Else
                        strSlbDurDetail1 = ""
                    End If
                    strSlbDurDetail1 = strSlbDurDetail1 & (strSlbDRMonths & " Months")
                End If

                If strSlbDRDays <> "0" Then

                    If strSlbDurDetail1 <> "0" Then
                        strSlbDurDetail1 = strSlbDurDetail1 & ", "
                    Else
                        strSlbDurDetail1 = ""
                    End If
                    strSlbDurDetail1 = strSlbDurDetail1 & (strSlbDRDays & " Days")
                    If strSlbDurDetail1 = "" Then
                        strSlbDurDetail1 = "0"
                    End If
                End If


                If strSlbDRUprYear <> "0" Then
                    strSlbDurDetail2 = strSlbDRUprYear & " Years"
                End If


                If strSlbDRUprMonths <> "0" Then

                    If strSlbDurDetail2 <> "0" Then
                        strSlbDurDetail2 = strSlbDurDetail2 & ", "
                    Else
                        strSlbDurDetail2 = ""
                    End If

                    strSlbDurDetail2 = strSlbDurDetail2 & (strSlbDRUprMonths & " Months")
                End If

                If strSlbDRUprDays <> "0" Then

                    If strSlbDurDetail2 <> "0" Then
                        strSlbDurDetail2 = strSlbDurDetail2 & ", "
                    Else
                        strSlbDurDetail2 = ""
                    End If


                    strSlbDurDetail2 = strSlbDurDetail2 & (strSlbDRUprDays & " Days")

                    If strSlbDurDetail2 = "" Then
                        strSlbDurDetail2 = "0"
                    End If

                End If


                ' Both sides are joined with a bare dash, e.g. "3 Months-1 Years".
                strSlbDurDetail3 = strSlbDurDetail1 + "-" + strSlbDurDetail2

                Return strSlbDurDetail3

            ElseIf dsslab.Tables(0).Rows(0).Item("SlabType") = "Amount" Then



                Dim strSlbAMtLwrLmt As String = dsslab.Tables(0).Rows(0).Item("LowerLimitAmt")
                Dim strSlbAmtUprLmt As String = dsslab.Tables(0).Rows(0).Item("UpperLimitAmt")
                ' Amount uses a spaced dash, so 1000 and 5000 give "1000 - 5000", while Percentage
                ' uses a bare dash, as in "5-10".
                Dim strAMTdrtn As String = strSlbAMtLwrLmt & " - " & strSlbAmtUprLmt

                Return strAMTdrtn

            ElseIf dsslab.Tables(0).Rows(0).Item("SlabType") = "Percentage" Then

                Dim strSlbPerLwrLmt As String = dsslab.Tables(0).Rows(0).Item("LowerLimitPerc")
                Dim strSlbPerUprLmt As String = dsslab.Tables(0).Rows(0).Item("UpperLimitPerc")

                strdrtn = strSlbPerLwrLmt + "-" + strSlbPerUprLmt
                Return strdrtn

            End If

        Catch
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Writes one TBLOMTASK instruction for control CtlID: enable, visible, read-only, row-hide and
    ''' clear flags plus a focus target. Char flags left at Nothing (character zero) are written as
    ''' empty strings, and an empty or Nothing focus id is also written as empty. With IsNewDataRow
    ''' the instruction goes into a newly appended row; without it the last row is overwritten,
    ''' which throws if the table is empty.
    ''' </summary>
    Private Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                              Optional ByVal yRnEnable As Char = Nothing, _
                              Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
                              Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
                              Optional ByVal FocusToCtlID As String = Nothing, _
                              Optional ByVal IsNewDataRow As Boolean = False)
        Try

            Dim RowIndx As Integer
            RowIndx = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            ' RowIndx becomes the row count, so the test below always holds and a row is always
            ' appended; for example, 2 existing rows give index 2 and a third row is added.
            If IsNewDataRow = True Then

                RowIndx = RowIndx + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= RowIndx Then
                    Dim i As DataRow
                    i = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(i)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("CTLID") = CtlID

            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("READONLY") = ""
            End If


            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("CLEARCTL") = ""
            End If

            ' VB string comparison treats Nothing and an empty string as equal, so an empty
            ' FocusToCtlID also takes the else branch.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(RowIndx).Item("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw

        End Try

    End Function


End Class
End Namespace
