Imports System.Xml
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBS.BL_Deposits
Imports THEMEPROCBS.DAL_Deposits

Namespace OM_Deposits

''' <summary>
''' Serves one screen for issuing post-dated cheques. Each public method takes the screen's request
''' XML and returns a string array: element 0 holds a status code and element 1 holds the response
''' XML. Most methods run FnAssgnEvToStr first, because it fills the fields that later steps read,
''' such as the connection id, the mode, the branch, product and account, and the screen XML. Those
''' fields belong to the instance, so one call can see values left behind by an earlier call.
''' </summary>
Public Class OM_PDC_IssueScreen
    ''' <summary>
    ''' Starts as an empty ERRMSG element, and FuncAppendMessage adds messages to it. No shown
    ''' method resets it, so messages added during one call are still present in later calls on the
    ''' same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' The request DataSet as XML, written by FnAssgnEvToStr. The M, V, NC/GC, MC, A, R and D paths
    ''' reload a working DataSet from this string, so they work on a fresh copy of the request.
    ''' </summary>
    Dim strscreenxml As String
    Dim strconn As String
    ''' <summary>
    ''' Key for the connection and transaction held by objDATxn. FnAssgnEvToStr builds it by joining
    ''' user id, screen id and request date-time. Every FuncCreateConnection, Begin, Commit,
    ''' Rollback and Close call, and every data-layer call, passes the same key.
    ''' </summary>
    Dim strunqid As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Indexes 0 to 2 exist, but the code only uses 0 (the status code) and 1 (the response XML).
    ''' Because this is a field, a path that never assigns element 0 returns whatever value an
    ''' earlier assignment left there.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    Dim StrLclRet(2) As String
    Dim StrLclBR(2) As String
    ''' <summary>
    ''' Set from evOprtnTag by FnAssgnEvToStr. FnSetToDB and FnDeleteFrmDB choose their branch from
    ''' this value. FnFetchFrmDB reads the same tag separately into strOPRTN.
    ''' </summary>
    Dim strmode As String
    Dim strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' The key BrID|PrdID|AcctID, built in FnAssgnEvToStr. FnFetchFrmDB passes it for lookups in
    ''' the unauthorized store, and FnDeleteFrmDB passes it to the delete.
    ''' </summary>
    Dim strScrMVal As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strKyFlds As String
    Dim strPKID As String
    Dim strTblName As String
    Dim strid As String
    Dim strMsgID As String
    ''' <summary>
    ''' The operator branch, read from evBrId in FnAssgnEvToStr. It is passed to the unauthorized
    ''' store for fetches and deletes.
    ''' </summary>
    Dim strlinkid, stropbrid As String
    Dim strdispfld As String = ""
    Dim dsrev As New DataSet
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml As String
    Dim strxml2 As String
    Dim ret As String
    Dim StrFetchRet(2) As String
    Dim StrDelRet(2) As String
    Dim strNxtVal As Integer
    Dim BrID, PrdID, AcctID, strlogtime As String
    Dim colnEntVar() As Collection
    Dim dsnew As New Data.DataSet
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New Data.DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True while FnSetToDB or FnDeleteFrmDB holds an open transaction. Their Finally blocks roll
    ''' back when it is still True, so a path that leaves early after an exception does not leave
    ''' work half-committed.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim strBrID As String
    Dim strPrdID As String
    Dim strAcctID As String
    Dim strReceiptRefNo As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String
    Dim objdal As New THEMEPROCBS.DAL_Deposits.DAL_PDC_IssueScreen
    Dim objxmlmsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objTHEMEPROCBSGEN As New THEMEPROCBS.THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim ObjTHEMEPROCBS As New THEMEPROCBS.DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objtheysdll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New THEMEPROCBSFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New THEMEPROCBSFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Holds connections and transactions keyed by strunqid. A method must create the connection
    ''' under that key before it begins, commits or closes anything.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New THEMEPROCBS.BL_Deposits.BL_PDC_IssueScreen
    Dim objSeqGen As New THEMEPROCBSFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New THEMEPROCBS.BRValidation.ClsBRValidation
    '-----Added to store the PDG details----------
    Dim Amount, BankName, MemLName, TotalPDCChequeAmount, FromChequeNo, ToChequeNo, TotalChequeAmount As String
    Dim CheqDt As Date
    Dim FromChk As Int16
    Dim ToChk As Int16

    Dim strScreen As String
    'ADDED ON 26.11.12
    Dim strCrtdDt As String
    'EOA ON 26.11.12
    Dim StrOprBrID As String
    ''' <summary>
    ''' The record key used for the unauthorized queue. FnFetchFrmDB sets it to BrID|PrdID|AcctID.
    ''' FnSetToDB sets it to AcctID|ReceiptNo, for example "12345|105", and rebuilds it after a new
    ''' receipt number is generated.
    ''' </summary>
    Dim strScrMnVal As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    ''' <summary>
    ''' Loads the screen for the operation tag evOprtnTag. N issues a new receipt, M and V fetch a
    ''' record for modify or view, H loads history, U loads a pending unauthorized copy, and G loads
    ''' a draft. Each branch builds its response and returns it. The Finally block closes the
    ''' connection on every path, including early returns and exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim DSet As DataSet
        Dim dsmerge As DataSet
        Try
            DSet = New DataSet
            dsmerge = New DataSet
            ' Fills colnEntVar with the request entities and dsmerge with the form tables, parsed
            ' against _ScrXmlSchema. The N branch edits and returns dsmerge.
            objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, dsmerge, StrErrMsg, _ScrXmlSchema)
            strOPRTN = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' Must run before FuncCreateConnection below, because it sets strunqid and strconn. It
            ' also replaces dsobj with a fresh parse of the same request.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim strscreenname As String
            Dim strLoggedUser As String
            Dim strLgTme As String
            strScreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            ' Each of these reads needs the SAM_tPDC table to have at least one row. With no row,
            ' Rows(0) throws, and the exception passes to the caller after the connection closes.
            StrOprBrID = dsobj.Tables("SAM_tPDC").Rows(0).Item("BrID")
            strPrdID = dsobj.Tables("SAM_tPDC").Rows(0).Item("PrdID")
            strAcctID = dsobj.Tables("SAM_tPDC").Rows(0).Item("AcctID")
            strReceiptRefNo = dsobj.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo")
            ' For example, BrID "001", PrdID "PDC" and AcctID "12345" give "001|PDC|12345".
            strScrMnVal = StrOprBrID & "|" & strPrdID & "|" & strAcctID
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strOPRTN
                Case "N"
                    ' strxml is serialized here, before the next line stores the generated receipt
                    ' number in dsmerge. The XML sent to the data layer below therefore carries
                    ' the receipt number as it arrived. The generated number reaches only the
                    ' returned response.
                    strxml = objtheysdll.FnDSToXML(dsmerge)
                    ' Takes the next value of the "PDCIssue" sequence for the branch in strBrID,
                    ' which FnAssgnEvToStr set from the row's BrID.
                    dsmerge.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo") = FuncGenCode(strunqid, "PDCIssue", strBrID)
                    Dim StrAmtRet(2) As String
                    Dim DSet1 As New DataSet
                    BrID = dsmerge.Tables("SAM_tPDC").Rows(0).Item("BrID")

                    ' Turns escaped angle brackets back into markup, so grid XML nested inside a
                    ' field reaches the data layer as elements. For example, "&lt;ITEMDET&gt;"
                    ' becomes "<ITEMDET>".
                    strxml = Replace(strxml, "&gt;", ">")
                    strxml = Replace(strxml, "&lt;", "<")
                    ' An account check result of "0" ends the issue with message V601 and status
                    ' "0". The response is the request data plus the generated receipt number, and
                    ' nothing is inserted.
                    StrLclRet = objdal.Fn_checkValidacct(strunqid, strAcctID)
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V601", "PROCESS", objthedll.FNReadResource("V601", strLang, "MSG"), "")
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmerge, StrErrMsg)
                        Return StrRet

                    Else
                        ' DSet1 is filled only when the amount lookup returns "-1".
                        StrAmtRet = objdal.FnGetPDCAmt(strunqid, BrID, strxml)
                        If StrAmtRet(0) = "-1" Then
                            DSet1 = objthedll.FnXMLToDS(StrAmtRet(1), "")
                        End If

                        ' -------------To check the Multi_bank (Y or N)-------------------'
                        If (dsmerge.Tables("TBLCONTROL").Rows(0).Item("Multi_Bank") = "Y") Then
                            '-----Multi Bank--------------------------
                            BrID = dsmerge.Tables("SAM_tPDC").Rows(0).Item("BrID")
                            ' The multi-bank and single-bank paths run the same steps: insert
                            ' through FnInsertPDC1 in mode "N", then rebuild the Details grid from
                            ' the insert's returned rows.
                            strxml = Replace(strxml, "&gt;", ">")
                            strxml = Replace(strxml, "&lt;", "<")
                            ' "-1" means success. StrLclRet(1) then holds XML of the rows used to
                            ' rebuild the details grid. Whatever this call returns also decides
                            ' the final status further down.
                            StrLclRet = objdal.FnInsertPDC1(strunqid, BrID, strxml, strOPRTN)
                            If StrLclRet(0) = "-1" Then
                                ' The grid is rebuilt only when both the insert and FngetPdc
                                ' return "-1". The rows in the grid come from the insert result.
                                StrFetchRet = objdal.FngetPdc(strunqid, BrID)
                                If StrFetchRet(0) = "-1" Then
                                    '---------Upd the values in Details_GrdXml in TblControl--------
                                    Dim dnew As DataSet
                                    dnew = New DataSet
                                    ' Parses the insert's returned rows. Only the first table is
                                    ' used to build the grid.
                                    dnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    Dim dtMnth As New DataTable
                                    Dim dsFrmtXML As DataSet
                                    Dim dtFmtTab As DataTable
                                    dtMnth = New DataTable
                                    ' A one-row, one-column scratch table. It holds the formatted
                                    ' grid string before the string is copied into TBLCONTROL.
                                    dtMnth.Columns.Add("Details_GrdXml", System.Type.GetType("System.String"))
                                    Dim drMnth As DataRow
                                    drMnth = dtMnth.NewRow

                                    dtMnth.Rows.Add(drMnth)

                                    dtFmtTab = New DataTable
                                    dsFrmtXML = New DataSet

                                    ' A DataTable can belong to only one DataSet, so the table is
                                    ' copied before it is added to dsFrmtXML. Adding dnew's own
                                    ' table would throw.
                                    dtFmtTab = dnew.Tables(0).Copy
                                    dsFrmtXML.Tables.Add(dtFmtTab)
                                    ' The grid XML must use the ITEMDET table name and the
                                    ' NewDataSet root. FnXMLInAttrFrmt then turns it into the
                                    ' attribute-style string that is stored in Details_GrdXml.
                                    dsFrmtXML.Tables(0).TableName = "ITEMDET"
                                    dsFrmtXML.DataSetName = "NewDataSet"

                                    dtMnth.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsFrmtXML)
                                    ' Writing into dsmerge's TBLCONTROL row places the refreshed
                                    ' grid in the response XML. This needs TBLCONTROL to be
                                    ' present with at least one row.
                                    dsmerge.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = dtMnth.Rows(0).Item("Details_GrdXml")
                                End If
                            End If
                        Else
                            '-----Single Bank--------------------------
                            BrID = dsmerge.Tables("SAM_tPDC").Rows(0).Item("BrID")
                            strxml = Replace(strxml, "&gt;", ">")
                            strxml = Replace(strxml, "&lt;", "<")
                            StrLclRet = objdal.FnInsertPDC1(strunqid, BrID, strxml, strOPRTN)
                            If StrLclRet(0) = "-1" Then
                                StrFetchRet = objdal.FngetPdc(strunqid, BrID)
                                If StrFetchRet(0) = "-1" Then
                                    '---------Upd the values in Details_GrdXml in TblControl--------
                                    Dim dnew As DataSet
                                    dnew = New DataSet
                                    ' Same as the multi-bank path: the rows returned by the insert
                                    ' become the ITEMDET table of the details grid.
                                    dnew = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    Dim dtMnth As New DataTable
                                    Dim dsFrmtXML As DataSet
                                    Dim dtFmtTab As DataTable
                                    dtMnth = New DataTable
                                    dtMnth.Columns.Add("Details_GrdXml", System.Type.GetType("System.String"))
                                    Dim drMnth As DataRow
                                    drMnth = dtMnth.NewRow

                                    dtMnth.Rows.Add(drMnth)

                                    dtFmtTab = New DataTable
                                    dsFrmtXML = New DataSet

                                    ' Copied because the source table is still owned by dnew.
                                    dtFmtTab = dnew.Tables(0).Copy
                                    dsFrmtXML.Tables.Add(dtFmtTab)
                                    dsFrmtXML.Tables(0).TableName = "ITEMDET"
                                    dsFrmtXML.DataSetName = "NewDataSet"

                                    dtMnth.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(dsFrmtXML)
                                    ' The single-bank result goes into the same TBLCONTROL field,
                                    ' so the response looks the same for both bank modes.
                                    dsmerge.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = dtMnth.Rows(0).Item("Details_GrdXml")
                                End If
                            End If

                        End If

                    End If
                    ' StrLclRet here holds the insert result from whichever bank path ran. "0"
                    ' becomes message V017 with status "1". Any other value, "-1" included,
                    ' returns status "-1" with dsmerge and its rebuilt grid.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"

                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmerge, StrErrMsg)
                        Return StrLclRet
                    Else
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmerge, StrErrMsg)
                        Return StrLclRet
                    End If
                Case "M"
                    ' Starts from a fresh copy of the request data, which is the fallback response
                    ' when the modify check fails.
                    dsmerge = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' A record check result of "0" gives message V017 with status "0". The
                    ' connection is closed here, and closed again by Finally.
                    StrLclRet = objdal.FnChckVald(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCloseConnection(strunqid)
                        Return StrLclRet
                    End If
                    Dim fetchres As String
                    ' Only "-1" allows a modify. Any other value returns message V038 with status
                    ' "0".
                    fetchres = objdal.FnPDCchk_ForModify(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    If fetchres = "-1" Then
                        ' Looks in the unauthorized store under the menu id, the BrID|PrdID|AcctID
                        ' key and the operator branch. "6" adds message P009. Any other non-"0"
                        ' value means a pending copy exists and is returned. "0" loads the
                        ' committed record instead.
                        StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrRet(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmerge, StrErrMsg)
                        ElseIf StrRet(0) <> "0" Then
                            ' The first cell of the first table holds the screen XML saved with
                            ' the pending entry, so a second parse rebuilds the form exactly as it
                            ' was submitted.
                            dsun = objthedll.FnXMLToDS(StrRet(1), "")
                            dsmerge = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")
                            ' The pending copy is returned only when its first table has rows.
                            ' Otherwise, like the "6" case, the code leaves the Select and the
                            ' response is built from dsobj after the Select.
                            If dsmerge.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmerge, StrErrMsg)
                                Return StrRet
                            End If
                        Else
                            Dim email As String
                            Dim res() As String
                            Dim tbl As DataTable
                            ' Loads the bank-details grid rows for branch, account and receipt.
                            ' Failure returns message V017 with status "1" before the details grid
                            ' is tried.
                            res = objdal.Fnmoddata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                            If res(0) = "-1" Then
                                Dim new1 As DataSet
                                new1 = New DataSet
                                new1 = objthedll.FnXMLToDS(res(1), "")
                                Dim new2 As DataTable
                                Dim new3 As DataSet
                                tbl = New DataTable("TBLCONTROL")
                                tbl = New DataTable
                                ' The grid string is written both to this scratch table and to
                                ' dsobj's TBLCONTROL row. The scratch table is then added to
                                ' dsobj, and because it has no name, the DataSet gives it a
                                ' default one.
                                tbl.Columns.Add("BankDetails_GrdXml", System.Type.GetType("System.String"))
                                Dim drow As DataRow
                                drow = tbl.NewRow
                                tbl.Rows.Add(drow)
                                new2 = New DataTable
                                new3 = New DataSet
                                ' Copied because new1 owns the table and a table can belong to
                                ' only one DataSet.
                                new2 = new1.Tables(0).Copy
                                new3.Tables.Add(new2)
                                new3.Tables(0).TableName = "ITEMDET"
                                new3.DataSetName = "NewDataSet"


                                tbl.Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                                dsobj.Tables.Add(tbl)
                            Else
                                StrRet(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If
                            ' A second load fills Details_GrdXml in the same way. Both loads must
                            ' return "-1" before status "-1" is returned.
                            res = objdal.Fnmodvwdata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                            If res(0) = "-1" Then
                                Dim new1 As DataSet
                                new1 = New DataSet
                                new1 = objthedll.FnXMLToDS(res(1), "")
                                Dim new2 As DataTable
                                Dim new3 As DataSet
                                tbl = New DataTable("TBLCONTROL")
                                tbl = New DataTable
                                tbl.Columns.Add("Details_GrdXml", System.Type.GetType("System.String"))
                                Dim drow As DataRow
                                drow = tbl.NewRow
                                tbl.Rows.Add(drow)
                                new2 = New DataTable
                                new3 = New DataSet
                                new2 = new1.Tables(0).Copy
                                new3.Tables.Add(new2)
                                new3.Tables(0).TableName = "ITEMDET"
                                new3.DataSetName = "NewDataSet"
                                tbl.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                                dsobj.Tables.Add(tbl)
                            Else
                                StrRet(0) = "1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")

                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If
                            ' The success response is dsobj carrying both rebuilt grid strings.
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = -1
                            Return StrRet
                        End If
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V038", "VALIDATION", objthedll.FNReadResource("V038", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmerge, StrErrMsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' HDU_PK_ID in TBLCONTROLDEF identifies the record whose history is loaded.
                    ' The request must carry TBLCONTROLDEF with a row.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim StrHis() As String
                    StrHis = objdal.FnGetHist(strunqid, strPKID)
                    ' Any value other than "1" is treated as success. "1" gives message P019 with
                    ' status "1" and returns the request data.
                    If StrHis(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(StrHis(1), "")
                        ' The history table is renamed SAM_tPDC so the response serializer puts
                        ' its rows in the screen's main table.
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        ' TBLCONTROLDEF is copied because dsobj still owns the original.
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "U"
                    Dim undt As DataSet
                    Dim StrUnAuth() As String
                    undt = New DataSet
                    ' Loads the pending unauthorized copy by its primary key. The first cell of
                    ' the returned table holds the saved screen XML, which is parsed again into
                    ' dsun and returned with status "-1".
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    StrUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                    undt = objthedll.FnXMLToDS(StrUnAuth(1), "")
                    dsun = objthedll.FnXMLToDS(undt.Tables(0).Rows(0).Item(0), "")
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    Dim StrUnAuthXML As String
                    StrUnAuthXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = StrUnAuthXML
                    Return StrRet
                Case "V"
                    'For View
                    Dim cnt As New DataTable
                    ' View follows the same steps as modify. The differences are that it checks
                    ' FnPDCchk_ForView, skips the unauthorized store, and on a failed check
                    ' returns message P019 with status "0".
                    dsmerge = objthedll.FnXMLToDS(strscreenxml, "")
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objdal.FnChckVald(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        objDATxn.FuncCloseConnection(strunqid)
                        Return StrLclRet
                    End If
                    Dim fetchres As String
                    fetchres = objdal.FnPDCchk_ForView(strunqid, StrOprBrID, strPrdID, strAcctID, strReceiptRefNo)
                    If fetchres = "-1" Then
                        Dim StrLclRet1() As String
                        ' Fills BankDetails_GrdXml. Failure returns message V017 with status "1".
                        StrLclRet1 = objdal.Fnfetchdata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                        If StrLclRet1(0) = "-1" Then
                            Dim new1 As DataSet
                            new1 = New DataSet
                            new1 = objthedll.FnXMLToDS(StrLclRet1(1), "")
                            Dim tbl As DataTable
                            Dim new2 As DataTable
                            Dim new3 As DataSet
                            tbl = New DataTable("TBLCONTROL")
                            tbl = New DataTable
                            tbl.Columns.Add("BankDetails_GrdXml", System.Type.GetType("System.String"))
                            Dim drow As DataRow
                            drow = tbl.NewRow
                            tbl.Rows.Add(drow)
                            new2 = New DataTable
                            new3 = New DataSet
                            new2 = new1.Tables(0).Copy
                            new3.Tables.Add(new2)
                            new3.Tables(0).TableName = "ITEMDET"
                            new3.DataSetName = "NewDataSet"
                            tbl.Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("BankDetails_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                            dsobj.Tables.Add(tbl)
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If
                        ' Fills Details_GrdXml in the same way.
                        StrLclRet1 = objdal.Fnfetchvwdata(strunqid, strBrID, strAcctID, strReceiptRefNo)
                        If StrLclRet1(0) = "-1" Then
                            Dim new1 As DataSet
                            new1 = New DataSet
                            new1 = objthedll.FnXMLToDS(StrLclRet1(1), "")
                            Dim tbl As DataTable
                            Dim new2 As DataTable
                            Dim new3 As DataSet
                            tbl = New DataTable("TBLCONTROL")
                            tbl = New DataTable
                            tbl.Columns.Add("Details_GrdXml", System.Type.GetType("System.String"))
                            Dim drow As DataRow
                            drow = tbl.NewRow
                            tbl.Rows.Add(drow)
                            new2 = New DataTable
                            new3 = New DataSet
                            new2 = new1.Tables(0).Copy
                            new3.Tables.Add(new2)
                            new3.Tables(0).TableName = "ITEMDET"
                            new3.DataSetName = "NewDataSet"
                            tbl.Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("Details_GrdXml") = objthedll.FnXMLInAttrFrmt(new3)
                            dsobj.Tables.Add(tbl)
                        Else
                            StrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If

                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsmerge, StrErrMsg)
                        StrRet(0) = "0"
                        Return StrRet
                    End If
                    ' Reached only after both grids load. The response is dsobj carrying both grid
                    ' strings.
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet
                Case "H"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    Dim StrHis() As String
                    StrHis = objdal.FnGetHist(strunqid, strPKID)
                    If StrHis(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(StrHis(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                Case "G" ' ---------if draft
                    Dim ds As New DataSet
                    ' This value is written to dsobj. The response built below comes from the
                    ' draft DataSet.
                    dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D|Y # P|Y"
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim StrDraftRet() As String
                    ' The draft store keeps the screen XML in the first cell of its first table,
                    ' so it is parsed twice to rebuild the form.
                    StrDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(StrDraftRet(1), "")
                    ds = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' Stamps the current primary key onto the loaded draft, so the returned form
                    ' carries the key it was fetched by.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet
            End Select
            ' Reached only when a branch does not return. StrRet(0) keeps whatever value was last
            ' assigned to it.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            ' Runs after StrRet(1) has been built, so the task name is not in the returned XML.
            ' The change stays in colnEntVar on this instance.
            objTHEMEPROCBSGEN.FnChngEntColValues(colnEntVar, "evTaskName", "ChkLstBoxLoad")
            Return StrRet

        Catch ex As Exception
            ' Rethrows with the original stack trace. Finally still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)

        End Try

    End Function
    ''' <summary>
    ''' Saves the screen according to strmode. NC and GC issue and commit a new record, MC commits a
    ''' modify, A approves and R rejects. Every branch that begins a transaction uses
    ''' RepeatableRead, and Finally rolls back whenever TxnFlag is still True.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strmrgerMode As String
        Dim DSet As New DataSet
        Dim StrNewRecID, StrMledState As String
        Try
            strmrgerMode = "N"
            Dim ValuetoDS As String = "Y"
            Dim dsTmphold As New DataSet
            Dim StrError(2) As String
            Dim StrLclTmp(2) As String
            Dim strErr As String = "-1"
            ' Preset to "-1". A mode outside the listed cases returns this value.
            StrRet(0) = "-1"
            '--To Retrive Unique id & Screen name also assign the DS values to String
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim strscreenname As String
            Dim strLoggedUser As String
            Dim strLgTme As String
            strScreen = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evScrId")
            strCrtdBy = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strCrtdDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evLogDt")
            strMnuID = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strLang = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrID = dsobj.Tables("SAM_tPDC").Rows(0).Item("BrID")
            strPrdID = dsobj.Tables("SAM_tPDC").Rows(0).Item("PrdID")
            strAcctID = dsobj.Tables("SAM_tPDC").Rows(0).Item("AcctID")
            Dim D As Integer
            Dim tmperror As String
            ' The receipt number is converted to Integer, so an empty or non-numeric value throws
            ' here. For example, "105" becomes 105, and strScrMnVal becomes "12345|105".
            D = dsobj.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo")
            strScrMnVal = strAcctID + "|" + CStr(D)
            Dim DsCount As Integer
            Dim BrandingID As String

            Dim Dr As Integer
            Dim EntDc As Integer
            Dim RefCur As Integer

            Select Case strmode

                Case "NC", "GC"
                    ' "0" sets Approve to Y and sendtoedit to N, and the unauthorized insert below
                    ' is skipped. Any other result sets sendtoedit to Y and queues an unauthorized
                    ' copy after the update.
                    StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                    If StrRet(0) = "0" Then
                        ds = objthedll.FnXMLToDS(strscreenxml, "")
                        ' Each FnAssignToDS call adds a new column. The screen XML must not
                        ' already contain these column names, or the add throws.
                        FnAssignToDS(ds, "Approve", "Y")
                        FnAssignToDS(ds, "Reject", "N")
                        FnAssignToDS(ds, "sendtoedit", "N")
                        ' The audit date and user come from the request entities evDateTime and
                        ' evUsrId.
                        FnAssignToDS(ds, "CrtdDt", strDtTime)
                        FnAssignToDS(ds, "CrtdBy", strUsrID)
                        FnAssignToDS(ds, "LstModDt", strDtTime)
                        FnAssignToDS(ds, "LstModBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdBy", strUsrID)
                        ' Everything from here to the commit or rollback belongs to one
                        ' RepeatableRead transaction.
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        strxml = objthedll.FnDSToXML(ds)
                    Else
                        ds = objthedll.FnXMLToDS(strscreenxml, "")
                        FnAssignToDS(ds, "Approve", "N")
                        FnAssignToDS(ds, "Reject", "N")
                        FnAssignToDS(ds, "sendtoedit", "Y")
                        FnAssignToDS(ds, "CrtdDt", strDtTime)
                        FnAssignToDS(ds, "CrtdBy", strUsrID)
                        FnAssignToDS(ds, "LstModDt", strDtTime)
                        FnAssignToDS(ds, "LstModBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdBy", strUsrID)
                        FnAssignToDS(ds, "LstApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdDt", strDtTime)
                        FnAssignToDS(ds, "ApprvdBy", strUsrID)
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        strxml = objthedll.FnDSToXML(ds)
                    End If
                    DsCount = 0
                    BrandingID = "Y"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    D = ds.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo")
                    ' Hands the current number to the sequence. If the sequence reports Changed
                    ' other than "0", its Value replaces the number. For example, 105 may come
                    ' back as 106.
                    D = FuncGenCodeChk(strunqid, D, "PDCIssue", strBrID)
                    ds.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo") = D
                    ' The final number is written to both DataSets, and strscreenxml is rebuilt,
                    ' so the saved record and the queued unauthorized copy agree.
                    dsobj.Tables("SAM_tPDC").Rows(0).Item("PDCReceiptRefNo") = D
                    strscreenxml = objthedll.FnDSToXML(dsobj)
                    strScrMnVal = strAcctID + "|" + CStr(D)
                    strxml = objtheysdll.FnDSToXML(ds)
                    strxml = Replace(strxml, "&gt;", ">")
                    strxml = Replace(strxml, "&lt;", "<")
                    TxnFlag = True
                    ' TxnFlag is set just before the update, so an exception from it leads to a
                    ' rollback in Finally.
                    StrLclRet = objdal.FnUpdate(strunqid, strxml)
                    ' "0" from FnUpdate rolls back and returns message V007. The message is filled
                    ' with the ChequeDt caption and a six-month text as its two parameters, and
                    ' status "0" is returned with the request data.
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        ' FnAssgnMsgParam fills the resource text for V007 with the pipe-separated
                        ' parameters.
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Queues the record under the menu and the AcctID|ReceiptNo key when approval
                    ' is required.
                    If StrRet(0) <> "0" Then objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMnVal, StrOprBrID, "", strUsrID, strDtTime, strscreenxml)
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                    ' On success, element 0 keeps FnUpdate's return value, and the response
                    ' carries the saved data with the final receipt number.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrLclRet

                Case "MC"
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strxml = objthedll.FnDSToXML(ds)
                    strxml = Replace(strxml, "&gt;", ">")
                    strxml = Replace(strxml, "&lt;", "<")
                    strBrID = ds.Tables("SAM_tPDC").Rows(0).Item("BrID")
                    ' Updates the PDC record in mode MC. Only when that returns "-1" is the
                    ' unauthorized copy refreshed, using the screen id, the AcctID|ReceiptNo key,
                    ' the operator branch and the request's creator and date.
                    StrLclRet = objdal.FnupdatePDC(strunqid, strBrID, strxml, strmode)
                    If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnUpdateUnAuth(strunqid, strScreen, strScrMnVal, StrOprBrID, "", strscreenxml, strCrtdBy, strCrtdDt)
                    ' Commits, with message P001, only when both steps return "-1". Otherwise
                    ' message E001 with status "0" is returned.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrRet
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                    StrRet(0) = "0"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrRet
                Case "A"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim StrLclApp() As String
                    strBrID = ds.Tables("SAM_tPDC").Rows(0).Item("BrID")
                    FnAssignToDS(ds, "Approve", "Y")
                    FnAssignToDS(ds, "Reject", "N")
                    FnAssignToDS(ds, "SendToEdit", "N")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CrtdBy", strUsrID)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strxml = objthedll.FnDSToXML(ds)
                    strxml = Replace(strxml, "&gt;", ">")
                    strxml = Replace(strxml, "&lt;", "<")
                    ' The approve result chooses the outcome. "1" writes the record. "2" to "5"
                    ' map to messages P014, P007, V040 and P008 with status "0".
                    StrLclApp = objuna.FnApprove(strunqid, strMnuID, strScrMnVal, strBrID, strUsrID, strDtTime)
                    If StrLclApp(0) = "1" Then
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim StrLclDTS As String
                        StrLclDTS = objthedll.FnDSToXML(ds)
                        ' Writes the approved record, then removes its unauthorized entry. The
                        ' commit needs both to return "-1". Otherwise the transaction is rolled
                        ' back.
                        StrLclRet = objdal.FnInsertPDC1(strunqid, strBrID, strxml, strmode)
                        Dim StrLclDel() As String
                        StrLclDel = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMnVal, stropbrid)
                        If StrLclRet(0) = "-1" And StrLclDel(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                        ' The message is P003 when the insert succeeded and E014 when it did not.
                        If StrLclRet(0) = "-1" Then
                            tmperror = "P003"
                        Else
                            tmperror = "E014"
                        End If
                    ElseIf StrLclApp(0) = "2" Then
                        tmperror = "P014"
                        StrLclRet(0) = "0"
                    ElseIf StrLclApp(0) = "3" Then
                        tmperror = "P007"
                        StrLclRet(0) = "0"
                    ElseIf StrLclApp(0) = "4" Then
                        tmperror = "V040"
                        StrLclRet(0) = "0"
                    ElseIf StrLclApp(0) = "5" Then
                        tmperror = "P008"
                        StrLclRet(0) = "0"
                    End If
                    ' Element 0 decides between a PROCESS message with status "-1" and an ERROR
                    ' message with status "0".
                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, tmperror, "PROCESS", objthedll.FNReadResource(tmperror, strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, tmperror, "ERROR", objthedll.FNReadResource(tmperror, strLang, "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                Case "R"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    strBrID = ds.Tables("SAM_tPDC").Rows(0).Item("BrID")
                    FnAssignToDS(ds, "Approve", "N")
                    FnAssignToDS(ds, "Reject", "Y")
                    FnAssignToDS(ds, "SendToEdit", "N")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CrtdBy", strUsrID)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strxml = objthedll.FnDSToXML(ds)
                    strxml = Replace(strxml, "&gt;", ">")
                    strxml = Replace(strxml, "&lt;", "<")
                    ' Records the rejection in mode R. Only after that succeeds is the
                    ' unauthorized entry marked rejected.
                    StrLclRet = objdal.FnInsertPDC1(strunqid, strBrID, strxml, strmode)
                    If StrLclRet(0) = "-1" Then StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMnVal, StrOprBrID)
                    ' Commits, with message P004, when both calls return "-1". Otherwise message
                    ' E001 with status "0" is returned.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrRet
                    End If
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                    StrRet(0) = "0"
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrRet
                Case Else
                    ' ds is not reloaded in this branch, so it holds the DataSet last stored in
                    ' the field.
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Return StrRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back any transaction a branch left open, then always closes the connection.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record only when the operation tag is "D". Any other tag only rebuilds the
    ''' response from the request.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False) As Object
        Dim StrDelRet(2) As String
        Dim drow As DataRow
        Dim strastcode As String
        Dim strprimrykey As String
        Dim strprimrykey1, strTblPriKey, strTblPriKey1 As String
        Dim lngRowAffected As Long
        Dim strTblPriKeys, strTblPriKey1s As String
        Dim straction As String
        Dim blnhaschild As Boolean = False
        Dim res As Hashtable
        Try
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)

            ' The first table of the request must have an AssetCode column and a row, or this read
            ' throws before any connection is opened.
            strastcode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

            If strmode = "D" Then
                ' Both the connection and the transaction are opened only in delete mode.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                Dim strDelXml As String = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim strReturns As String
                strReturns = "Y"

                ' Deletes by screen id and the BrID|PrdID|AcctID key. A result other than "-1"
                ' skips the commit, and Finally then rolls back because TxnFlag is still True.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strReturns, blnhaschild)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False

                    End If
                End If
            End If

            ' Runs on every path. StrLclRet is a field, so outside delete mode element 0 holds
            ' whatever an earlier call left.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrDelRet(1) = StrLclRet(1)
            StrDelRet(0) = StrLclRet(0)
            Return StrDelRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ' Write the Field value to the respective field in a DS
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds a new string column to the first table and sets its value in the first row. The
        ' table needs at least one row, and adding a column name that already exists throws.
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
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
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request twice: once into DS, using the schema and filling colnEntVar, and once to
    ''' get the entity table DS1. It then loads the ids, mode, language and time fields that every
    ''' later step depends on. DS is ByRef and replaced with the parsed DataSet, so the caller's
    ''' variable (dsobj or ds) ends up holding the request data.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim DS1 As DataSet
        Dim strevstruniqyid As String

        Try
            DS = New DataSet
            DS1 = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, DS1, DS, StrErrMsg)
            ' Each of these entity columns must exist in the first table of DS1, or the read
            ' throws.
            strScrID = DS1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = DS1.Tables(0).Rows(0).Item("evUsrId")
            strmode = DS1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = DS1.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = DS1.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = DS1.Tables(0).Rows(0).Item("evDateTime")
            strLang = DS1.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' The first form table becomes strTblName. The branch, product and account below are
            ' read from it.
            strTblName = DS.Tables(0).TableName
            ' For example, user "U1", screen "S9" and date-time text "T" give the key "U1S9T".
            strunqid = strUsrID & strScrID & strDtTime
            'To create the connection string
            strconn = objconfig.GetCnStr
            strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTblName).Rows(0).Item("AcctID")
            strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
            strPrdID = DS.Tables(strTblName).Rows(0).Item("PrdID")
            strAcctID = DS.Tables(strTblName).Rows(0).Item("AcctID")
            strscreenxml = objthedll.FnDSToXML(DS)
            ' Requires TBLCONTROLDEF with an HDU_PK_ID column in its first row.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = DS1.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gets the next value of the named sequence for a branch. The result XML is parsed, and Value
    ''' is read from its first row. With no table or no row, the function reaches its end and
    ''' returns Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim dsGen As New Data.DataSet
            Dim dsxmlGen As New Data.DataSet
            Dim strVal As String
            dsGen = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If dsGen.Tables.Count > 0 Then
                If dsGen.Tables(0).Rows.Count > 0 Then
                    strVal = dsGen.Tables(0).Rows(0).Item("Value")
                    Return strVal
                End If
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for a purpose as XML. It uses the strunqid field, so the id comes from
    ''' the last FnAssgnEvToStr on this instance, and on a fresh instance it is Nothing.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjTHEMEPROCBS.FuncInitComp()
            ds = ObjTHEMEPROCBS.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Hands the current value to the sequence. When Changed is not "0", the sequence's Value is
    ''' returned. Otherwise the value passed in is returned unchanged, so duplicate numbers are
    ''' replaced and unique ones are kept.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Try
            Dim dsGen As New Data.DataSet
            Dim dsxmlGen As New Data.DataSet
            Dim strVal As String
            dsxmlGen = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dsxmlGen.Tables(0).Rows(0).Item("Changed") <> "0" Then

                strVal = dsxmlGen.Tables(0).Rows(0).Item("Value")

            Else
                strVal = strCurVal
            End If
            Return strVal
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds the screen's first state without opening a connection. It sets BrID from evBrId,
    ''' PrdID from evPrdID and the receipt date from evBusnsDt, and sets cheque status PENDING and
    ''' MICR type PDC. Status "-1" is always returned.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim DSet As New DataSet
            Dim strBusnsDt As String
            ' This local array hides the StrRet field, so the initial response never reuses an
            ' earlier status.
            Dim StrRet(2) As String
            DSet.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DSet, StrErrMsg, _ScrXmlSchema)
            strBusnsDt = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ' DataSet table lookups ignore case when only one table matches, so "Sam_tPDC" and
            ' "sam_tpdc" both find SAM_tPDC.
            DSet.Tables("Sam_tPDC").Rows(0).Item("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            DSet.Tables("sam_tpdc").Rows(0).Item("PrdID") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evPrdID")
            DSet.Tables("sam_tpdc").Rows(0).Item("PDCReceiptDt") = objTHEMEPROCBSGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            DSet.Tables("sam_tpdc").Rows(0).Item("ChequeStatus") = "PENDING"
            ' Needs a SAM_tMICRTEST table with one row in the request.
            DSet.Tables("SAM_tMICRTEST").Rows(0).Item("MICR_TYPE") = "PDC"
            'Create the XML message file in the given format and Set the XML message string
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DSet, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Handles UI events by looking up the drawee bank and branch for the MICR number through the
    ''' loans PDC data layer. It writes them into the form only for a TextChanged event on
    ''' TXTMICRNO. Status "-1" is always returned, with the possibly updated form.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False) As Object
        Try

            Dim StrUIRet(2) As String
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            ' Parses the request again into ds, replacing the DataSet filled above, and sets
            ' strunqid and strconn for the connection.
            FnAssgnEvToStr(xmlstr, colnEntVar, ds)

            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim GridCtrlName As String
            Dim DetailsPull As Boolean
            Dim Value As String
            Dim OurBankName As String
            If (ctrlname = "TTNAmount" And Eventname = "TextChanged") Then

            End If
            Dim objPDC As New THEMEPROCBS.DAL_Loans.DAL_PDCScreen
            Dim dtmsg As New DataSet
            Dim dtTap As New DataTable
            Dim dsnew As New DataSet
            Dim dshold As New DataSet
            Dim strres() As String
            Dim micr As String
            ' The MICR number is looked up for the request's branch.
            micr = ds.Tables("SAM_tMICRTEST").Rows(0).Item("MICRNO")
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strxml = objtheysdll.FnDSToXML(ds)
            strres = objPDC.FnGetMICRDetails(strunqid, micr, strBrID)
            dtTap = ds.Tables("TBLCONTROL").Copy()
            dsnew.Tables.Add(dtTap)
            Dim grdXML As String
            ' If the typed MICR field is empty and the bank-details grid has rows, the first grid
            ' row's MICRNO is looked up instead.
            grdXML = dsnew.Tables(0).Rows(0).Item("BankDetails_GrdXml")
            If grdXML <> "" Then
                dshold = objtheysdll.FnXMLToDS(grdXML, "")
            End If
            ' dshold has tables only when the grid string was not empty, so an empty field with an
            ' empty grid keeps the first, empty lookup.
            If micr = "" AndAlso dshold.Tables.Count > 0 Then
                micr = dshold.Tables(0).Rows(0).Item("MICRNO")
                strres = objPDC.FnGetMICRDetails(strunqid, micr, strBrID)
            End If
            dtmsg = objtheysdll.FnXMLToDS(strres(1), "")
            If ctrlname = "TXTMICRNO" And Eventname = "TextChanged" Then
                ' A lookup result of "-1" fills BankName and DraweeBranch from the first row of
                ' the result's Table. Any other result sets both to "" to clear them.
                ds.Tables("SAM_tPDC").Rows(0).Item("BankName") = If(strres(0) = "-1", dtmsg.Tables("Table").Rows(0).Item("DraweeBankName"), "")
                ds.Tables("SAM_tPDC").Rows(0).Item("DraweeBranch") = If(strres(0) = "-1", dtmsg.Tables("Table").Rows(0).Item("BranchName"), "")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' FnSetToDB reads this caption XML to name the ChequeDt field in message V007, and
    ''' FnFetchFrmDB passes it to the business layer.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

End Class
End Namespace
