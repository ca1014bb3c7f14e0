' Handles the server side of a deposit account creation screen. Each public entry point parses an
' XML message from the client into the shared dsOM data set and ColnEntVar entity collection, and
' opens a connection keyed by user, menu and timestamp. It then calls data-access, parameter and
' validation objects and returns the reworked data as XML inside a string array whose first
' element is a status code. Class-level fields such as strOPRTN, strgroupID and strIntRate persist
' between calls, so later calls depend on what earlier ones set. FnTaskGroup adds rows to
' TBLOMTASK that carry per-control flags for enable, visible, read-only, row-hide, clear and focus
' back in the message.
Imports TTDataAccess.FRW
Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBSFRW.FRW.CBS_Config
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports System.Data.SqlClient
Imports THEMEPROCBS
Imports THEMEPROCBS.DAL_THEMEPROCBS
Imports THEMEPROCBS.THEMEPROCBSGEN
Imports THEMEPROCBS.DEPOSITS_DAL
Imports OM_REPORTS

Namespace DEPOSITS_OM
    Partial Public Class OM_DepAcctCreation

#Region "Decalrations Part"
        '' '' XMlSchema 

        ''DataSet 

        ''Collections

        ''Local Variables

        ''Screen variables

        ''FnAddValues Variables

        ''OnLoad Variables
        ''Class Level Variable Declaration


#End Region


#Region "OnLoad Function"
        ''' <summary>
        ''' This Function Initiates OnLoad Events
        ''' </summary>
        ''' <param name="XMLStr">XmlString contains the values from client side</param>
        ''' <param name="blnAllowOverride">Allow override flag</param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = ("false")) As String()
            ' Prefills a fresh screen from the session values in the message: branch, currency and
            ' business date, the product for the menu and the group for the screen.
            ' Group-dependent control tasks are then added, and the filled message is returned.
            Try
                Dim strResult(2) As String
                Dim strTaskArgs() As String
                Dim strDecArgs() As String
                Dim dsFnDt As DataSet
                Dim dsDepFD As New DataSet

                strTaskArgs = New String(2) {}
                strDecArgs = New String(2) {}


                ' dsOM is rebuilt from the message on each call, so every Rows(0) write below
                ' requires the message to carry a row in DEP_tDepAcctMst, DEP_tApplntNomneeDetl,
                ' DEP_tAcctGuardLnk, DEP_tNominGuardnLnk and TBLCONTROL, or the indexing throws.
                dsOM = New DataSet
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                ' The session branch becomes the default for the deposit, account, nominee,
                ' guardian and operating branch fields, and the branch currency becomes the
                ' account currency.
                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsOM.Tables("DEP_tApplntNomneeDetl").Rows(0).Item("Nomin_BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
                dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsOM.Tables("DEP_tAcctGuardLnk").Rows(0).Item("GuardBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsOM.Tables("DEP_tNominGuardnLnk").Rows(0).Item("GuardBr_ID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsOM.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScreenID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                ' The same key opens the connection, is passed to every data-access call and
                ' closes the connection in Finally, so it must be built before any of them.
                strUnqID = strUsrID + strMnuID + strDatetime
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' The deposit date defaults to the business date only when the tag is neither M
                ' nor U, so those operations keep the date that came in the message.
                If strOPRTN <> "M" And strOPRTN <> "U" Then
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                End If


                ' Element 1 of the lookup is XML whose first row holds PrdID; element 0 is not
                ' checked, so a result without rows throws on Rows(0).
                strTaskArgs = objDAL.FnGetPrdID(strUnqID, strMnuID)
                dsFnDt = objTTDepr.FnXMLToDS(strTaskArgs(1), "")
                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") = dsFnDt.Tables(0).Rows(0).Item("PrdID")
                strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
                dsgroup = New DataSet

                strgroup = objDAL.FnGetGroupID(strUnqID, strScreenID)
                ' strgroupID is a class field: when the lookup does not return "-1" it keeps its
                ' earlier value, and every group test below uses that value.
                If strgroup(0) = "-1" Then
                    dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                    strgroupID = dsgroup.Tables(0).Rows(0).Item("GroupID")
                End If
                ' The special account type task follows the group just looked up.
                If strgroupID = "SB" Or strgroupID = "FD" Or strgroupID = "NOSB" Then
                    FnTaskGroup(dsOM, "CBOSplAcctType", "n"c, "y"c, "n"c, "y"c, "y"c, Nothing, True)

                End If

                ' For FD and RD groups outside M and U, the effective date also defaults to the
                ' business date.
                If strOPRTN <> "M" And strOPRTN <> "U" Then
                    If strgroupID = "FD" Or strgroupID = "RD" Then
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    End If
                End If

                If strgroupID = "FD" Then
                    strDecArgs = objDAL.FnChkDecimalReq(strUnqID, strprid)
                    If strDecArgs(0) = "-1" Then
                        dsDepFD = objTTDepr.FnXMLToDS(strDecArgs(1), "")
                    Else
                        dsDepFD = objTTDepr.FnXMLToDS(strDecArgs(1), "")
                    End If
                End If

                ' Appends a task row for the deposit date text with enable n, visible y, read-only
                ' n, row-hide n and clear n.
                FnTaskGroup(dsOM, "TTDDepDt_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                ' Element 0 is "-1" on normal completion, element 1 carries dsOM and the entity
                ' collection as XML, and element 2 stays empty.
                strResult(0) = "-1"
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strResult
            Catch
                Throw

            Finally
                ' Runs on both normal return and rethrow, closing the connection under whatever
                ' key strUnqID holds.
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

#Region "List Function"

        ''' <summary>
        ''' Returns list data for a purpose as XML. The message is parsed only for user, menu,
        ''' screen and timestamp to build the connection key; the list comes from
        ''' objDALBSy.FnRtnListItem.
        ''' </summary>
        Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String

            Try
                dsOM = New DataSet
                Dim objCol As New Collection
                Dim dsIntRate As New DataSet
                Dim arrTaskCol As New Collection

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strScreenID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strUnqID = strUsrID + strMnuID + strDatetime
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)

                ' Only SplRt and pchrge take a parameter: the product ID for the menu, passed as
                ' @P_PrdID. Names and values are paired by position across the two collections, so
                ' they must be added in the same order; other purposes pass both empty.
                If purpose = "SplRt" Or purpose = "pchrge" Then
                    Dim strVal As String
                    Dim strTaskArgs() As String = objDAL.FnGetPrdID(strUnqID, strMnuID)
                    dsIntRate = objTTDepr.FnXMLToDS(strTaskArgs(1), "")
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") = dsIntRate.Tables(0).Rows(0).Item("PrdID")
                    strVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
                    arrTaskCol.Add("@P_PrdID")
                    objCol.Add(strVal)
                End If
                objDALBSy.FuncInitComp()
                ' dsOM is replaced by the list result, so the returned XML holds only the list
                ' tables and none of the incoming message.
                dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, objCol, arrTaskCol)
                Return objTTDepr.FnDSToXML(dsOM)

            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

#End Region


        ''' <summary>
        ''' Writes one set of display flags for control CtlID into TBLOMTASK. With IsNewDataRow True
        ''' a new row is appended and filled; with False the last existing row is overwritten.
        ''' Example: with 2 rows rowOffset starts at 1, becomes 2, and the new row at index 2 is
        ''' filled; with False on an empty table rowOffset is -1 and the write throws.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim rowOffset As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    rowOffset = rowOffset + 1
                    ' After the increment rowOffset equals the row count, so this test holds
                    ' whenever IsNewDataRow is True and a row is always added.
                    If (dsTask.Tables("TBLOMTASK").Rows.Count <= rowOffset) Then
                        Dim drOMTask As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(drOMTask)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("CTLID") = CtlID
                ' An omitted Char argument is Chr(0), which equals Nothing here, so each omitted
                ' flag is written as an empty string and never keeps an older value in an
                ' overwritten row.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("VISIBLE") = ""
                End If

                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("CLEARCTL") = ""
                End If
                ' String comparison treats Nothing as an empty string, so an omitted and an empty
                ' FocusToCtlID both write "".
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(rowOffset).Item("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try


        End Function

#Region "fnView"

        ''' <summary>
        ''' Validates keys and builds screen data for the current operation. The Select reads
        ''' strOPRTN as it stands when the call starts, because this method reads the tag only
        ''' inside the N branch, so an earlier call must have set it. A tag matching no case returns
        ''' the three-element array with every element Nothing.
        ''' </summary>
        Public Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Try
                Dim strResult As String() = New String(2) {}

                ' Loads the incoming message into the shared dsOM and ColnEntVar before dispatch;
                ' the N branch parses it again.
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                'selecting operation tag
                Select Case strOPRTN

                    'For New
                    Case "N"
                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = _XMLSchema
                        ' A first key check for a new record: any status other than "-1" is turned
                        ' into "0" and returned with whatever element 1 the check produced.
                        strResult = objBL.FnKeyvaldtn1(strUnqID, XMLStr)

                        If strResult(0) <> "-1" Then
                            strResult(0) = "0"
                        Else
                            Dim strDescFldArgs() As String = New String(2) {}
                            Dim strResargs() As String = New String(2) {}
                            Dim dsBrNm As New DataSet
                            Dim dsDDC As New DataSet

                            'For Retrieving values from XMl message and table.
                            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                            Dim strBrId As String = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
                            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
                            CBOINTTYPE = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("CBOINTTYPE")
                            ' The strUnqID parameter is overwritten with a key rebuilt from the
                            ' message, and a connection is opened under that key.
                            strUnqID = strUsrID + strMnuID + strDatetime
                            strConn = objBConfg.GetCnStr
                            objTxn.FuncCreateConnection(strUnqID, strConn)
                            '' For validation function
                            objBL.ScrXmlCaption = _XMLSchema
                            objBL.ScrXmlSchema = XMLSchema
                            ' Full key validation. Only a "-1" result continues; any other result
                            ' is returned as FnKeyvaldtn produced it.
                            strResult = objBL.FnKeyvaldtn(strUnqID, XMLStr)



                            'This is done for all the Group ID
                            If strResult(0) = "-1" Then


                                ' dsOM is reloaded from the validated XML in element 1, so all
                                ' later reads see the validated values instead of the raw message.
                                objXMLMsg.FuncGetXMLString(strResult(1), ColnEntVar, dsOM, StrErrMsg, "")
                                'For Group ID
                                dsgroup = New DataSet
                                strgroup = objDAL.FnGetGroupID(strUnqID, strScrID)
                                If strgroup(0) = "-1" Then
                                    dsgroup = objTTDepr.FnXMLToDS(strgroup(1), "")
                                    strgroupID = dsgroup.Tables(0).Rows(0).Item("GroupID")
                                End If

                                FntaskgroupPB(dsOM)


                                ' HdnSettlemt is N for the SB group and Y for FD and RD. The NOSB
                                ' group keeps the value from the message.
                                If strgroupID <> "NOSB" Then
                                    If strgroupID = "SB" Then
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("HdnSettlemt") = "N"

                                    Else
                                        ' Every group other than SB and NOSB reaches this branch,
                                        ' not only FD and RD.
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("HdnSettlemt") = "Y"

                                    End If
                                End If

                                Dim dsValMaturity As DataSet
                                ' The maturity flag is copied only for RD products. Return codes
                                ' "-1" and 0 take the same path, and any other code leaves MatReq
                                ' as it arrived.
                                strDescFldArgs = objDAL.FnChkMaturityReq(strUnqID, strprid)
                                If strDescFldArgs(0) = "-1" And strgroupID = "RD" Then
                                    dsValMaturity = objTTDepr.FnXMLToDS(strDescFldArgs(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("MatReq") = dsValMaturity.Tables(0).Rows(0).Item("IsMaturityReq")

                                ElseIf strDescFldArgs(0) = 0 And strgroupID = "RD" Then
                                    dsValMaturity = objTTDepr.FnXMLToDS(strDescFldArgs(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("MatReq") = dsValMaturity.Tables(0).Rows(0).Item("IsMaturityReq")
                                End If


                                ' The DDC flag is copied for every group on code "-1" or 0,
                                ' reusing strDescFldArgs after the maturity check.
                                strDescFldArgs = objDAL.FnGetDDCNo(strUnqID, strprid)
                                If strDescFldArgs(0) = "-1" Then
                                    dsDDC = objTTDepr.FnXMLToDS(strDescFldArgs(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IsDDCNo") = dsDDC.Tables(0).Rows(0).Item("IsDDCReq")
                                ElseIf strDescFldArgs(0) = 0 Then
                                    dsDDC = objTTDepr.FnXMLToDS(strDescFldArgs(1), "")
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("IsDDCNo") = dsDDC.Tables(0).Rows(0).Item("IsDDCReq")
                                End If
                                'calling fngetprdintparam to get profit rate frequency*******
                                Dim dsRFParams As DataSet
                                Dim strRFParams As String
                                ' Interest parameters for the product and chosen interest type are
                                ' stored in TBLCONTROL.param as element-format XML; element 0 of
                                ' the result is not checked before element 1 is parsed.
                                strAccparam = objparam.FnGetPrdIntParam(strUnqID, strprid, "", CBOINTTYPE)
                                dsRFParams = objTTDepr.FnXMLToDS(strAccparam(1), "")
                                strRFParams = objTTDepr.FnXMLInEltFrmt(dsRFParams)
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("param") = strRFParams
                                '' Calling FnGetprdCharges
                                Dim dsCharge As New DataSet
                                Dim i As Integer

                                ' On "-1", the first column of each charge row is appended to
                                ' ChargeID with pipes between values and none after the last.
                                ' Example: rows A, B, C append "A|B|C"; a single row A appends
                                ' "A". The text is added to whatever row 0 of Dep_tAcctCharges
                                ' already held.
                                strDescFldArgs = objDAL.FnSelcharges(strUnqID, strprid)
                                If strDescFldArgs(0) = "-1" Then
                                    dsCharge = objTTDepr.FnXMLToDS(strDescFldArgs(1), "")

                                    For i = 0 To dsCharge.Tables(0).Rows.Count - 1
                                        If dsCharge.Tables(0).Rows.Count - 1 = i Or dsCharge.Tables(0).Rows.Count = 1 Then


                                            dsOM.Tables("Dep_tAcctCharges").Rows(0).Item("ChargeID") += dsCharge.Tables(0).Rows(i).Item(0)
                                        Else

                                            dsOM.Tables("Dep_tAcctCharges").Rows(0).Item("ChargeID") += dsCharge.Tables(0).Rows(i).Item(0) + "|"
                                        End If
                                    Next
                                End If

                                ' Rate arguments depend on the group. SB and NOSB pass the deposit
                                ' date with zero period and amount. FD passes effective date,
                                ' months, days and amount. RD passes effective date and months
                                ' with zero days and amount. Any other group leaves strIntRate
                                ' with its value from an earlier call.
                                If strgroupID = "SB" Or strgroupID = "NOSB" Then

                                    ' "Dep_tDepAcctMst" finds the DEP_tDepAcctMst table because
                                    ' DataSet table lookup ignores case when only one table has
                                    ' that name.
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt")), "0", "0", "0", "0", (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID")))

                                ElseIf strgroupID = "FD" Then

                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt")), "0", (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID")))

                                ElseIf strgroupID = "RD" Then
                                    strIntRate = objparam.FnGetROI(strUnqID, strprid, (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt")), "0", (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth")), "0", "0", (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc")), (dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID")))

                                End If
                                ' ROI takes the attribute-format XML of the rate result only when
                                ' element 0 is -1 and the parsed data set has tables; every other
                                ' outcome stores "0.00".
                                If strIntRate(0) = -1 Then
                                    dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1), "")
                                    HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                    If dsIntRate.Tables.Count > 0 Then
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                                    Else
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                Else
                                    dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                End If

                                ' The account ID is generated from product and branch before the
                                ' description lookup, and DBrID gets the branch name only on a
                                ' "-1" result.
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") = FnGenID(strUnqID, strprid, strBrId)
                                strResargs = objDAL.FnGetDescFld(strUnqID, strBrId, strprid, strAcctid)
                                If strResargs(0) = "-1" Then
                                    dsBrNm = objTTDepr.FnXMLToDS(strResargs(1), "")
                                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DBrID") = dsBrNm.Tables(0).Rows(0).Item("BrName")
                                End If
                                ' Element 0 still holds "-1" from FnKeyvaldtn, and element 1 now
                                ' carries the enriched dsOM.
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If

                        End If
                    ' View and modify load existing details through FnFetchDetls only when key
                    ' validation returns "-1".
                    Case "V", "M"
                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = _XMLSchema
                        strResult = objBL.FnKeyvaldtn(strUnqID, XMLStr)
                        If strResult(0) = "-1" Then
                            strResult = FnFetchDetls(strUnqID, XMLStr)
                        End If
                    ' These tags skip key validation and set only the schema, not the caption,
                    ' before FnFetchHDU.
                    Case "G", "U", "H"
                        objBL.ScrXmlSchema = XMLSchema
                        strResult = FnFetchHDU(strUnqID, XMLStr)
                End Select
                Return strResult
            Catch
                Throw
            Finally

            End Try
        End Function
#End Region

#Region "Confirm"

        ''' <summary>
        ''' Routes a confirmation by operation tag. User, menu, timestamp and screen are read from
        ''' ColnEntVar without parsing XMLStr, so the entity collection and strOPRTN must already
        ''' hold the current message from an earlier parse. Approve also gets the screen ID; reject
        ''' gets only the message and override flag.
        ''' </summary>
        Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim strReturn(2) As String

                'Retrieving operational parameters
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strUnqID = strUsrID & strMnuID & strDatetime
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                'Connection String - This Function should be called on Bank side function
                strConn = objBConfg.GetCnStr
                'Createing a new conn with the above conn string
                'and a unique identifier
                objTxn.FuncCreateConnection(strUnqID, strConn)

                'Selecting operational tag
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then

                    objBL.ScrXmlCaption = _XMLSchema
                    objBL.ScrXmlSchema = XMLSchema
                    ' Record validation gates the write: a "0" status returns the validation
                    ' result at once and nothing is inserted or updated; any other status goes on
                    ' to FnInsUpdDepMst.
                    strReturn = objBL.FnRecordValidation(strUnqID, XMLStr)
                    If strReturn(0) = "0" Then
                        Return strReturn
                    End If
                    'Calling the procedure
                    strReturn = FnInsUpdDepMst(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "A" Then

                    'If the operation is approve
                    strReturn = FnApprove(strUnqID, XMLStr, AllowOverride, strScrID)
                ElseIf strOPRTN = "R" Then
                    'If the operation is reject
                    strReturn = FnReject(XMLStr, AllowOverride)
                End If
                ' Tags other than NC, MC, GC, A and R return the three-element array with every
                ' element Nothing.
                Return strReturn
            Catch
                Throw
            End Try
        End Function

#End Region

    End Class


End Namespace
