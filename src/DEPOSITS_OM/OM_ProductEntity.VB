Imports System.Data.SqlClient
Imports System.Math
Imports System.DateTime

Namespace DEPOSITS_OM
    Public Class OM_ProductEntity
        Dim objdal As New THEMEPROCBS.DAL_ProductEntity
        Dim objxml As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
        Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
        Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objtll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
        Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
        Dim objbl As New THEMEPROCBS.BL_ProductEntity
        Dim ObjInt As New THEMEPROCBS.clsintparam

        Dim stroprbrid As String

        Dim StrChkApprove(2) As String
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
        Dim StrLclRet(2) As String

        Dim strchanges, strcashname As String
        Dim struniqueid As String
        Dim strmode As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        Dim strScrChangXML As String
        Dim strScrMnVal As String
        Dim strscreen As String
        Dim strKeyFld As String
        Dim strPKID As String
        Dim strTblName As String
        Dim strid As String
        Dim strMsgID As String
        Dim strlinkid As String
        Dim strprid As String
        Dim strproductid As String
        Dim strtxnflag As String
        Dim strLang As String
        Dim strparam(2) As String
        Dim strDatetime As String
        Dim colnEntVar() As Collection
        Dim colparam, colln As Collection

        Dim dss As DataSet
        Dim DsMst, objds, dsnew, dsobj, objds1, dsapp, dsby, dsdraft, ds, dscashname, dsHis, dssel, ds1, dssupd As New DataSet
        Dim dt, dt1 As New DataTable
        Dim tranmode1, tranmode2 As Boolean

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

        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

            Try
                Dim ChkApprove As String
                colparam = New Collection
                objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                struniqueid = strscreen & strCrtdBy & strDatetime

                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ds.Tables("TBLCONTROL").Rows(0).Item("OprnBranch") = stroprbrid
                strconn = objconfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = ds.Tables(0).Rows(0)("PrdID")
                strTblName = ds.Tables(0).TableName
                strtxnflag = ""
                dsby = New DataSet
                Dim dtnull As New DataTable

                If strmode = "NC" Or strmode = "GC" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    StrChkApprove = objuna.FnChkApprv(struniqueid, strscreen)

                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"

                    strproductid = ds.Tables(0).Rows(0).Item("InterPrdId")
                    strprid = objdal.FnSetID(struniqueid, strproductid, "PRO", "")
                    If strproductid <> strprid Then
                        ds.Tables(0).Rows(0).Item("InterPrdId") = strprid
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, "SAM_tProductMst", "PrdID")
                        StrMsgParam = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objtll.FNReadResource("P010", strLang, "MSG"))
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & strprid, "")
                    End If
                    strScrMnVal = ds.Tables(0).Rows(0).Item("PrdID")
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If StrChkApprove(0) = "0" Then
                        ChkApprove = "Y"
                        StrLclRet = objdal.FuncInsProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), ChkApprove, allowoverride)
                        strerrmsg = StrLclRet(1)
                        If StrLclRet(0) = "-1" Then
                            dtnull = ds.Tables("TBLCONTROL").Copy
                            dsobj.Tables.Add(dtnull)
                            strXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("intparam")
                            dsobj = objtll.FnXMLToDS(strXml, "")
                            FnAssignToDS(dsobj, "LstApprvdBy", "Auto")
                            FnAssignToDS(dsobj, "LstApprvdDt", strDatetime)
                            FnAssignToDS(dsobj, "Approve", "Y")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "N")
                            FnAssignToDS(dsobj, "CrtdDt", strDatetime)
                            FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)
                            strXml = objtll.FnXMLInEltFrmt(dsobj)
                            StrLclRet = ObjInt.FnInsPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", "Y")
                        End If
                    Else
                        ChkApprove = "N"
                        StrLclRet = objdal.FuncInsProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), ChkApprove, allowoverride)
                        strerrmsg = StrLclRet(1)
                        If StrLclRet(0) = "-1" Then
                            dtnull = ds.Tables("TBLCONTROL").Copy
                            dsobj.Tables.Add(dtnull)
                            strXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("intparam")
                            dsobj = objtll.FnXMLToDS(strXml, "")
                            FnAssignToDS(dsobj, "LstApprvdBy", "")
                            FnAssignToDS(dsobj, "LstApprvdDt", "")
                            FnAssignToDS(dsobj, "Approve", "N")
                            FnAssignToDS(dsobj, "Reject", "N")
                            FnAssignToDS(dsobj, "SendToEdit", "Y")
                            FnAssignToDS(dsobj, "CrtdDt", strDatetime)
                            FnAssignToDS(dsobj, "CrtdBy", strCrtdBy)
                            strXml = objtll.FnXMLInEltFrmt(dsobj)
                            StrLclRet = ObjInt.FnInsPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", "N")
                        End If
                        strScrChangXML = objtll.FnDSToXML(ds)
                        If StrLclRet(0) = "-1" Then
                            If ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                        If StrLclRet(0) <> "-1" Then GoTo Final
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                    If StrLclRet(0) <> "-1" Then GoTo Final
                                End If
                            Else
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strScrChangXML)
                                    If StrLclRet(0) <> "-1" Then GoTo Final
                                End If
                            End If
                        End If
                    End If
Final:
                    If (strmode = "GC") And StrLclRet(0) = "-1" Then
                        StrLclRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrLclRet(0) = 0 Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(0) = 0
                        End If
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf strmode = "R" Then
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"

                    StrLclRet = objuna.FnReject(struniqueid, strscreen, strScrMnVal, stroprbrid)
                    Dim updStatus As String = "R"
                    Dim updSendtoEdit As String = "N"
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg), allowoverride, updStatus, updSendtoEdit)
                    End If
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P004", "Process", objtll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf strmode = "MC" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If

                    StrChkApprove = objuna.FnChkApprv(struniqueid, strscreen)
                    dss = New DataSet
                    dsby = New DataSet
                    Dim dspby As DataSet
                    dspby = New DataSet
                    dtnull = ds.Tables("SAM_tProductMst").Copy
                    dt1 = ds.Tables("SAM_tPrdParams").Copy

                    dsby.Tables.Add(dtnull)
                    dspby.Tables.Add(dt1)

                    FnAssignToDS(dsby, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsby, "LSTAPPRVDDT", strDatetime)
                    FnAssignToDS(dsby, "LSTAPPRVDBY", "AUTO")

                    FnAssignToDS(dspby, "LSTMODDT", strDatetime)
                    FnAssignToDS(dspby, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dspby, "LSTAPPRVDDT", strDatetime)
                    FnAssignToDS(dspby, "LSTAPPRVDBY", "AUTO")
                    dt1 = dspby.Tables("SAM_tPrdParams").Copy
                    dsby.Tables.Add(dt1)
                    dsby.DataSetName = "DETAIL"
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    Dim upd As String
                    If StrChkApprove(0) = "0" Then
                        upd = "N"
                        ChkApprove = "y"
                        StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsby, strerrmsg), allowoverride, upd, ChkApprove)
                        If StrLclRet(0) = "-1" Then
                            dtnull = ds.Tables("TBLCONTROL").Copy
                            dsobj.Tables.Add(dtnull)
                            strXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("intparam")
                            dsobj = objtll.FnXMLToDS(strXml, "")
                            FnAssignToDS(dsobj, "LSTMODDT", strDatetime)
                            FnAssignToDS(dsobj, "LSTMODBY", strCrtdBy)
                            strXml = objtll.FnXMLInEltFrmt(dsobj)
                            StrLclRet = ObjInt.FnUpdPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", "M", "Y")
                        End If
                    Else
                        strscreenxml = objtll.FnDSToXML(ds)
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid)

                        If StrRet(0) = "0" Then
                            Dim status As String = "Y"
                            Dim sendtoedit As String = "N"
                            StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsby, strerrmsg), allowoverride, status, sendtoedit)
                            If StrLclRet(0) = "-1" Then
                                If ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then GoTo FinalM
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then GoTo FinalM
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then GoTo FinalM
                                End If
FinalM:
                            End If
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                        End If

                    End If
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P001", "Process", objtll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "E001", "ERROR", objtll.FNReadResource("E001", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf (strmode = "NF" Or strmode = "GF") Then
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strscreenxml = objtll.FnDSToXML(ds)

                    strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    If strPKID = "" Then

                        StrLclRet = objdraft.FnInsertDraft(struniqueid, strscreen, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                    Else
                        StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                    End If
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "Process", objtll.FNReadResource("P005", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P026", "PROCESS", objtll.FNReadResource("P026", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf strmode = "A" Then
                    Dim dspstr As DataSet
                    Dim dtEnttyDef As DataTable
                    dspstr = New DataSet
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ds1 = ds.Copy()
                    StrLclRet = objuna.FnApprove(struniqueid, strscreen, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)

                    If StrLclRet(0) = "1" Then
                        dssupd = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                        ds1 = objtheysdll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "").Copy
                        ds = ds1.Copy
                        dtnull = ds.Tables("SAM_tProductMst").Copy
                        dt1 = ds.Tables("SAM_tPrdParams").Copy
                        Dim dsmst, dstblcntrl As DataSet
                        dsmst = New DataSet
                        dstblcntrl = New DataSet
                        dsmst.Tables.Add(dtnull)
                        dstblcntrl.Tables.Add(dt1)
                        Dim i As Integer
                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsmst, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i))
                        Next
                        Dim j As Integer
                        For j = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(dstblcntrl, dssupd.Tables(0).Columns(j).ToString, dssupd.Tables(0).Rows(0).Item(j))
                        Next
                        dt1 = dstblcntrl.Tables("SAM_tPrdParams").Copy
                        dsmst.Tables.Add(dt1)
                        dsmst.DataSetName = "DETAIL"
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim status As String = "N"
                        Dim sendtoedit As String = "Y"
                        StrLclRet = objdal.FuncupdProductMst(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsmst, strerrmsg), allowoverride, status, sendtoedit)
                        If StrLclRet(0) = "-1" Then
                            dtEnttyDef = New DataTable
                            dtEnttyDef = ds.Tables("TBLCONTROL").Copy
                            dsobj.Tables.Add(dtEnttyDef)
                            strXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("intparam")
                            dsobj = objtll.FnXMLToDS(strXml, "")
                            Dim k As Integer
                            For k = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsobj, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0).Item(k))
                            Next
                            strXml = objtll.FnXMLInEltFrmt(dsobj)
                            StrLclRet = ObjInt.FnUpdPrdIntParam(struniqueid, "P", strScrMnVal, strXml, "", strmode, "Y")
                        End If
                        If StrLclRet(0) = "-1" Then
                            objuna.FnDeleteUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid)
                        End If
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                    Else
                        If StrLclRet(0) = "2" Then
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
                    End If
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds1, strerrmsg)
                Return StrLclRet
            Catch
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        Public Function FnFetchFrmDB(ByVal strxml) As String()
            Try
                colparam = New Collection
                objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

                strconn = objconfig.GetCnStr
                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")

                stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                ds.Tables("TBLCONTROL").Rows(0).Item("OprnBranch") = stroprbrid
                struniqueid = strscreen & strCrtdBy & strDatetime
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                strTblName = ds.Tables(0).TableName
                colparam.Add(ds.Tables(0).Rows(0).Item("PrdID"))
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                objuna.FuncInitComp()
                strScrMnVal = ds.Tables(0).Rows(0).Item("PrdID")
                Dim strfieldxml As String
                Dim strTopLvl As String
                Dim strprd As String = ds.Tables(0).Rows(0)("PrdID")
                Dim dscusfnd As New DataSet
                Dim StrDescRet(2) As String
                Dim StrStsRet(2) As String
                Dim dstn As New DataSet

                If strmode = "M" Then
                    Dim dtablcashDef As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    dss = New DataSet
                    Dim dsprstch As New DataSet
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strscreen, strScrMnVal, stroprbrid)
                    If StrLclRet(0) = "6" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P010", "Process", objtll.FNReadResource("P010", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    ElseIf StrLclRet(0) <> "0" Then
                        dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                        dsprstch = objtheysdll.FnXMLToDS((dss.Tables(0).Rows(0)).Item(0), "")
                        strTopLvl = dsprstch.Tables("SAM_tProductMst").Rows(0).Item("PrdTopLvl")
                        If dsprstch.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "EnMiniBal")
                        ElseIf dsprstch.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "DiMiniBal")
                        End If
                        If dsprstch.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                            FnTaskGroup(dsprstch, "TTNMinIntDueDay", "y", "y", "n", "n", "n", , True)
                        ElseIf dsprstch.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                            FnTaskGroup(dsprstch, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                        End If
                        If dsprstch.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                            FnTaskGroup(dsprstch, "TTNMonthBalnDays", "y", "y", "n", "n", "n", , True)
                        ElseIf dsprstch.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                            FnTaskGroup(dsprstch, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                        End If
                        If dsprstch.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                            StrDescRet = objdal.FnGetDescFld(struniqueid, strTopLvl)
                            If StrDescRet(0) = "-1" Then
                                dstn = objtll.FnXMLToDS(StrDescRet(1), "")
                                dsprstch.Tables("SAM_tProductMst").Rows(0).Item("DPrdTopLvl") = dstn.Tables(0).Rows(0).Item("PrdDesc")
                            End If
                            Dim dsLink As New DataSet
                            StrStsRet = objdal.FnFetchRecStatus(struniqueid, strprd)
                            If StrStsRet(0) = "-1" Then
                                dsLink = objtll.FnXMLToDS(StrStsRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsLink.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsLink.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsLink.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            dsprstch.Tables("TBLCONTROL").Rows(0).Item("OprnBranch") = stroprbrid
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsprstch, strerrmsg)
                        End If
                    Else
                        StrLclRet = objdal.FuncSelProductMst(struniqueid, colparam)
                        If StrLclRet(0) = "-1" Then
                            dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                            FnAssignToDS(dssel, "DPrdTopLvl", "")
                            FnAssignToDS(dssel, "DPrdGLHeadID", "")
                            strTopLvl = dssel.Tables("SAM_tProductMst").Rows(0).Item("PrdTopLvl")
                            dssel.Tables.Add("TBLCONTROL")

                            strparam = ObjInt.FnGetPrdIntParam(struniqueid, strScrMnVal, "", "")
                            If strparam(0) = "-1" Then
                                dscusfnd = objtll.FnXMLToDS(strparam(1), "")
                                If dscusfnd.Tables(0).Rows(0).Item("IRTAllowOverride") = "True" Then
                                    dscusfnd.Tables(0).Rows(0).Item("IRTAllowOverride") = "1"
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IRTAllowOverride") = "0"
                                End If

                                If dscusfnd.Tables(0).Rows(0).Item("ICTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("ICTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("ICTAllowOverride") = 0
                                End If

                                If dscusfnd.Tables(0).Rows(0).Item("ICmpFAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("ICmpFAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("ICmpFAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("ICmpFTAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("ICFAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("ICFAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("ICFAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("ICFTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("ICFTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("ICFTAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("PDCTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("PDCTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("PDCTAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("IRFAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("IRFAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IRFAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("IRFTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("IRFTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IRFTAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("IRepTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("IRepTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IRepTAllowOverride") = 0
                                End If

                                If dscusfnd.Tables(0).Rows(0).Item("ICapFAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("ICapFAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("ICapFAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("ICapFTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("ICapFTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("ICapFTAllowOverride") = 0
                                End If

                                If dscusfnd.Tables(0).Rows(0).Item("IAFAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("IAFAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IAFAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("IAFTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("IAFTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IAFTAllowOverride") = 0
                                End If

                                If dscusfnd.Tables(0).Rows(0).Item("IDFAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("IDFAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IDFAllowOverride") = 0
                                End If
                                If dscusfnd.Tables(0).Rows(0).Item("IDFTAllowOverride") = True Then
                                    dscusfnd.Tables(0).Rows(0).Item("IDFTAllowOverride") = 1
                                Else
                                    dscusfnd.Tables(0).Rows(0).Item("IDFTAllowOverride") = 0
                                End If
                                strfieldxml = objtll.FnXMLInEltFrmt(dscusfnd)
                                Dim dr1 As DataRow
                                Dim dr2 As DataRow
                                dr1 = dssel.Tables("TBLCONTROL").NewRow
                                dr2 = dssel.Tables("TBLCONTROL").NewRow
                                dssel.Tables("TBLCONTROL").Rows.Add(dr1)
                                dssel.Tables("TBLCONTROL").Rows.Add(dr2)
                                dssel.Tables("TBLCONTROL").Columns.Add("intparam", System.Type.GetType("System.String"))
                                dssel.Tables("TBLCONTROL").Columns.Add("OprnBranch", System.Type.GetType("System.String"))
                                dssel.Tables("TBLCONTROL").Rows(0)("intparam") = strfieldxml
                            End If

                            dtablcashDef = ds.Tables("TBLCONTROLDEF").Copy
                            dt1 = ds.Tables("TBLOMTASK").Copy
                            dssel.Tables.Add(dtablcashDef)
                            dssel.Tables.Add(dt1)

                            dssel.Tables("TBLCONTROL").Rows(0).Item("OprnBranch") = stroprbrid
                            StrLclRet(0) = "-1"
                            If dssel.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "EnMiniBal")
                            ElseIf dssel.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "DiMiniBal")
                            End If
                            If dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                                FnTaskGroup(dssel, "TTNMinIntDueDay", "y", "y", "n", "n", "n", , True)
                            ElseIf dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                                FnTaskGroup(dssel, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                            End If

                            If dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                                FnTaskGroup(dssel, "TTNMonthBalnDays", "y", "y", "n", "n", "n", , True)
                            ElseIf dssel.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                                FnTaskGroup(dssel, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                            End If
                        Else
                            StrLclRet(0) = "0"
                        End If
                        If StrLclRet(0) = "0" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "Validation", objtll.FNReadResource("V017", strLang, "MSG"), "")
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Else
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            StrDescRet = objdal.FnGetDescFld(struniqueid, strTopLvl)
                            If StrDescRet(0) = "-1" Then
                                dstn = objtll.FnXMLToDS(StrDescRet(1), "")
                                dssel.Tables("SAM_tProductMst").Rows(0).Item("DPrdTopLvl") = dstn.Tables(0).Rows(0).Item("PrdDesc")
                            End If
                            Dim dsLink As New DataSet
                            StrStsRet = objdal.FnFetchRecStatus(struniqueid, strprd)
                            If StrStsRet(0) = "-1" Then
                                dsLink = objtll.FnXMLToDS(StrStsRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsLink.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsLink.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsLink.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                        End If
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf strmode = "V" Then
                    Dim dtctrlDsic As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                    StrLclRet = objdal.FuncSelProductMst(struniqueid, colparam)
                    If StrLclRet(0) = "-1" Then
                        dssel = objtll.FnXMLToDS(StrLclRet(1), "")
                        strTopLvl = dssel.Tables("SAM_tProductMst").Rows(0).Item("PrdTopLvl")
                        strparam = ObjInt.FnGetPrdIntParam(struniqueid, strScrMnVal, "", "")
                        If strparam(0) = "-1" Then
                            dscusfnd = objtll.FnXMLToDS(strparam(1), "")
                            strfieldxml = objtll.FnXMLInEltFrmt(dscusfnd)
                            dssel.Tables.Add("TBLCONTROL")
                            Dim dr1 As DataRow
                            Dim dr2 As DataRow
                            dr1 = dssel.Tables("TBLCONTROL").NewRow
                            dr2 = dssel.Tables("TBLCONTROL").NewRow
                            dssel.Tables("TBLCONTROL").Rows.Add(dr1)
                            dssel.Tables("TBLCONTROL").Rows.Add(dr2)
                            dssel.Tables("TBLCONTROL").Columns.Add("intparam", System.Type.GetType("System.String"))
                            dssel.Tables("TBLCONTROL").Columns.Add("OprnBranch", System.Type.GetType("System.String"))
                            dssel.Tables("TBLCONTROL").Rows(0)("intparam") = strfieldxml
                            dssel.Tables("TBLCONTROL").Rows(0).Item("OprnBranch") = stroprbrid

                            FnAssignToDS(dssel, "DPrdTopLvl", "")
                            FnAssignToDS(dssel, "DPrdGLHeadID", "")
                            dtctrlDsic = ds.Tables("TBLCONTROLDEF").Copy
                            dssel.Tables.Add(dtctrlDsic)
                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            StrDescRet = objdal.FnGetDescFld(struniqueid, strTopLvl)
                            If StrDescRet(0) = "-1" Then
                                dstn = objtll.FnXMLToDS(StrDescRet(1), "")
                                dssel.Tables("SAM_tProductMst").Rows(0).Item("DPrdTopLvl") = dstn.Tables(0).Rows(0).Item("PrdDesc")
                            End If
                            Dim dsLink As New DataSet
                            StrStsRet = objdal.FnFetchRecStatus(struniqueid, strprd)
                            If StrStsRet(0) = "-1" Then
                                dsLink = objtll.FnXMLToDS(StrStsRet(1), "")
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsLink.Tables(0).Rows(0).Item("SendToEdit"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsLink.Tables(0).Rows(0).Item("LstModBy"))
                                objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsLink.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dssel, strerrmsg)
                        Else
                            StrLclRet(0) = "0"
                        End If
                    Else
                        StrLclRet(0) = "0"
                    End If
                    If StrLclRet(0) = "0" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf strmode = "N" Then
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Else
                        strid = objdal.FnGenID(struniqueid, "PRO", "")
                        ds.Tables(0).Rows(0).Item("InterPrdId") = strid

                        FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "n", "TXTAlterId", True)
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf strmode = "G" Then
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")

                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        If dsdraft.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "EnMiniBal")
                        ElseIf dsdraft.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "DiMiniBal")
                        End If
                        If dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                            FnTaskGroup(dsdraft, "TTNMinIntDueDay", "y", "y", "n", "n", "n", , True)
                        ElseIf dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                            FnTaskGroup(dsdraft, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                        End If
                        If dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                            FnTaskGroup(dsdraft, "TTNMonthBalnDays", "y", "y", "n", "n", "n", , True)
                        ElseIf dsdraft.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                            FnTaskGroup(dsdraft, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                        End If

                        dsdraft.Tables("TBLCONTROL").Rows(0).Item("OprnBranch") = stroprbrid
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsdraft, strerrmsg)
                        Return StrLclRet
                    End If
                ElseIf strmode = "U" Then
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objtll.FnXMLToDS(StrLclRet(1), "")
                    dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    dsnew.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                    Dim dslcnk As New DataSet
                    StrStsRet = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("SAM_tProductMst").Rows(0).Item("PrdID"))
                    If StrStsRet(0) = "-1" Then
                        dslcnk = objtll.FnXMLToDS(StrStsRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dslcnk.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dslcnk.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dslcnk.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    dsnew.Tables("TBLCONTROL").Rows(0).Item("OprnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                    Return StrLclRet
                ElseIf strmode = "H" Then
                    Dim dtPrdHis As DataTable
                    dtPrdHis = New DataTable
                    dsobj = New DataSet
                    Dim strHisCol As New Collection
                    strHisCol.Add(strPKID)

                    dsobj = objdal.FuncGetHisProductMst(struniqueid, strHisCol)
                    FnAssignToDS(dsobj, "DPrdTopLvl", "")
                    FnAssignToDS(dsobj, "DPrdGLHeadID", "")
                    Dim dllnk As DataSet
                    dllnk = New DataSet
                    Dim strlnk As String
                    Dim StrLnkId() As String = objdal.FuncGetLnkID(struniqueid, strPKID)
                    If StrLnkId(0) = "-1" Then
                        dllnk = objtll.FnXMLToDS(StrLnkId(1), "")
                        strlnk = dllnk.Tables(0).Rows(0).Item("LnkID")
                        strparam = ObjInt.FnGetHisIntParam(struniqueid, "P", strScrMnVal, strlnk, "")
                        dscusfnd = objtll.FnXMLToDS(strparam(1), "")
                        strfieldxml = objtll.FnXMLInEltFrmt(dscusfnd)
                        dsobj.Tables.Add("TBLCONTROL")
                        Dim dr1 As DataRow
                        dr1 = dsobj.Tables("TBLCONTROL").NewRow
                        dsobj.Tables("TBLCONTROL").Rows.Add(dr1)
                        dsobj.Tables("TBLCONTROL").Columns.Add("intparam", System.Type.GetType("System.String"))
                        dsobj.Tables("TBLCONTROL").Rows(0)("intparam") = strfieldxml
                        dtPrdHis = ds.Tables("TBLCONTROLDEF").Copy
                        dsobj.Tables.Add(dtPrdHis)
                        Dim dslnkc As New DataSet
                        objsys.FnReturnRecStatusEnt(struniqueid, strLang, strscreen, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                        StrStsRet = objdal.FnFetchRecStatus(struniqueid, strScrMnVal)
                        If StrStsRet(0) = "-1" Then
                            dslnkc = objtll.FnXMLToDS(StrStsRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dslnkc.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dslnkc.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dslnkc.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsobj, strerrmsg)
                        StrLclRet(0) = "-1"
                    End If
                    Return StrLclRet
                End If
            Catch
                objtxn.FuncCloseConnection(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        Public Function FnInitPage(ByVal strxml As String) As String()
            Try
                Dim ds As New DataSet
                Dim local(2) As String
                ds.DataSetName = "DETAIL"
                objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ds.Tables("TBLCONTROL").Rows(0)("OprnBranch") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                local(0) = "-1"
                local(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return local
            Catch
                Throw
            End Try
        End Function

        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
            Try
                objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                If ctrlname = "CHKIsMinBaln" Then
                    If ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "n", , True)
                        ds.Tables("SAM_tPrdParams").Rows(0).Item("MinBalnAmt") = 0
                    End If
                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MinIntDueDay") = 0
                    End If
                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MonthBalnDays") = 0
                    End If
                ElseIf ctrlname = "CHKIsReqMinIntDue" Then
                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MinIntDueDay") = 0
                    End If
                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MonthBalnDays") = 0
                    End If
                    If ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "n", , True)
                        ds.Tables("SAM_tPrdParams").Rows(0).Item("MinBalnAmt") = 0
                    End If
                ElseIf ctrlname = "CHKIsReqMonthBaln" Then
                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                        FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MonthBalnDays") = 0
                    End If
                    If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", , True)
                    ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                        FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                        ds.Tables("SAM_tProductMst").Rows(0).Item("MinIntDueDay") = 0
                    End If

                ElseIf ctrlname = "BTNIntParameters" And Eventname = "ServerClick" Then
                    Dim strselfunc As String
                    strselfunc = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag= '" & strmode & "' ; argobject.str=document.getElementById('HDNintparam').value; argobject.param='P'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');document.getElementById('HDNintparam').value=objAdd.str;&lt;/script&gt;"

                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evOMSplValue", strselfunc)
                    If strmode <> "V" Then
                        If ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "Y" Then
                            FnTaskGroup(ds, "TTNMinBalnAmt", "y", "y", "n", "n", "n", , True)
                        ElseIf ds.Tables("SAM_tPrdParams").Rows(0).Item("IsMinBaln") = "N" Then
                            FnTaskGroup(ds, "TTNMinBalnAmt", "n", "y", "n", "n", "y", , True)
                        End If
                        If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "Y" Then
                            FnTaskGroup(ds, "TTNMinIntDueDay", "y", "y", "n", "n", "n", , True)
                        ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMinIntDue") = "N" Then
                            FnTaskGroup(ds, "TTNMinIntDueDay", "n", "y", "n", "n", "y", , True)
                        End If
                        If ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "Y" Then
                            FnTaskGroup(ds, "TTNMonthBalnDays", "y", "y", "n", "n", "n", , True)
                        ElseIf ds.Tables("SAM_tProductMst").Rows(0).Item("IsReqMonthBaln") = "N" Then
                            FnTaskGroup(ds, "TTNMonthBalnDays", "n", "y", "n", "n", "y", , True)
                        End If
                    End If
                End If
                StrRet(0) = "-1"
                StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrRet
            Catch
                Throw
            End Try

        End Function


        Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
            Try
                ds = New DataSet
                objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strscreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
                strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                struniqueid = strscreen & strCrtdBy & strDatetime
                objsys.FuncInitComp()
                ds = objsys.FnRtnListItem(struniqueid, strpurpose, Nothing, Nothing)
                Return objtheysdll.FnDSToXML(ds)
            Catch
                Throw
            End Try
        End Function

        Public Function FnDeleteFrmDB(ByVal strXML As String)

        End Function
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
            Catch
                Throw
            End Try
        End Function
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Dim iWrkRowNo As Integer
            Try
                iWrkRowNo = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow Then
                    iWrkRowNo = iWrkRowNo + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= iWrkRowNo Then
                        Dim wrkDR As DataRow
                        wrkDR = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(wrkDR)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("CTLID") = CtlID

                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("ENABLE") = ""
                End If


                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("VISIBLE") = ""
                End If

                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("READONLY") = ""
                End If


                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("ROWHIDE") = ""
                End If

                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("CLEARCTL") = ""
                End If

                If FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("FOCUSTOCTRL") = ""
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iWrkRowNo).Item("FOCUSTOCTRL") = FocusToCtlID
                End If

            Catch
                Throw
            End Try
        End Function
        Private Function fnGetBool(ByRef DSchk As DataSet, ByVal tblName As String, ByVal item As String) As DataSet
            Try
                Dim strchk As String
                strchk = DSchk.Tables(tblName).Rows(0).Item(item)
                If UCase(strchk) = "TRUE" Or UCase(strchk) = "T" Then
                    strchk = "Y"
                ElseIf (UCase(strchk)) = "FALSE" Or UCase(strchk) = "F" Then
                    strchk = "N"
                End If
                ds.Tables(tblName).Rows(0).Item(item) = strchk
                Return ds
            Catch
                Throw
            End Try
        End Function
        Private Function fnSetBool(ByRef DSchk As DataSet, ByVal tblName As String, ByVal item As String) As DataSet
            Try
                Dim strchk As String
                strchk = DSchk.Tables(tblName).Rows(0).Item(item)
                If UCase(strchk) = "Y" Then
                    strchk = "True"
                ElseIf UCase(strchk) = "N" Then
                    strchk = "False"
                End If
                DSchk.Tables(tblName).Rows(0).Item(item) = strchk
                Return DSchk
            Catch
                Throw
            End Try
        End Function
        Private _ParentScrId As String
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property
        Private _ParentMnuId As String
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property
        Private _ParentXML As String
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property
    End Class
End Namespace
