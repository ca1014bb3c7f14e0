' Handles the screen that links an account (branch, product and account ID) to its joint holders:
' it loads the links for display, validates and saves them, queues them for approval, approves or
' rejects them, stores drafts and deletes them. Each public call parses the screen XML into the
' entity-variable collection colnEntVar and the DataSet ds, reads user, menu, time, language,
' branch and operation tag from colnEntVar, and opens a connection under a key made from user,
' menu and time. FnFetchFrmDB serves loading, FnSetToDB saving, approval and drafts, FnDeleteFrmDB
' removal, and FnInitPage and FnCallFrmUIEvent the page start and field events. Most calls return
' a string array whose slot 0 is a status, with "-1" the value that leads to commit or a filled
' result, and whose slot 1 is the response XML. Intermediate results pass between steps through
' instance fields, so each entry point re-reads the context fields from its own request before
' using them.
Imports THEMEPROCBS.DEPOSITS_DAL
Imports THEMEPROCBS.DEPOSITS_BL
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized

Namespace DEPOSITS_OM
Public Class OM_JointDetails
    ''' <summary>
    ''' Data-layer object for the link records; its ScrXmlSchema is set from this class before the
    ''' insert, update and approval writes.
    ''' </summary>
    Dim objdal As New DAL_Jointdetails()
    Dim objxml As New clsXMLMessage()
    Dim objsys As New clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New clsTHEMEPROCBSGEN
    ''' <summary>
    ''' objtheysdll and objtll are two separate StrManip instances; both are used for the XML to
    ''' DataSet conversions in this class.
    ''' </summary>
    Dim objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Approval queue calls. FnChkApprv answers "0" when a save is approved at once; the other
    ''' calls fetch, insert, update, approve, reject or delete the queued entry for a menu,
    ''' strScrMnVal and operating branch.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    Dim objbl As New BL_JointDetails()
    ''' <summary>
    ''' Connections and transactions are kept under the string key struniqueid; each begin, commit,
    ''' rollback and close in this class passes that same key.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objtll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objadd As New THEMEPROCBS.DAL_Address
    Dim stroprbrid As String
    Dim strAcctype As String
    Dim strerrmsg As String
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim HDNAdds As String
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Result arrays are declared with upper bound 2, but only slot 0 (status) and slot 1 (XML or
    ''' message) are used; a callee's result replaces the whole array.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    Dim StrLclRet(2) As String
    ''' <summary>
    ''' Key for objtxn, built as user &amp; menu &amp; date-time, so user "U1", menu "M7" and time
    ''' "T9" give "U1M7T9".
    ''' </summary>
    Dim struniqueid As String
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Record key for the approval queue in the form BrID|PrdID|AcctID.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strLang As String
    Dim strscreen As String
    Dim strKeyFld As String
    ''' <summary>
    ''' Value of HDU_PK_ID in TBLCONTROLDEF; it names the draft for "G", "NF", "GF" and "GC", the
    ''' queued entry for "U" and the history set for "H".
    ''' </summary>
    Dim strPKID As String
    Dim strTblName As String
    Dim Ret(2) As String
    Dim strMsgID As String
    Private strlinkid As String
    Private strprid As String

    Private strproductid As String
    ''' <summary>
    ''' Set to "Y" by FnSetToDB once a transaction is begun, so its Catch rolls back only then;
    ''' FnDeleteFrmDB stores "True"/"False" in it instead.
    ''' </summary>
    Private strtxnflag As String
    Private straddxml As String
    Private stradd As String
    ''' <summary>
    ''' Entity variables parsed from the request, read with FnRtnEntColValue, changed with
    ''' FnChngEntColValues and written back into each response by FuncSetXMLString.
    ''' </summary>
    Private colnEntVar() As Collection
    Dim colparam As Collection
    Dim Strgrid As String
    Dim straddr As String
    Dim straddress As String
    Dim strXmladd As String
    Dim straccid As String
    Dim strbrid As String
    Dim intj As Integer
    Dim strGrdDtls As String
    Dim StrMsgParam As String
    Dim strMenuID As String
    Dim strJointID As String
    Dim strhis As String
    Dim strguardid As String
    Dim strDatetime As String
    Dim StrchkApp(2) As String
    Dim strdelGrdDtls As String
    ''' <summary>
    ''' ds holds the request and is what is returned or queued; dsom is the copy, stamped with
    ''' approval columns, that FnSetToDB hands to the data layer.
    ''' </summary>
    Dim dss As DataSet, dsnew As New DataSet, dsobj As DataSet, dsby, dsdraft, ds, dssel, ds1, dsadd As New DataSet
    Dim dsdelGrdDtls As New DataSet
    Dim drflds As DataRow
    Dim dsgrid As New DataSet
    Dim dsom As New DataSet
    Dim dsGrdDtls As New DataSet
    Dim dsGrdTp As New DataSet
    Dim dstmp As New DataSet
    Dim inti As Integer
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean

    ''' <summary>
    ''' Saves the screen according to evOprtnTag: "NC", "GC" and "MC" validate and write the record,
    ''' "NF" and "GF" store a draft, "R" rejects and "A" approves a queued change. Each of these
    ''' branches begins a repeatable-read transaction, commits only when the final slot 0 is "-1"
    ''' and rolls back otherwise; the Finally closes the connection on every exit. allowoverride is
    ''' passed to the data layer unchanged.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            colparam = New Collection
            ' Cleared on each call so a flag left by an earlier call on this instance does not
            ' make the Catch roll back a transaction this call never began.
            strtxnflag = ""

            dsby = New DataSet
            objxml.FuncGetXMLString(strXml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            'Reads the operating branchid from the current context
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' Built before the connection is opened, because FuncCreateConnection and every later
            ' objtxn call find the connection by this key.
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr()
            ' Opened before any branch; the early return on a validation failure still passes
            ' through the Finally, which closes it.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            ' Read once here for the "GC" draft deletion; the "NF"/"GF" branch reads it again
            ' before choosing insert or update.
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            straccid = ds.Tables(0).Rows(0).Item("AcctID")
            ' Stamped before ds is serialized and copied, so dsom and any queued XML carry the
            ' user's current branch.
            ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid

            strbrid = CStr(ds.Tables(0).Rows(0).Item("BrID"))
            ' For BrID "01", PrdID "SB" and AcctID "1001" this gives "01|SB|1001", the key under
            ' which the queue entry is fetched, inserted, updated, approved or rejected.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            strXml = objtll.FnDSToXML(ds)

            ' DataSet.Copy gives dsom its own tables and rows, so the approval columns and column
            ' removals done on dsom below never reach ds, which stays the version returned to the
            ' screen.
            dsom = ds.Copy

            If strmode = "NC" Or strmode = "GC" Or strmode = "MC" Then
                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption
                ' "0" carries the validation messages in slot 1; "-1" leads to FuncInsJointDet and
                ' "1" to FuncUpdJointDet below.
                StrLclRet = objbl.FnRecordValidation(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                ' No transaction has been begun yet, so the messages are wrapped into the response
                ' and returned without commit or rollback.
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then

                    ' Result "0" means the save is approved at once; any other value queues it for
                    ' a second user.
                    StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)
                    Strgrid = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    ' Begun only after validation and the approval check, so those reads run
                    ' outside the transaction.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UtlTxnRepeatableRead)
                    strtxnflag = "Y"
                    If (StrchkApp(0) = "0") Then

                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")

                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        dsGrdTp = dsGrdDtls.Copy

                        ' Approved at once: header and grid are stamped approved, with LstApprvdBy
                        ' "AUTO". FnAssignToDS adds a new column for each name, so each name can
                        ' be stamped only once on a DataSet.
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "Reject", "N")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsom, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsom, "CrtdDt", strDatetime)
                        FnAssignToDS(dsom, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsom, "LstApprvdBy", "AUTO")


                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "Reject", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "CrtdBy", strCrtdBy)
                        FnAssignToDS(dsGrdDtls, "CrtdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdDt", strDatetime)
                        FnAssignToDS(dsGrdDtls, "LstApprvdBy", "AUTO")
                        ' JNADD is removed from a copy, so the data layer gets the grid without
                        ' the per-row address XML while dsGrdDtls keeps it.
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        ' The third argument is "Y" here and "N" in the queued path below,
                        ' matching the Approve value stamped on the rows.
                        StrLclRet = objdal.FuncInsJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), "Y", allowoverride)
                        strerrmsg = StrLclRet(1)

                    Else

                        dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")

                        strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                        dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                        ' dsGrdTp is copied before any stamping, so it keeps JNADD and gets none
                        ' of the approval columns; it becomes the grid returned and queued.
                        dsGrdTp = dsGrdDtls.Copy


                        ' Queued path: rows are written with Approve "N" and SendToEdit "Y", and
                        ' no approver fields are added.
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
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)


                        ' Here every row is set to "U", with no check for "D".
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            dsGrdTp.Tables(0).Rows(inti)("GrdRecStatus") = "U"
                        Next
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        StrLclRet = objdal.FuncInsJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), "N", allowoverride)

                        strerrmsg = StrLclRet(1)
                        ' This XML, with its "U" rows and address column, is what is queued;
                        ' FnApprove later returns it and the "A" branch writes it.
                        strScrChangXML = objtll.FnDSToXML(ds)
                        ' The queue entry is added only after the record write returned "-1";
                        ' otherwise the transaction is rolled back with nothing queued.
                        If StrLclRet(0) = "-1" Then
                            ' With ParentMnuId set and no queued entry for the parent under this
                            ' key, ParentXML is queued under the parent menu first and this
                            ' screen's entry only if that succeeds; if the parent already has an
                            ' entry, only this screen's entry is queued.
                            If Not _ParentMnuId = "" Then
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
                ElseIf StrLclRet(0) = "1" Then

                    ' Update path: the modification user and time are stamped on header and grid
                    ' before the approval check, so both the immediate and the queued write carry
                    ' them.
                    dsadd = objtll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")

                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsGrdDtls.DataSetName = "NewDataSet"
                    dsGrdTp = dsGrdDtls.Copy
                    FnAssignToDS(dsom, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsom, "LSTMODBY", strCrtdBy)
                    FnAssignToDS(dsGrdDtls, "LSTMODDT", strDatetime)
                    FnAssignToDS(dsGrdDtls, "LSTMODBY", strCrtdBy)
                    ' Deleted rows (XML)
                    strdelGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows")
                    ' An empty string means no rows were deleted, and dsdelGrdDtls is then neither
                    ' parsed nor written back.
                    If strdelGrdDtls <> "" Then
                        dsdelGrdDtls = objtll.FnXMLToDS(strdelGrdDtls, "")
                        dsdelGrdDtls.Tables(0).Columns.Remove("JNADD")
                    End If

                    StrchkApp = objuna.FnChkApprv(struniqueid, strMenuID)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UtlTxnRepeatableRead)
                    strtxnflag = "Y"

                    If StrchkApp(0) = "0" Then
                        FnAssignToDS(dsom, "Approve", "Y")
                        FnAssignToDS(dsom, "SendToEdit", "N")
                        FnAssignToDS(dsGrdDtls, "Approve", "Y")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)


                        ' The deleted rows replace GrdJointDet_DelRows only when there are any,
                        ' with their address column removed as for the live grid.
                        If strdelGrdDtls <> "" Then dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdelGrdDtls)
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)

                        ' Approved at once: the last two arguments are "Y" and "Y", against "Y"
                        ' and "N" for the queued write below.
                        StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "Y", "Y")
                    Else
                        ' As in the insert path, only the copy returned and queued has its rows
                        ' marked "U", each row that is not deleted.
                        For inti = 0 To dsGrdTp.Tables(0).Rows.Count - 1
                            If dsGrdTp.Tables(0).Rows(inti)("GrdRecStatus") <> "D" Then dsGrdTp.Tables(0).Rows(inti)("GrdRecStatus") = "U"
                        Next
                        FnAssignToDS(dsom, "Approve", "N")
                        FnAssignToDS(dsom, "SendToEdit", "Y")
                        FnAssignToDS(dsGrdDtls, "Approve", "N")
                        FnAssignToDS(dsGrdDtls, "SendToEdit", "Y")

                        If strdelGrdDtls <> "" Then dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdelGrdDtls)
                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdTp)
                        dstmp = dsGrdDtls.Copy()
                        dstmp.Tables(0).Columns.Remove("JNADD")
                        dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dstmp)
                        strscreenxml = objtll.FnDSToXML(ds)
                        ' "0" means this record has no pending entry. In that case the live rows
                        ' are marked changed first and the entry is queued after. When an entry
                        ' already exists, the queued XML is replaced first, and the rows are marked
                        ' only if that succeeds. The approval writes the queued rows.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                        If StrRet(0) = "0" Then
                            StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "Y", "N")

                            If StrLclRet(0) = "-1" Then
                                ' Parent handling follows the insert path: the parent's entry is
                                ' queued first when it has none, and this screen's entry then
                                ' follows.
                                If Not _ParentMnuId = "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then


                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strCrtdBy, strDatetime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then


                                    End If
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, "Y", "N")
                            End If
                        End If
                    End If

                    ' Messages are added here only for "MC" and "NC"; "GC" gets its message from
                    ' the draft step below.
                    If strmode = "MC" Or strmode = "NC" Then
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
                ' For "GC" the draft is removed in the same transaction, so a failed deletion
                ' rolls back the saved record as well.
                If strmode = "GC" And StrLclRet(0) = "-1" Then

                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                    ' CDbl turns the returned code into a number, so "0" matches; a non-numeric
                    ' code throws and the Catch rolls back.
                    If CDbl(StrRet(0)) = 0 Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P027", "PROCESS", objtll.FNReadResource("P027", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        ' The integer 0 is stored as "0" in the string array, which sends the code
                        ' below to rollback.
                        StrLclRet(0) = 0
                    End If
                End If


                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                ' Built from ds, not dsom, so the screen receives the grid with its address column
                ' and "U" statuses.
                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                Return StrLclRet

            ElseIf (strmode = "NF" Or strmode = "GF") Then
                ' Draft save: the whole screen XML is stored; the record tables are not written.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UtlTxnRepeatableRead)
                strtxnflag = "Y"
                strscreenxml = objtll.FnDSToXML(ds)
                strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                ' An empty key inserts a new draft; otherwise the draft with that key is updated.
                ' FnFetchFrmDB's "G" branch puts the key back into a reopened draft so the next
                ' save updates it.
                If strPKID = "" Then
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMenuID, strScrMnVal, stroprbrid, "", strscreenxml, strCrtdBy, strDatetime)
                Else
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strDatetime)
                End If


                ' P005 is added on success and P026 on failure, and slot 1 is rebuilt from ds in
                ' both cases.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P005", "Process", objtll.FNReadResource("P005", strLang, "MSG"), "")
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

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UtlTxnRepeatableRead)
                strtxnflag = "Y"
                ' A result of "0" skips the update below and ends with E001 and rollback.
                StrLclRet = objuna.FnReject(struniqueid, strMenuID, strScrMnVal, stroprbrid)

                Dim stroperation As String = "R"
                Dim strSendToEdit As String = "N"
                If StrLclRet(0) <> "0" Then
                    ' dsom1 is a copy, so dsom is left as it was; this local dsnew hides the class
                    ' field of the same name.
                    Dim dsom1 As New DataSet

                    Dim dsnew As New DataSet
                    dsom1 = dsom.Copy
                    strGrdDtls = dsom1.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    dsnew = dsGrdDtls.Copy()
                    dsnew.Tables(0).Columns.Remove("JNADD")
                    dsom1.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsnew)
                    ' Operation "R" with SendToEdit "N" is sent to the update, with the grid
                    ' stripped of its address column.
                    StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom1, strerrmsg), allowoverride, stroperation, strSendToEdit)
                End If


                If StrLclRet(0) = "-1" Then
                    ' P004 follows a successful reject, E001 any other result, and commit follows
                    ' the same "-1" test.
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

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UtlTxnRepeatableRead)
                strtxnflag = "Y"

                ' Result codes: "1" approved with the queued data in slot 1; the refusals "2" P014,
                ' "3" P007, "4" V040 and "5" P008 answer "0" and roll back.
                StrLclRet = objuna.FnApprove(struniqueid, strMenuID, strScrMnVal, stroprbrid, strCrtdBy, strDatetime)

                ' On "1" slot 1 holds XML whose first row carries the queued screen XML in column
                ' 0 and result values in the remaining columns.
                If StrLclRet(0) = "1" Then

                    Dim dsnew, dsGrdNew As DataSet
                    Dim intcol As Integer
                    dsnew = New DataSet
                    dsGrdNew = New DataSet

                    dsnew = objtll.FnXMLToDS(StrLclRet(1), "")
                    ' The queued screen XML is nested inside the first cell, so it is parsed a
                    ' second time to get the saved tables.
                    dsGrdNew = objtll.FnXMLToDS(dsnew.Tables(0).Rows(0).Item(0), "")

                    ' ds and dsom are replaced by the queued data, so the approver's request is
                    ' dropped and the response shows what was approved.
                    ds = dsGrdNew.Copy()
                    dsom = dsGrdNew.Copy()
                    dsadd = objtll.FnXMLToDS(dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml"), "")

                    ' Starts at column 1 because column 0 is the nested screen XML; every other
                    ' result column is added to the header by name.
                    For intcol = 1 To (dsnew.Tables(0).Columns.Count - 1)
                        FnAssignToDS(dsom, dsnew.Tables(0).Columns.Item(intcol).ToString, dsnew.Tables(0).Rows(0).Item(intcol))
                    Next
                    ' The queued XML was built from ds, which the save paths never stamp with
                    ' Approve, Reject or SendToEdit, so these columns are new here.
                    FnAssignToDS(dsom, "Approve", "Y")
                    FnAssignToDS(dsom, "Reject", "N")
                    FnAssignToDS(dsom, "SendToEdit", "N")
                    strdelGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows")
                    If strdelGrdDtls <> "" Then
                        dsdelGrdDtls = objtll.FnXMLToDS(strdelGrdDtls, "")
                        dsdelGrdDtls.Tables(0).Columns.Remove("JNADD")
                    End If

                    ' Deleted rows (XML)
                    If strdelGrdDtls <> "" Then dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_DelRows") = objtll.FnXMLInAttrFrmt(dsdelGrdDtls)

                    strGrdDtls = dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    dsGrdDtls = objtll.FnXMLToDS(strGrdDtls, "")
                    FnAssignToDS(dsGrdDtls, "Approve", "Y")
                    FnAssignToDS(dsGrdDtls, "Reject", "N")
                    FnAssignToDS(dsGrdDtls, "SendToEdit", "N")
                    ' The same result columns are added to every grid row so header and grid carry
                    ' the same approval values.
                    For intcol = 1 To (dsnew.Tables(0).Columns.Count - 1)
                        FnAssignToDS(dsGrdDtls, dsnew.Tables(0).Columns.Item(intcol).ToString, dsnew.Tables(0).Rows(0).Item(intcol))
                    Next


                    ' The queued grid still carries JNADD from the save path, so it is removed
                    ' before writing; no copy is kept since nothing else uses dsGrdDtls.
                    dsGrdDtls.Tables(0).Columns.Remove("JNADD")
                    dsom.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsGrdDtls)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim stroperation As String = "N"
                    Dim strSendToEdit As String = "Y"
                    ' Operation "N" with SendToEdit "Y" is passed for the approval write.
                    StrLclRet = objdal.FuncUpdJointDet(struniqueid, objxml.FuncSetXMLString(colnEntVar, dsom, strerrmsg), allowoverride, stroperation, strSendToEdit)

                    If StrLclRet(0) = "-1" Then
                        ' The queue entry is removed only after the write returned "-1"; its own
                        ' result is not checked, so commit depends only on the write.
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
                ' One message is appended for all outcomes, using the code chosen above and the
                ' "Process" category.
                strerrmsg = objxml.FuncAppendMessage(strerrmsg, strMsgID, "Process", objtll.FNReadResource(strMsgID, strLang, "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
            End If
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrLclRet

        Catch ex As Exception
            ' Rolls back only when a transaction was begun, then rethrows; the Finally closes the
            ' connection again.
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
    ''' Loads the screen according to evOprtnTag: "M" and "N" read the live links or the queued
    ''' change, "G" a draft, "U" a queued entry by its key, "V" the live links for viewing and "H"
    ''' history links. No transaction is begun; the status in slot 0 follows the callee results,
    ''' with "-1" on the paths that filled the data.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strxml As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Dim netds As DataSet
        Dim dsRet As DataSet

        Dim i As Integer
        Dim dsgrid As DataSet

        Try
            colparam = New Collection
            netds = New DataSet
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strTblName = ds.Tables(0).TableName

            ' Used by "G", "U" and "H" to find the draft, the queue entry or the history set.
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            strbrid = CStr(ds.Tables(0).Rows(0).Item("BrID"))
            strprid = CStr(ds.Tables(0).Rows(0).Item("PrdID"))
            straccid = CStr(ds.Tables(0).Rows(0).Item("AcctID"))

            dss = New DataSet
            dsRet = New DataSet

            If strmode = "M" Or strmode = "N" Then
                objbl.ScrXmlCaption = _ScrXmlCaption
                objbl.ScrXmlSchema = _ScrXmlSchema

                ' "0" returns the validation messages, "-1" returns only the description fields
                ' and "1" goes on to load the record.
                StrLclRet = objbl.FnKeyvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))

                If StrLclRet(0) = "0" Then

                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)

                    ' BrName, PrdDesc and ApplntLName fill the display fields DBrID, DPrdID and
                    ' DAcctID; with no rows returned they are left as they are.
                    If Ret(0) = "-1" Then
                        netds = objtll.FnXMLToDS(Ret(1), "")
                        If netds.Tables.Count > 0 Then
                            If netds.Tables(0).Rows.Count > 0 Then
                                ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = netds.Tables(0).Rows(0).Item("BrName")
                                ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = netds.Tables(0).Rows(0).Item("PrdDesc")
                                ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = netds.Tables(0).Rows(0).Item("ApplntLName")
                            End If
                        End If
                    End If
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid

                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet
                ElseIf StrLclRet(0) = "1" Then
                    ' A result of "0" means nothing is queued for this key, so the live links are
                    ' loaded; "6" and any other value are handled further down.
                    StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, strMenuID, strScrMnVal, stroprbrid)
                    If StrLclRet(0) = "0" Then
                        Dim strguardid As String = "N"
                        ' Guard "N" selects by account keys; the "H" branch passes "Y" and the
                        ' record key instead.
                        StrLclRet = objdal.FuncSelJointDetLink(struniqueid, strMenuID, strguardid, strbrid, strprid, straccid, "")
                        If StrLclRet(0) = "-1" Then

                            dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                            ' Renamed to ITEMDET so the grid XML uses the same table name as the
                            ' address XML stored in each row.
                            dssel.DataSetName = "Newdataset"
                            dssel.Tables(0).TableName = "ITEMDET"

                            ' FnAssignToDS2 adds the column only when called for row 0, so this
                            ' loop has to start at 0; with no rows the column is never added.
                            For i = 0 To dssel.Tables(0).Rows.Count - 1
                                FnAssignToDS2(dssel, "JNADD", "", i)
                            Next

                            ' The grid is turned into attribute XML and parsed back, so dsgrid has
                            ' the shape the screen receives and its rows follow dssel's order.
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                            Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                            dsgrid = New DataSet
                            dsgrid = objtll.FnXMLToDS(Strgrid, "")

                            ' Row i of dssel and dsgrid is the same holder, which lets the address
                            ' be stored by index. StrLclRet is replaced on each pass, so the check
                            ' below sees the last fetch.
                            For i = 0 To (dssel.Tables(0).Rows.Count - 1)
                                StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(i).Item("JntHldrID"), "CUS", "")
                                If StrLclRet(0) = "-1" Then
                                    dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                                    dsadd.Tables(0).TableName = "ITEMDET"
                                    ' Each row's JNADD carries the holder's addresses as nested
                                    ' XML; FnSetToDB removes this column before writing the grid.
                                    dsgrid.Tables(0).Rows(i).Item("JNADD") = objtll.FnXMLInAttrFrmt(dsadd)
                                End If
                            Next
                            ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsgrid)
                            ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid

                        End If

                        If StrLclRet(0) = "-1" Then

                            ds.DataSetName = "DETAIL"
                            StrLclRet(0) = "-1"

                            objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")
                            ' Slot 1 is built here because the status fetch below replaces
                            ' StrLclRet; it is built again before returning so the description
                            ' fields are included.
                            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                            If strmode = "M" Then
                                Dim dsrecstatus As New DataSet
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    dsrecstatus = objtll.FnXMLToDS(StrLclRet(1), "")
                                    ' The record's SendToEdit, LstModBy and LstModDt are copied
                                    ' into entity variables, so they reach the screen through
                                    ' colnEntVar rather than the tables.
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrecstatus.Tables(0).Rows(0).Item("SendToEdit"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrecstatus.Tables(0).Rows(0).Item("LstModBy"))
                                    objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrecstatus.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                                'For getting acct desc
                                Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)


                                If Ret(0) = "-1" Then
                                    netds = objtll.FnXMLToDS(Ret(1), "")

                                    ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = netds.Tables(0).Rows(0).Item("BrName")
                                    ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = netds.Tables(0).Rows(0).Item("PrdDesc")
                                    ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = netds.Tables(0).Rows(0).Item("ApplntLName")
                                End If



                            End If
                        End If

                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "6" Then
                        ' Status "6" is returned as it is, together with message P009 and the
                        ' unchanged request data.
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P009", "Process", objtll.FNReadResource("P009", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    Else

                        ' Any other non-zero result holds a queued entry, and its nested screen
                        ' XML is returned in place of the live links.
                        If StrLclRet(0) <> "0" Then
                            dss = objtheysdll.FnXMLToDS(StrLclRet(1), "")
                            dsRet = objtheysdll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                            If dsRet.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "N", "N")
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsRet, strerrmsg)
                                Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)


                                If Ret(0) = "-1" Then
                                    netds = objtll.FnXMLToDS(Ret(1), "")
                                    dsRet.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = netds.Tables(0).Rows(0).Item("BrName")
                                    dsRet.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = netds.Tables(0).Rows(0).Item("PrdDesc")
                                    dsRet.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = netds.Tables(0).Rows(0).Item("ApplntLName")
                                End If

                                If strmode = "M" Then
                                    Dim dsrecstatus As New DataSet
                                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                                    If StrLclRet(0) = "-1" Then
                                        dsrecstatus = objtll.FnXMLToDS(StrLclRet(1), "")
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrecstatus.Tables(0).Rows(0).Item("SendToEdit"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrecstatus.Tables(0).Rows(0).Item("LstModBy"))
                                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrecstatus.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If
                                ' The queued data is stamped with the current user's branch, not
                                ' the branch it was saved under.
                                dsRet.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                                StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsRet, strerrmsg)
                                Return StrLclRet
                            End If
                        End If
                    End If
                End If
            ElseIf strmode = "G" Then
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                ' The draft XML sits nested in the first cell of the first row, so it is parsed
                ' twice.
                dsdraft = objtll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objtll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ds = dsdraft.Copy
                    ' The key is written back because a draft first saved with an empty HDU_PK_ID
                    ' would otherwise return empty and the next "NF"/"GF" save would insert a
                    ' second draft.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ' With no draft row the request is echoed and slot 0 keeps FnGetDraft's
                    ' status.
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strmode = "U" Then
                ' Key "-1" ends with V017 and status "0" without reading the queue.
                If strPKID = "-1" Then
                    StrLclRet(0) = "0"
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objtll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ' The queued entry is read by its key, and its screen XML is again nested in
                    ' the first cell.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objtll.FnXMLToDS(StrLclRet(1), "")
                    dsnew = objtll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, "N", "N", "N")
                    Dim dsrecstatus As New DataSet


                    ' Status is read with the keys of the queued data, which may differ from the
                    ' keys in the request.
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dsnew.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), dsnew.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), dsnew.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsrecstatus = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrecstatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrecstatus.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrecstatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    dsnew.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, dsnew, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strmode = "V" Then
                objbl.ScrXmlCaption = _ScrXmlCaption
                objbl.ScrXmlSchema = _ScrXmlSchema
                ' As for "M"/"N", "0" returns the messages; any other result loads the live links.
                StrLclRet = objbl.Fnviewvaldtn(struniqueid, objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    dss = New DataSet
                    dsRet = New DataSet

                    Dim strGrdState As String = "N"
                    StrLclRet = objdal.FuncSelJointDetLink(struniqueid, strMenuID, strGrdState, strbrid, strprid, straccid, "")
                    If StrLclRet(0) = "-1" Then
                        dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                        dssel.DataSetName = "Newdataset"
                        dssel.Tables(0).TableName = "ITEMDET"

                        For i = 0 To dssel.Tables(0).Rows.Count - 1
                            FnAssignToDS2(dssel, "JNADD", "", i)
                        Next

                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                        Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                        dsgrid = New DataSet
                        dsgrid = objtll.FnXMLToDS(Strgrid, "")

                        For i = 0 To (dssel.Tables(0).Rows.Count - 1)
                            StrLclRet = objadd.FuncFetchAddDetail(struniqueid, dssel.Tables(0).Rows(i).Item("JntHldrID"), "Cus", "")
                            If StrLclRet(0) = "-1" Then
                                dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                                dsadd.Tables(0).TableName = "ITEMDET"

                                dsgrid.Tables(0).Rows(i).Item("JNADD") = objtll.FnXMLInAttrFrmt(dsadd)
                            Else
                                ' A failed address fetch does not stop the view: that row keeps an
                                ' empty JNADD and the status is forced to "-1".
                                StrLclRet(0) = "-1"
                            End If
                        Next

                        ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsgrid)
                        ds.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
                    End If


                    If StrLclRet(0) = "-1" Then
                        ds.DataSetName = "DETAIL"
                        StrLclRet(0) = "-1"


                        Ret = objdal.FnGetDescFld(struniqueid, strbrid, strprid, straccid)


                        If Ret(0) = "-1" Then
                            netds = objtll.FnXMLToDS(Ret(1), "")
                            ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DBrID") = netds.Tables(0).Rows(0).Item("BrName")
                            ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DPrdID") = netds.Tables(0).Rows(0).Item("PrdDesc")
                            ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("DAcctID") = netds.Tables(0).Rows(0).Item("ApplntLName")
                        End If

                        objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")

                        Dim dsrecstatus As New DataSet
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                        If StrLclRet(0) = "-1" Then
                            dsrecstatus = objtll.FnXMLToDS(StrLclRet(1), "")
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrecstatus.Tables(0).Rows(0).Item("SendToEdit"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrecstatus.Tables(0).Rows(0).Item("LstModBy"))
                            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrecstatus.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    Else
                        ' Reached when the live links could not be selected; P019 is returned with
                        ' the request data.
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                        StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                End If

            ElseIf strmode = "H" Then
                dss = New DataSet
                dsRet = New DataSet
                ' Guard "Y" selects by the record key alone, so the account keys are passed empty.
                Dim strguardid As String = "Y"
                StrLclRet = objdal.FuncSelJointDetLink(struniqueid, strMenuID, strguardid, "", "", "", strPKID)
                If StrLclRet(0) = "-1" Then
                    dssel = objtll.FnXMLToDS(StrLclRet(1), "")

                    dssel.DataSetName = "Newdataset"
                    dssel.Tables(0).TableName = "ITEMDET"

                    For i = 0 To dssel.Tables(0).Rows.Count - 1
                        FnAssignToDS2(dssel, "JNADD", "", i)
                    Next

                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dssel)
                    Strgrid = ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml")
                    dsgrid = New DataSet
                    dsgrid = objtll.FnXMLToDS(Strgrid, "")

                    For i = 0 To (dssel.Tables(0).Rows.Count - 1)
                        ' The history address call is used here, and a failed fetch again leaves
                        ' the row's JNADD empty with status "-1".
                        StrLclRet = objadd.FuncFetchAddDetail_H(struniqueid, dssel.Tables(0).Rows(i).Item("JntHldrID"), "Cus", "")
                        If StrLclRet(0) = "-1" Then
                            dsadd = objtll.FnXMLToDS(StrLclRet(1), "")
                            dsadd.Tables(0).TableName = "ITEMDET"

                            dsgrid.Tables(0).Rows(i).Item("JNADD") = objtll.FnXMLInAttrFrmt(dsadd)
                        Else
                            StrLclRet(0) = "-1"
                        End If
                    Next

                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdJointDet_GrdXml") = objtll.FnXMLInAttrFrmt(dsgrid)

                End If

                If StrLclRet(0) = "-1" Then
                    ds.DataSetName = "DETAIL"
                    StrLclRet(0) = "-1"


                    objsys.FnReturnRecStatusEnt(struniqueid, strLang, strMenuID, strScrMnVal, colnEntVar, strmode, stroprbrid, "Y", "N")


                    Dim dsrecstatus As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID"), ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsrecstatus = objtll.FnXMLToDS(StrLclRet(1), "")
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evRecModifiedStatus", dsrecstatus.Tables(0).Rows(0).Item("SendToEdit"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedBy", dsrecstatus.Tables(0).Rows(0).Item("LstModBy"))
                        objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evModifiedDate", dsrecstatus.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ' Reached when the history holder links could not be selected.
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P019", "Process", objtll.FNReadResource("P019", strLang, "MSG"), "")
                    StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            End If

        Catch ex As Exception
            ' No transaction is begun in this method, so the connection is only closed before
            ' rethrowing.
            objtxn.FuncCloseConnection(struniqueid)
            Throw

        Finally
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function

    ''' <summary>
    ''' Starts the screen: the operating branch and the holder branch are set to the user's branch,
    ''' and AccType "SLF" or "MINACCT" gives status "0", any other "-1". The XML returned is the
    ''' same in both cases; only slot 0 differs. The connection opened here is closed in the
    ''' Finally.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverRide As Boolean = False) As String()

        Try
            Dim dsTmp As New DataSet
            Dim dsmap As DataSet
            Dim strResult(2) As String
            dsmap = New DataSet
            ' Named before parsing so the tables are read into a DataSet called DETAIL.
            dsTmp.DataSetName = "DETAIL"
            objxml.FuncGetXMLString(strxml, colnEntVar, dsTmp, strerrmsg, _ScrXmlSchema)
            strconn = objconfig.GetCnStr()

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            dsTmp.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsTmp.Tables("DEP_tDepJointHldrDetl").Rows(0).Item("JntHldrBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")


            Select Case CStr(dsTmp.Tables("TBLCONTROL").Rows(0).Item("AccType"))
                Case "SLF", "MINACCT"
                    strResult(1) = objxml.FuncSetXMLString(colnEntVar, dsTmp, strerrmsg)
                    strResult(0) = CStr(0)
                    Return strResult
                Case Else
                    strResult(1) = objxml.FuncSetXMLString(colnEntVar, dsTmp, strerrmsg)
                    strResult(0) = "-1"
                    Return strResult

            End Select


        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
    ''' <summary>
    ''' Answers screen events by control name: "btnHidden" echoes the request with "-1", and
    ''' "TXTJntHldrID" checks the entered holder and fills the holder's name and addresses. Other
    ''' names return the request with whatever status StrRet held. The local strbrid, strprid and
    ''' straccid hide the class fields of the same names.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverRide As Boolean = False) As Object
        Dim Str_cusid As String
        Dim dsShow As DataSet

        Try

            objxml.FuncGetXMLString(xmlstr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

            Dim dsallow As New DataSet
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            Dim strbrid As String


            Dim strprid As String
            Dim straccid As String

            strbrid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0)("BrID")   'Physical branch code
            strprid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0)("PrdID")  'Account prd id
            straccid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0)("AcctID") 'Account id

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")

            struniqueid = strCrtdBy & strMenuID & strDatetime
            strconn = objconfig.GetCnStr()
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            If ctrlname = "btnHidden" Then
                StrRet(0) = "-1"
            ElseIf ctrlname = "TXTJntHldrID" Then
                Dim Str_jntholdrid As String
                Dim brid As String
                Dim strResMsg As String
                Dim strMsg As String

                Str_jntholdrid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("JntHldrID")
                brid = ds.Tables("DEP_tDepJointHldrDetl").Rows(0).Item("JntHldrBrID")

                objbl.ScrXmlSchema = _ScrXmlSchema
                objbl.ScrXmlCaption = _ScrXmlCaption

                ' An empty holder ID is accepted and returned without any lookup.
                If ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("JntHldrID") = "" Then
                    StrRet(0) = "-1"
                    StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrRet
                End If

                ' If this lookup fails Str_cusid stays Nothing, which VB compares equal only to an
                ' empty string; empty IDs have already returned, so the check goes on to the
                ' customer lookup.
                StrRet = objdal.FuncSelCusID(struniqueid, strbrid, strprid, straccid)
                If StrRet(0) = "-1" Then
                    dsShow = objtll.FnXMLToDS(StrRet(1), "")
                    Str_cusid = dsShow.Tables(0).Rows(0).Item("CusID")
                End If
                ' The account's own customer cannot also be its joint holder; V002 is built with
                ' the caption of the JntHldrID field and status "0".
                If Str_cusid = Str_jntholdrid Then
                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tAcctJntHldrLnk", "JntHldrID")
                    strResMsg = objtll.FNReadResource("V002", strLang, "MSG")
                    strMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strResMsg)
                    strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg, "")
                    StrRet(0) = "0"
                    StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
                    Return StrRet
                Else
                    StrRet = objdal.FnSelFrmCustmr(struniqueid, brid, Str_jntholdrid)

                    If StrRet(0) = "-1" Then
                        dstmp = objtll.FnXMLToDS(StrRet(1), "")
                        ' Field msg "-1" means the customer was found and "0" that it was not,
                        ' which gives V025 with status "0".
                        If dstmp.Tables(0).Rows(0).Item("msg") = "-1" Then
                            ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") = dstmp.Tables(0).Rows(0).Item("MemLName")
                            StrRet = objadd.FuncFetchAddDetail(struniqueid, Str_jntholdrid, "Cus", "")
                            If StrRet(0) = "-1" Then
                                dsadd = New DataSet
                                dsadd = objtll.FnXMLToDS(StrRet(1), "")
                                ' PURPOSE and ID are removed before the addresses go to the screen
                                ' in JointAdd, with HdnAddr set to "Y".
                                dsadd.Tables(0).Columns.Remove("PURPOSE")
                                dsadd.Tables(0).Columns.Remove("ID")
                                dsadd.Tables(0).TableName = "ITEMDET"
                                dsadd.DataSetName = "NewDataSet"
                                ds.Tables("TBLCONTROL").Rows(0).Item("HdnAddr") = "Y"
                                ds.Tables("TBLCONTROL").Rows(0).Item("JointAdd") = objtll.FnXMLInAttrFrmt(dsadd)
                            Else
                                ' A failed address fetch still returns "-1", so the name is shown
                                ' without addresses and HdnAddr is left unchanged.
                                StrRet(0) = "-1"
                            End If
                        ElseIf dstmp.Tables(0).Rows(0).Item("msg") = "0" Then
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, "DEP_tAcctJntHldrLnk", "JntHldrID")
                            strResMsg = objtll.FNReadResource("V025", strLang, "MSG")
                            strMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strResMsg)
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "V025", "VALIDATION", strMsg, "")
                            StrRet(0) = "0"
                        End If

                    End If
                End If
                objtxn.FuncCloseConnection(struniqueid)
            End If
            StrRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            Return StrRet
        Catch ex As Exception
            objtxn.FuncCloseConnection(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function

    ''' <summary>
    ''' Returns the list items for strpurpose as XML from objsys.FnRtnListItem. No connection is
    ''' opened here, and the field ds is replaced by the list.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strpurpose As String, ByVal strxml As String)
        Try

            ds = New DataSet
            objxml.FuncGetXMLString(strxml, colnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            'Reads the operating branchid from the current context
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime

            objsys.FuncInitComp()
            ds = objsys.FnRtnListItem(struniqueid, strpurpose, Nothing, Nothing)
            Return objtheysdll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and, when ItmVal is not empty, sets it
    ''' on every row; with "" the new column stays DBNull. Adding a name that already exists throws,
    ''' so a name can be stamped once per DataSet. Example: a 3-row grid stamped with ("Approve",
    ''' "Y") gains one column holding "Y" in all 3 rows.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        '************** Uses For Assigning the value to the Dataset ****************
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))

            Dim inti As Integer
            For inti = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(inti).Item(ItmName) = ItmVal.ToString
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the account's joint holder links in one repeatable-read transaction: queued entries
    ''' for the key are removed first, then the links. When FnjointAppChk does not answer "-1",
    ''' FnjointholdeditChk must answer "-1" before anything is deleted, otherwise its message is
    ''' returned. Slot 0 is "-1" after commit and "0" after rollback.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverRide As Boolean = False) As String()
        Try
            strtxnflag = ""
            dsby = New DataSet

            objxml.FuncGetXMLString(XMLStr, colnEntVar, ds, strerrmsg, _ScrXmlSchema)

            Dim brid, prdid, accid As Object

            strMenuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strDatetime = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            'Reads the operating branchid from the current context
            stroprbrid = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            struniqueid = strCrtdBy & strMenuID & strDatetime
            strmode = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strconn = objconfig.GetCnStr()
            objtxn.FuncCreateConnection(struniqueid, strconn)
            objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.UtlTxnRepeatableRead)
            ' Stores the string "True"; the Finally converts it back with If, so it rolls back
            ' only while this value is held.
            strtxnflag = True
            Dim ds1 As New DataSet

            brid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("BrID")
            prdid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("PrdID")
            accid = ds.Tables("DEP_tAcctJntHldrLnk").Rows(0).Item("AcctID")
            ' Same BrID|PrdID|AcctID key as the save path, so the queued entries of this account
            ' are the ones deleted.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("PrdID") + "|" + ds.Tables(0).Rows(0).Item("AcctID")

            strScrChangXML = objtll.FnDSToXML(ds)
            Dim dsScrChg As New DataSet
            dsScrChg = objtll.FnXMLToDS(strScrChangXML, "")
            Dim strDepdChk As String = objdal.FnjointAppChk(struniqueid, brid, prdid, accid)
            Dim ChkApp(2) As String

            ' "-1" allows deletion at once; any other answer needs the second check below.
            If strDepdChk = "-1" Then
                StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                If StrLclRet(0) = "-1" Then
                    StrLclRet = objdal.FnDeljointholder(struniqueid, strMenuID, strScrChangXML, strmode, brid, prdid, accid, strLang)


                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                        StrLclRet(1) = strerrmsg

                    Else

                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "0"
                    End If
                End If
            Else             'else of joint holder apl exist
                ChkApp = objdal.FnjointholdeditChk(struniqueid, brid, prdid, accid)
                If ChkApp(0) = "-1" Then
                    StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMenuID, strScrMnVal, strLang)
                    If StrLclRet(0) = "-1" Then

                        StrLclRet = objdal.FnDeljointholder(struniqueid, strMenuID, strScrChangXML, strmode, brid, prdid, accid, strLang)

                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objxml.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objtll.FNReadResource("P002", strLang, "MSG"), "")
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If
                Else
                    strerrmsg = ChkApp(1)
                    StrLclRet(0) = "0"
                End If
                'end of joint holder check
            End If

            ' The flag is set to False after both commit and rollback so the Finally does not roll
            ' back again.
            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
                StrRet(0) = "-1"
                strtxnflag = False
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
                StrRet(0) = CStr(0)
                strtxnflag = False
            End If

            ' The response is built from the request data and the messages gathered above.
            StrLclRet(1) = objxml.FuncSetXMLString(colnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet


        Catch ex As Exception
            Throw
        Finally
            If strtxnflag Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)

        End Try
    End Function

    ''' <summary>
    ''' Caption text used to fill field names into messages (FnReadCaption) and passed to the
    ''' validation object before each check.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Schema passed to the XML parser of every call and copied onto the validation and data
    ''' objects before they are used.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Stamps a set of address rows and appends them as a new table to dsAdds. "NC"/"GC" stamp
    ''' approval columns according to FnChkApprv, "MC" stamps modification columns, and "A" only
    ''' adds PURPOSE, ID and SUBID; any other Oprtn adds nothing.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String)
        Try
            Dim dsTmp As New DataSet
            Dim DestTbl As New DataTable
            Dim strApp(2) As String
            dsTmp = objtll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strApp = objuna.FnChkApprv(struniqueid, strMenuID)

                ' "0" stamps the rows approved with approver "Auto"; otherwise they are marked for
                ' approval with empty approver fields, which FnAssignToDS leaves DBNull.
                If (strApp(0) = "0") Then
                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsTmp, "APPROVE", "Y")
                    FnAssignToDS(dsTmp, "REJECT", "N")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "N")
                    FnAssignToDS(dsTmp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsTmp, "CRTDDT", AccessdDt)

                    FnAssignToDS(dsTmp, "PURPOSE", Purp)
                    FnAssignToDS(dsTmp, "ID", KeyFldID)
                    FnAssignToDS(dsTmp, "SUBID", SubID)

                    ' The table is copied because a DataTable can belong to only one DataSet and
                    ' dsTmp still owns the original.
                    DestTbl = dsTmp.Tables(0).Copy
                    dsAdds.Tables.Add(DestTbl)
                Else

                    FnAssignToDS(dsTmp, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsTmp, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsTmp, "APPROVE", "N")
                    FnAssignToDS(dsTmp, "REJECT", "")
                    FnAssignToDS(dsTmp, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsTmp, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsTmp, "CRTDDT", AccessdDt)

                    FnAssignToDS(dsTmp, "PURPOSE", Purp)
                    FnAssignToDS(dsTmp, "ID", KeyFldID)
                    FnAssignToDS(dsTmp, "SUBID", SubID)

                    DestTbl = dsTmp.Tables(0).Copy
                    dsAdds.Tables.Add(DestTbl)
                End If
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsTmp, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsTmp, "LSTMODDT", AccessdDt)
                FnAssignToDS(dsTmp, "CRTDBY", AccessdBy)
                FnAssignToDS(dsTmp, "CRTDDT", AccessdDt)
                Dim intCntr As Integer
                For intCntr = 0 To dsTmp.Tables(0).Rows.Count - 1
                    ' PURPOSE, ID and SUBID are added once a row has STATUS "I", and FnAssignToDS
                    ' then fills them on every row of the table.
                    If dsTmp.Tables(0).Rows(intCntr).Item("STATUS") = "I" Then
                        FnAssignToDS(dsTmp, "PURPOSE", Purp)
                        FnAssignToDS(dsTmp, "ID", KeyFldID)
                        FnAssignToDS(dsTmp, "SUBID", SubID)
                    End If
                Next

                DestTbl = dsTmp.Tables(0).Copy
                dsAdds.Tables.Add(DestTbl)
            ElseIf Oprtn = "A" Then
                FnAssignToDS(dsTmp, "PURPOSE", Purp)
                FnAssignToDS(dsTmp, "ID", KeyFldID)
                FnAssignToDS(dsTmp, "SUBID", SubID)
                DestTbl = dsTmp.Tables(0).Copy
                dsAdds.Tables.Add(DestTbl)
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sets ItmName on one row of the first table, adding the column only when RowID is 0. Callers
    ''' therefore go through rows from 0 upward; an empty ItmVal stores "" rather than DBNull.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        '************** Uses For Assigning the value to the Row in the dataset ****************
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Task grouping
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' Writes a control's state into TBLOMTASK, by default on the last row. With
            ' IsNewDataRow the index moves one past it and a row is added when needed: with 3 rows
            ' the index goes from 2 to 3, and since 3 <= 3 a fourth row is added and written.
            ' Without IsNewDataRow an empty table gives index -1.
            Dim intDSTskRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intDSTskRow = intDSTskRow + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intDSTskRow Then
                    Dim drTsk As DataRow
                    drTsk = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTsk)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("CTLID") = CtlID
            ' An omitted Char is Chr(0), which equals Nothing, so each flag column gets the passed
            ' character or an empty string.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("CLEARCTL") = ""
            End If
            'Sets the focus to a particular control
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                ' Nothing and "" compare equal for strings, so an empty FocusToCtlID also stores
                ' "".
                dsTask.Tables("TBLOMTASK").Rows(intDSTskRow)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, queued saves in FnSetToDB first queue ParentXML under this menu if it has no entry
    ''' for the same key.
    ''' </summary>
    Private _ParentMnuId As String

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Private _ParentScrId As String

    ''' <summary>
    ''' Screen XML queued under the parent menu when FnSetToDB queues a change with ParentMnuId set.
    ''' </summary>
    Private _ParentXML As String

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
