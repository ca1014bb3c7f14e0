' Serves one screen that changes the frozen status and freeze date of a deposit account, covering
' fetch, maker save, approve, reject, delete, history and a checkbox event. Every public entry
' point first runs FnAssgnEvToStr, which parses the incoming XML and fills the shared fields
' (keys, operation tag, language, unique ID, screen XML) that every later step reads. The unique
' ID names the connection and transaction opened on objDATxn, so it must be set before
' FuncCreateConnection and is closed in each Finally. Writes run inside one ReadCommitted
' transaction, with TxnFlag telling the Finally block to roll back when a commit was never
' reached.
Imports System
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBS.BRValidation
Imports BL_DEPOSITS = THEMEPROCBS.DEPOSITS_BL
Imports DAL_DEPOSITS = THEMEPROCBS.DEPOSITS_DAL
Imports Microsoft.VisualBasic
Imports DAL_THEMEPROCBS = THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
Imports DAL_ADD = THEMEPROCBS.DAL_Address

Namespace OM_Deposit
Public Class OM_ChgAcctStat
    ''' <summary>
    ''' Three-slot result array shared by the public methods: slot 0 holds a status code where "-1"
    ''' means success and "0" failure, and slot 1 holds the screen XML or message text sent back to
    ''' the caller.
    ''' </summary>
    Dim StrRet(2) As String
    ''' <summary>
    ''' Second three-slot result array, used for the answers of the validation, data access and
    ''' queue calls before they are folded into the returned XML.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID, strKeyID As String
    Dim StringXml As String
    Dim strKyFlds, strScrMVal, strTblName, strConn, strUnqID, strPkid As String
    Dim intretval As Integer
    Dim strDtTime, strbusndate, stropbrid, strdispfld, strscreenxml, struserrole As String
    Private BlnRes As Boolean = False

    Dim dsOM As DataSet
    Dim colParam As Collection
    Dim ColnEntVar() As Collection

    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Message envelope that FuncAppendMessage adds codes to; it is an instance field, so messages
    ''' build up on this object until a branch assigns it a new string.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dss As DataSet
    Dim dsnew, dsobj, objds1, dsapp, dsby, dsdraft, ds, dsHis, dssel As New DataSet
    Dim strLang As String
    ''' <summary>
    ''' True from the start of a transaction until its commit or rollback, so the Finally blocks of
    ''' FnSetToDB and FnDeleteFrmDB roll back any transaction an exception or early exit left open.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim Strbrid, strprdid, stracctid As String

    ''' <summary>
    ''' Parent screen context; FnSetToDB uses _ParentMnuId and _ParentXML to queue a parent record
    ''' before this screen's own record.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    'Create var of class
    Dim objTheDll As New FRW.TTDeveloper.StrManip
    Dim objDraft As New FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objdal As New DAL_DEPOSITS.DAL_ChgAcctStat
    Dim objBSGen As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_DEPOSITS.BL_ChgAcctStat
    Dim objadd As New DAL_ADD
    Dim objsys As New DAL_THEMEPROCBS
    Dim objbr As New ClsBRValidation

    ''' <summary>
    ''' Schema passed to FuncGetXMLString and to objbl, so it must be set before the fetch, save or
    ''' event methods run.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Parent screen identifiers set by a hosting screen; an empty _ParentMnuId makes the maker
    ''' save queue only this screen's record.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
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
    ''' Answers the read operations chosen by the operation tag: "M" loads a record for editing, "U"
    ''' loads a queued record by its primary key, "V" shows the stored account and "H" returns its
    ''' history. Each path ends with FuncSetXMLString, which merges the entity variables and a
    ''' dataset into the XML returned in slot 1.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim StrRet(2) As String, dsXML, dsTrace As DataSet
            dsXML = New DataSet
            dsTrace = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, dsTrace, dsXML, StrErrMsg)
            ' The job role from the trace table is passed to FnRecValdtn so that business
            ' validation can depend on the user's role.
            struserrole = dsTrace.Tables(0).Rows(0)("evJobRole")
            ' Must run before FuncCreateConnection, because it sets strUnqID and strConn, which
            ' name and open the connection.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "M"
                    Dim dsScreen, UnAuthDs As New DataSet
                    ' Rebuilds the screen dataset from the snapshot FnAssgnEvToStr saved, so
                    ' validation sees exactly what the user sent.
                    dsScreen = objTheDll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Only "-1" passes validation; any other code returns the user's own screen
                    ' with the validation message and status "0".
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr, struserrole)
                    If StrLclRet(0) <> "-1" Then
                        'Validation Failure, so return current Ds
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim colScr As New DataSet
                    ' The queue lookup keyed by menu, the "BrID|PrdID|AcctID" value and the
                    ' operator branch decides the source: "6" stops with a message, another
                    ' non-"0" code means a pending entry exists, and "0" means the stored account
                    ' is read.
                    StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                    ' "6" from the queue lookup answers the screen with message P009.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", strLang, "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                        Return StrRet
                    ElseIf StrRet(0) <> "0" Then
                        UnAuthDs = objTheDll.FnXMLToDS(StrRet(1), "")
                        ' The queued row keeps the full screen XML in its first cell, so the
                        ' pending edit is shown instead of the stored account.
                        dsScreen = objTheDll.FnXMLToDS(UnAuthDs.Tables(0).Rows(0)(0), "")
                        If dsScreen.Tables(0).Rows.Count > 0 Then
                            'Record selected for modification, so update the record status flag
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                            Dim DsStat As New DataSet
                            ' When the status lookup succeeds, its SendToEdit, LstModBy and
                            ' LstModDt values are copied into the evRecModifiedStatus,
                            ' evModifiedBy and evModifiedDate entity variables; the same block is
                            ' repeated in each read path.
                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                DsStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            dsScreen = FnAssignDescrFlds(dsScreen)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' The data access call takes branch, account, product in that order,
                        ' unlike FnFetchRecStat, which takes branch, product, account.
                        Dim StrFetch() As String = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                        Dim dsfetch As New DataSet, DtPlanLoan As New DataTable
                        dsfetch = objTheDll.FnXMLToDS(StrFetch(1), "")
                        ' For this call "1" means the account was found; any other code falls to
                        ' the V017 message.
                        If StrFetch(0) = "1" Then
                            dsfetch.Tables(0).TableName = "DEP_tDepAcctMst"
                            'Record found so
                            DtPlanLoan = dsfetch.Tables(0).Copy
                            dsobj.Tables.Remove("DEP_tDepAcctMst")
                            dsobj.Tables.Add(DtPlanLoan)
                            ' The stored freeze flag and date are kept in TBLCONTROL as PrevStatus
                            ' and PrevDate; FnCallFrmUIEvent compares against them to decide
                            ' whether the freeze date goes back to its old value.
                            dsobj.Tables("TBLCONTROL").Rows(0)("PrevStatus") = dsfetch.Tables("DEP_tDepAcctMst").Rows(0)("Freezed")
                            dsobj.Tables("TBLCONTROL").Rows(0)("PrevDate") = dsfetch.Tables("DEP_tDepAcctMst").Rows(0)("FreezedDt")
                            'Send record status
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                            Dim DsStat As New DataSet
                            StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                DsStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            ' Adds the branch and product description columns before the dataset
                            ' is turned into XML.
                            dsobj = FnAssignDescrFlds(dsobj)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                            Return StrRet
                        End If
                    End If
                    ' Reached only when the queued screen XML held no rows; the message comes from
                    ' the earlier validation result.
                    StrErrMsg = StrLclRet(1)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                    Return StrRet
                Case "U"
                    ' The queued record is found by the primary key carried in TBLCONTROLDEF
                    ' rather than by account keys.
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strEditArray() As String
                    strEditArray = objuna.FnGETUnAuth(strUnqID, strPkid)
                    dsobj = objTheDll.FnXMLToDS(strEditArray(1), "")
                    Dim dsScreen As New DataSet
                    ' As in the "M" path, the first cell of the queued row holds the screen XML,
                    ' which becomes the dataset returned.
                    dsScreen = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "N", "N")
                    ' The key fields are replaced with those of the queued screen so the record
                    ' status lookup below reads the queued account, not the one in the request.
                    Strbrid = dsScreen.Tables(0).Rows(0)("BrID")
                    stracctid = dsScreen.Tables(0).Rows(0)("AcctID")
                    strprdid = dsScreen.Tables(0).Rows(0)("PrdID")
                    Dim DsStat As New DataSet
                    StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                    If StrLclRet(0) = "-1" Then
                        DsStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsStat.Tables(0).Rows(0)("SendToEdit"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsStat.Tables(0).Rows(0)("LstModBy"))
                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsStat.Tables(0).Rows(0)("LstModDt"))
                    End If
                    Dim strUAXML As String = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strUAXML
                    Return StrRet
                Case "V"
                    Dim ds As New DataSet, dt As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validation runs on the request's current XML, built from the entity
                    ' variables and dsobj.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    If StrLclRet(0) <> "-1" Then
                        'Validation Failure, so return current Ds
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim StrFetch() As String
                    ' "1" means the account exists; only then is the record status added and the
                    ' description fields filled.
                    StrFetch = objdal.FnGetData(strUnqID, Strbrid, stracctid, strprdid)
                    If StrFetch(0) = "1" Then
                        ds = objTheDll.FnXMLToDS(StrFetch(1), "")
                        ds.Tables(0).TableName = "DEP_tDepAcctMst"
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim DsStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then
                            DsStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsStat.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsStat.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsStat.Tables(0).Rows(0)("LstModDt"))
                        End If
                        ds = FnAssignDescrFlds(ds)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.ds, StrErrMsg)
                        Return StrRet
                    End If
                Case "H"
                    Dim ds As New DataSet, dt As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' History uses the same validation gate as the view path before anything is
                    ' read.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg), struserrole)
                    If StrLclRet(0) <> "-1" Then
                        'Validation Failure, so return current Ds
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' History is read by the primary key from TBLCONTROLDEF; "-1" means rows came
                    ' back.
                    Dim array() As String = objdal.FnGetHist(strUnqID, strPkid)
                    If array(0) = "-1" Then
                        ds = objTheDll.FnXMLToDS(array(1), "")
                        ' TBLCONTROLDEF is copied, not moved, because it still belongs to dsobj,
                        ' and it is appended so the returned XML keeps the control keys.
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        ds.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stropbrid, "Y", "N")
                        Dim DsStat As New DataSet
                        StrLclRet = objdal.FnFetchRecStat(strUnqID, Strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then
                            DsStat = objTheDll.FnXMLToDS(StrLclRet(1), "")
                            objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsStat.Tables(0).Rows(0)("SendToEdit"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsStat.Tables(0).Rows(0)("LstModBy"))
                            objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsStat.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.ds, StrErrMsg)
                        Return StrRet
                    End If

            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Closed by the unique ID whatever path was taken, including after a rethrown
            ' exception.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Writes the maker save ("MC"), approval ("A") and rejection ("R"), each in its own
    ''' transaction. Slot 0 of the result is "-1" only when the transaction committed; slot 1 is
    ''' always the screen XML with the messages gathered along the way.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim strNodeText As String

        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsnew As New DataSet, dsScreen As DataSet, DsTrace As New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, DsTrace, dsnew, StrErrMsg)
            ' The trace table is read again from the full XML to get the job role for validation.
            struserrole = DsTrace.Tables(0).Rows(0)("evJobRole")
            Select Case strOPRTN
                Case "MC"
                    Dim IntId As Integer = 0, strremade As String = "Y", sturesult As String = "-1"
                    dsScreen = New DataSet
                    ' The transaction is begun before validation, so a validation failure still
                    ' reaches a rollback through TxnFlag in Finally.
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    dsScreen = objTheDll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsScreen, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Validation must return "-1" before any write; otherwise its message is
                    ' returned with status "0".
                    Dim arrVal() As String = objbl.FnRecValdtn(strUnqID, XMLStr, struserrole)
                    If arrVal(0) = "-1" Then
                        ' strConn is reloaded from objsys here, replacing the value FnAssgnEvToStr
                        ' took from CBS_Config.
                        strConn = objsys.GetCnStr
                        Dim ArrRet() As String
                        ' "0" from the approval check sends the change straight to the account
                        ' table with no queue entry.
                        ArrRet = objuna.FnChkApprv(strUnqID, strMnuID)
                        ' From here XMLStr holds only the screen dataset, without the entity
                        ' envelope, which is what the update and queue calls receive.
                        XMLStr = objTheDll.FnDSToXML(dsScreen)
                        If ArrRet(0) = "0" Then
                            'Not Allow unauthorised
                            StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, XMLStr, strDtTime, strUsrID, _
                                                          strremade, IntId, strOPRTN, strLang)
                            If StrLclRet(0) <> "-1" Then
                                sturesult = "0"
                            End If
                        Else
                            Dim ArrFIN() As String
                            ' "0" means no entry for this key is waiting in the queue yet, so the
                            ' account is updated and a new queue entry is made; any other code
                            ' means one exists and is updated in place.
                            ArrFIN = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            If ArrFIN(0) = "0" Then
                                'Upadation
                                StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, XMLStr, strDtTime, strUsrID, _
                                                          strremade, IntId, strOPRTN, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    sturesult = "0"
                                End If
                                ' A queue entry is made only after the account update succeeded,
                                ' so a failed update is not left waiting for approval.
                                If StrLclRet(0) = "-1" Then
                                    'insert into UN Auth
                                    If _ParentMnuId <> "" Then
                                        ' insert parent record in case of component screen authorization 
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid)
                                        ' The parent record is inserted only if none is queued
                                        ' yet; when the parent insert fails, this screen's entry
                                        ' is not attempted and the save fails.
                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                                If StrLclRet(0) <> "-1" Then
                                                    sturesult = "0"
                                                End If
                                            Else
                                                sturesult = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                            If StrLclRet(0) <> "-1" Then
                                                sturesult = "0"
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                                        If StrLclRet(0) <> "-1" Then
                                            sturesult = "0"
                                        End If
                                    End If

                                End If
                            Else
                                ' An existing queue entry is rechecked by the branch rule
                                ' validation before it is overwritten; only "-1" lets the update
                                ' go ahead.
                                StrLclRet = objbr.FnBrValidation(strMnuID, strscreenxml, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
                                If StrLclRet(0) = -1 Then
                                    'Function call
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then
                                        sturesult = "0"
                                    End If
                                Else
                                    If StrLclRet(0) <> "-1" Then
                                        sturesult = "0"
                                    Else
                                        StrErrMsg = StrLclRet(1)
                                        sturesult = "0"
                                    End If
                                End If
                            End If
                        End If
                        ' sturesult starts at "-1" and any failed step sets it to "0", so one
                        ' failure anywhere rolls back the account update and queue writes
                        ' together.
                        If sturesult = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", _
                                                objTheDll.FNReadResource("P001", strLang, "MSG"), "")
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            ' On rollback the message is whatever the last failing call left in
                            ' slot 1.
                            StrErrMsg = StrLclRet(1)
                        End If
                    Else
                        StrErrMsg = arrVal(1)
                        sturesult = "0"
                    End If
                    ' Both outcomes return dsobj, the dataset parsed from the request.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    StrLclRet(0) = sturesult
                    Return StrLclRet
                Case "A"
                    Dim dsSetForced() As String
                    Dim dsScr As New DataSet, dsConfirm As New DataSet, dsup As New DataSet
                    Dim strenquiry As String = "N", intid As Integer = 1, arrret(2) As String
                    Dim strErr As Boolean = False
                    ' Both status codes start at "-1" so that codes 2 to 5, which make no update,
                    ' are stopped only by strErr below.
                    StrLclRet(0) = "-1"
                    arrret(0) = "-1"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnApprove returns "1" with the queued row when approval may go ahead; "2" to
                    ' "5" each map to the message code chosen below.
                    dsSetForced = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                    If dsSetForced(0) = "1" Then
                        dsScr = objTheDll.FnXMLToDS(dsSetForced(1), "")
                        ' Column 0 of the queued row holds the screen XML, which becomes the base
                        ' dataset for the final update.
                        dsConfirm = objTheDll.FnXMLToDS(dsScr.Tables(0).Rows(0)(0), "")
                        dsup = dsConfirm.Copy
                        Dim intcount As Integer
                        ' The loop starts at 1 to skip the XML column; each further queue column
                        ' is copied by name onto every row of the screen dataset, so for columns
                        ' [xml, A, B], A and B are added.
                        For intcount = 1 To dsScr.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsup, dsScr.Tables(0).Columns(intcount).ToString, dsScr.Tables(0).Rows(0)(intcount))
                        Next intcount
                        strXML = objTheDll.FnDSToXML(dsup)

                        ' The approval update passes "N" and id 1, where the maker save passes "Y"
                        ' and 0.
                        StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, strXML, strDtTime, _
                                                     strUsrID, strenquiry, intid, strOPRTN, strLang)
                        ' The queue entry is deleted in the same transaction, so a later rollback
                        ' also keeps it queued.
                        arrret = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)

                        If StrLclRet(0) = "-1" Then
                            strNodeText = "P003"
                        End If
                    ElseIf dsSetForced(0) = "2" Then
                        strNodeText = "P014"

                    ElseIf dsSetForced(0) = "3" Then
                        strNodeText = "P007"

                    ElseIf dsSetForced(0) = "4" Then
                        strNodeText = "V040"

                    ElseIf dsSetForced(0) = "5" Then
                        strNodeText = "P008"
                    End If
                    ' Codes 2 to 5 put their message in the envelope and set strErr, which forces
                    ' the rollback below.
                    If strNodeText = "P014" Or strNodeText = "P007" Or strNodeText = "V040" Or strNodeText = "P008" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strNodeText, "PROCESS", _
                                   objTheDll.FNReadResource(strNodeText, strLang, "MSG"), "")
                        strErr = True
                    End If
                    ' Commit needs the update, the queue delete and the absence of a code 2 to 5
                    ' message; for code "1" the message added is P003.
                    If StrLclRet(0) = "-1" And arrret(0) = "-1" And strErr = False Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strNodeText, "PROCESS", _
                                                   objTheDll.FNReadResource(strNodeText, strLang, "MSG"), "")
                    Else
                        ' An empty slot 1 keeps the messages gathered so far instead of blanking
                        ' them.
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        If StrLclRet(1) <> "" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                        StrLclRet(0) = "0"
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "R"
                    ' "R" goes into the same argument that holds "Y" for the maker save and "N"
                    ' for approval.
                    Dim sturesult As String = "R", intid As Integer = 0
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' The queue entry is rejected before the screen XML is rebuilt for the
                    ' matching account update.
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, stropbrid)
                    ds = objTheDll.FnXMLToDS(strscreenxml, "")
                    strXML = objTheDll.FnDSToXML(ds)

                    ' "R" in the remade position marks the update as a rejection, when there was an entry to reject.
                    If StrLclRet(0) = "-1" Then StrLclRet = objdal.FnUpdchgAcctStat(strMnuID, strUnqID, strXML, strDtTime, strUsrID, sturesult, intid, strOPRTN, strLang)


                    ' Commit happens only here; on failure the transaction stays open with TxnFlag
                    ' True, so Finally rolls it back after E001 is added.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", _
                                    objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction left open by a failed branch or an exception before the
            ' connection is closed.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a screen control event; only "CHKFreezed" changes data, and the dataset is returned
    ''' with status "-1" in every case. The field ds receives the parsed screen, so it is the
    ''' dataset edited and returned.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)
            If ctrlname = "CHKFreezed" Then
                ' An empty previous status is treated as "N", so an account loaded with no freeze
                ' flag compares as not frozen.
                If ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "" Then
                    ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") = "N"
                End If
                ' Whenever the new Freezed value equals PrevStatus, the stored PrevDate is
                ' restored; otherwise the business date is written. With PrevStatus "N", ticking
                ' to "Y" sets the business date and unticking back to "N" restores PrevDate.
                If ds.Tables("DEP_tDepAcctMst").Rows(0)("Freezed") = "Y" Then
                    If ds.Tables("DEP_tDepAcctMst").Rows(0)("Freezed") = ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") Then
                        ' Writes through Tables(0), so the account table must be the first table
                        ' of the screen dataset.
                        ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0)("PrevDate")
                    Else
                        ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                    End If
                Else
                    If ds.Tables("DEP_tDepAcctMst").Rows(0)("Freezed") = ds.Tables("TBLCONTROL").Rows(0)("PrevStatus") Then
                        ds.Tables(0).Rows(0)("FreezedDt") = ds.Tables("TBLCONTROL").Rows(0)("PrevDate")
                    Else
                        ds.Tables(0).Rows(0)("FreezedDt") = strbusndate
                    End If
                End If
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Deletes the queue entries for this key and then the account status record in one
    ''' transaction; slot 0 is "-1" only after the commit, and slot 1 carries the screen XML with
    ''' P002 or the failure message.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Dim dsnew As New DataSet, strBranchID, strAcctID, strPrdID As Object
            ' The keys come from the saved screen snapshot and are handed to the delete call as
            ' separate values.
            dsnew = objTheDll.FnXMLToDS(strscreenxml, "")
            strBranchID = dsnew.Tables("DEP_tDepAcctMst").Rows(0)("BrID")
            strPrdID = dsnew.Tables("DEP_tDepAcctMst").Rows(0)("PrdID")
            strAcctID = dsnew.Tables("DEP_tDepAcctMst").Rows(0)("AcctID")

            strXML = objTheDll.FnDSToXML(dsnew)


            Select Case strOPRTN
                Case "D"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' The account delete runs only when the queue entries were removed; otherwise
                    ' slot 0 is already not "-1" and the rollback branch runs.
                    StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnDelchgAccStat(strUnqID, strMnuID, strXML, strOPRTN, strBranchID, strPrdID, strAcctID, strLang)
                        If StrLclRet(0) = "-1" Then

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", _
                                    objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                        Else
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If

                    ' A single check decides commit or rollback for both steps, so the queue
                    ' removal never stays without the account delete.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        StrRet(0) = "0"
                        TxnFlag = False
                    End If
            End Select


            ' Runs after the Select, so any operation tag other than "D" still returns the screen
            ' XML with StrRet(0) left at "-1".
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Adds readable names for the branch and product to the account table, using the shared
    ''' Strbrid, strprdid and stracctid fields, which must be set first. When the lookup does not
    ''' return "-1", the dataset is returned unchanged.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet) As DataSet
        Try
            Dim dsDesc As New DataSet
            Dim array() As String = objdal.FnGetDesc(strUnqID, Strbrid, strprdid, stracctid)
            If array(0) = "-1" Then
                dsDesc = objTheDll.FnXMLToDS(array(1), "")
                ' The three description columns are added together, so the presence of DBrID alone
                ' shows whether they already exist, keeping repeat calls from adding them twice.
                If Not ds.Tables("DEP_tDepAcctMst").Columns.Contains("DBrID") Then
                    ds.Tables("DEP_tDepAcctMst").Columns.Add("DBrID")
                    ds.Tables("DEP_tDepAcctMst").Columns.Add("DPrdID")
                    ds.Tables("DEP_tDepAcctMst").Columns.Add("DAcctID")
                End If
                ds.Tables("DEP_tDepAcctMst").Rows(0)("DBrID") = dsDesc.Tables(0).Rows(0)("BrName")
                ds.Tables("DEP_tDepAcctMst").Rows(0)("DPrdID") = dsDesc.Tables(0).Rows(0)("Prddesc")

            End If
            Return ds
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares an empty screen: sets the task name entity variable and fills the operator branch
    ''' and the account branch with the user's evBrId.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim Ds As New DataSet, strReturnVal(2) As String
            Ds.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, Ds, StrErrMsg, _ScrXmlSchema)
            ' The task name is set before the entity variables are merged into the returned XML.
            objBSGen.FnChngEntColValues(ColnEntVar, "evTASKNAME", "DisFrezdDt")

            Ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            Ds.Tables("DEP_tDepAcctMst").Rows(0)("BrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strReturnVal(0) = "-1"
            strReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Ds, StrErrMsg)
            Return strReturnVal

        Catch ex As Exception
            'Throw exception back to UI
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns list items for a drop-down purpose as XML, using only the screen, user and time from
    ''' the trace table, not the full FnAssgnEvToStr parse.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim DsRtnList As New DataSet, Dsid As New DataSet
        Dim ColnScrVar, ColnMultiEnty As New Collection
        Try
            objXMLMsg.FuncGetXMLString(strxml, Dsid, DsRtnList, StrErrMsg)
            strScrID = Dsid.Tables(0).Rows(0)("evScrId")
            strUsrID = Dsid.Tables(0).Rows(0)("evUsrId")
            strDtTime = Dsid.Tables(0).Rows(0)("evDateTime")

            ' The unique ID is the plain concatenation of user, screen and time, here without the
            ' space removal done in FnAssgnEvToStr.
            strUnqID = strUsrID & strScrID & strDtTime

            DsRtnList = objsys.FnRtnListItem(strUnqID, strPurpose, ColnScrVar, ColnMultiEnty)
            Return objTheDll.FnDSToXML(DsRtnList)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Fills the shared fields every other method relies on, and sets Coln and DS through ByRef. It
    ''' must run first in each public entry point; any exception is passed on to the caller.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Dim dsEv As New DataSet
        Try
            DS = New DataSet
            ' The first parse fills the entity collection and screen dataset against the schema;
            ' the second parses the same XML again to get the event table dsEv.
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsEv, DS, StrErrMsg)

            strScrID = dsEv.Tables(0).Rows(0)("evScrId")
            strUsrID = dsEv.Tables(0).Rows(0)("evUsrId")
            strOPRTN = dsEv.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsEv.Tables(0).Rows(0)("evMnuId")
            strLang = dsEv.Tables(0).Rows(0)("evUsrBrwLang")
            strDtTime = dsEv.Tables(0).Rows(0)("evDateTime")
            strTblName = DS.Tables(0).TableName
            ' For user "U7", screen "S3" and time "12 00" the key becomes "U7S312 00", and
            ' removing spaces gives "U7S31200"; it names the connection and transaction.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            strConn = objBConfg.GetCnStr
            ' The keys are read from the first table, so the account table must be the first table
            ' of the screen XML.
            Strbrid = DS.Tables(0).Rows(0)("BrID")
            stracctid = DS.Tables(0).Rows(0)("AcctID")
            strprdid = DS.Tables(0).Rows(0)("PrdID")
            strbusndate = dsEv.Tables(0).Rows(0)("evBusnsDt")
            stropbrid = dsEv.Tables(0).Rows(0)("evBrId")
            strdispfld = DS.Tables("DEP_tDepAcctMst").Rows(0)("ApplntLName")
            ' The record key used by every queue call; branch "01", product "SB" and account
            ' "1001" give "01|SB|1001".
            strScrMVal = Strbrid & "|" & strprdid & "|" & stracctid
            strPkid = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Snapshot of the screen dataset as XML, later rebuilt by the fetch, save and delete
            ' paths and stored in the queue.
            strscreenxml = objTheDll.FnDSToXML(DS)


        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' Writes one value into a named column of every row of the first table, adding the column as
    ''' String when it is missing, so the values copied from the queue row always have a place.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Dim blnChk As Boolean = False
        Dim dcColumn As New DataColumn

        Try
            ' A linear search by exact column name; a match stops the scan and skips the add
            ' below.
            For jCounter As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(jCounter).ColumnName = ItmName Then
                    blnChk = True
                    Exit For
                End If
            Next jCounter


            If blnChk = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            ' Every row gets the same value, so a screen table with several rows receives it in
            ' each one.
            For jcount As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmName <> "" Then
                    DSet.Tables(0).Rows(jcount).Item(ItmName) = ItmVal.ToString
                End If
            Next jcount

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function


End Class
End Namespace
