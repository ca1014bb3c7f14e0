' Serves a deposit renewal screen. Each public entry point unpacks the screen's XML into the
' ColnEntVar value collection and the dsOM dataset. It returns a two-element array: "-1" or "0"
' first, then the rebuilt XML with appended messages. New-mode fetch reads the old account, sets
' new dates, folds overdue amounts into the deposit and looks up the rate, while button events
' recompute maturity or open dialogs. Saves route by operation tag to insert, modify, approve,
' reject or draft paths, each in a transaction on a connection keyed by strUnqID. Helpers read
' class fields such as strOPRTN and strMnuID that the entry points set first.
Imports THEMEPROCBS.DEPOSITS_DAL
Imports System.Data
Imports THEMEPROCBS
Imports THEMEPROCBSFRW
Imports TTDataAccess.FRW.TTDataAccess
Imports THEMEPROCBSFRW.FRW.TTXMLMessage
Imports THEMEPROCBSFRW.FRW.TTSeqCreator
Imports THEMEPROCBSFRW.FRW.TTUnAuthorized
Imports THEMEPROCBSFRW.FRW.TTDeveloper
Imports THEMEPROCBS.DALAppropriation
Imports System.DateTime
Imports System.Globalization
Imports THEMEPROCBSFRW.FRW.TTDraft
Imports THEMEPROCBS.BRValidation
Imports THEMEPROCBS.DAL_THEMEPROCBS

Namespace DEPOSITS_OM
''' <summary>
''' The operation tag in evOprtnTag picks the path. "N" builds a new renewal. "V", "U", "M", "H" and
''' "G" load a stored one. "NC", "MC", "GC", "A" and "R" save, approve or reject. "NF" and "GF" save
''' a draft. All request state lives in instance fields, so two requests sharing one instance would
''' overwrite each other's values.
''' </summary>
Public Class OM_RenewalDetails
#Region "Class level Variable declaration"
    ''' <summary>
    ''' Caption schema, set through ScrXmlCaption. It is handed to objBL and to business-rule
    ''' validation, and FnReadCaption uses it for message captions.
    ''' </summary>
    Dim _XMLSchema As String 'class level Variable for XML Schema
    ''' <summary>
    ''' Working dataset, refilled by each FuncGetXMLString call. The code expects the tables
    ''' DEP_tDepAcctMst, TBLCONTROL, TBLCONTROLDEF, TBLOMTASK and DEP_tAcctBaln. It reads and writes
    ''' row 0 of each, except TBLOMTASK, which gains one row per UI instruction.
    ''' </summary>
    Dim dsOM As DataSet 'class level Dataset
    ''' <summary>
    ''' Screen values keyed by names such as evUsrId, evBusnsDt and evOprtnTag. They are read with
    ''' FnRtnEntColValue, changed with FnChngEntColValues, and serialized back with dsOM by
    ''' FuncSetXMLString; that is how evOMSplValue scripts and evTaskName reach the client.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String 'variable for language
    ''' <summary>
    ''' Catch blocks test for "Y" to decide whether to roll back or close. Paths set it to "Y" once
    ''' they begin work on the connection.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    Dim strKeyID As String
    Dim strScrMVal As String
    Dim strConn As String 'connection string
    Dim StrErrMsg As String 'Message
    Dim XMLSchema As String
    ''' <summary>
    ''' strUnqID is user ID, menu ID and evDateTime joined. objTxn keys the connection and
    ''' transaction by it, so every create, begin, commit, rollback and close for one request must
    ''' use the same value.
    ''' </summary>
    Dim strScrID, strUsrID, strOPRTN, strMnuID, strLogDt, strUnqID As String 'variable for XML String
    ''' <summary>
    ''' Maturity and business dates are converted with this fixed culture rather than the server's,
    ''' so the day and month order of the stored strings does not depend on machine settings.
    ''' </summary>
    Private Cinfo As New CultureInfo("hi-IN", True)
    Dim dsAddress As DataSet
    Dim dt As New DataTable
    Dim dsparam As New DataSet
    Dim strBusnsdt As String
    Dim strRnewprid, strprid As String
    Dim strAccparam(2) As String
    Dim strAcctid As String
    Dim dtintR As New DataTable
    Dim DsIntR As New DataSet
    Dim StrIntRt, StrIntRtd(2) As String
    Dim strDatetime As String
    Dim strXmladd As String
    Dim dsCusAdds As New DataSet
    Dim strdelGrdDtls As String
    Dim dsdelGrdDtls As New DataSet
    Dim dsIntRate As New DataSet
    Dim strerrmsg1 As String
    Dim strScreenID As String
    Dim StrMsg, StrMsgParam, Strappend As String
    Dim DsVald As New DataSet
    Dim strIntRate(2) As String
    Dim HDNROI As String
    Dim IntVald As Integer
    Dim strTempLink As String
    Dim strparam As String
    ''' <summary>
    ''' GDate holds a maturity date and GDDate the business date. FnFetchFrmDB sets both for the
    ''' grace-period test. fnCalODInterest and FnInsUpdDepMst overwrite GDate with the old account's
    ''' maturity.
    ''' </summary>
    Private GDate, GDDate As DateTime
    ''' <summary>
    ''' Operating branch from evBrId. It is passed to every unauthorized-queue call and written to
    ''' TBLCONTROL.OprtnBranch.
    ''' </summary>
    Dim stroprbrid As String

    Dim strbusndt As String

    Dim objAdds As New DAL_Address
    Dim objBSyGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
    Dim objDALBSy As New DAL_THEMEPROCBS.clsTHEMEPROCBS
    Dim objBL As New BL_RenewalDetails


    Dim objDAL As New DEPOSITS_DAL.DAL_RenewalDetails
    Dim objIRC As New clsIRC_IntRoutine
    Dim objARC As New clsAutoRenewal
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config

    Dim objSeqGen As New DAComCon_SeqCreator
    Dim ObjDepAccInt As New clsIRC_IntRoutine

    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objbr As New ClsBRValidation
    Dim objDrafts As New DAL_Draft
    Dim ObjApprptn As New clsDALAppropriation
    Dim objparam As New clsintparam
    ''' <summary>
    ''' When ParentMnuId is set, FnSetUnAuthorize first queues _ParentXML under the parent menu if
    ''' that menu has no pending entry for the key, and then queues this screen's record.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
#End Region

#Region "Class Property Declarations"
    ''' <summary>
    ''' Backing store is _XMLSchema, the caption schema used for message captions and validation.
    ''' </summary>
    Property ScrXmlCaption() As String
        Get
            Return _XMLSchema
        End Get
        Set(ByVal value As String)
            _XMLSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and to objBL.
    ''' </summary>
    Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
#End Region

#Region "CliFundTransaction function : Selects the records from the DB"
    ''' <summary>
    ''' Loads the screen. For "N" it validates the keys, fills interest parameters for the renewal
    ''' product, copies the old account's fields, works out new effective and maturity dates,
    ''' computes overdue interest and the rate, and proposes an account ID. Other tags go to FnView.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        ' Holds the grace period in days, read from ODIntAllowPerd. If that lookup fails it stays
        ' 0, so only a business date on or before the old maturity keeps the maturity as the new
        ' start.
        Dim ignoremonth As Integer
        Try
            Dim DsCont, DsIntParam, Dsodperiod, DDb, DsSplCharges As DataSet
            Dim DDaysmonth, DEffDatetime, DDatetime As Date
            Dim StrIntParam As String
            Dim MaturityDays, MaturityMnth As Integer
            Dim StrDesc() As String
            Dim strBrid, MaturityDate As String
            Dim StrODIntPerd() As String
            Dim strodacctid As String
            Dim strApr(2) As String
            ' Fills ColnEntVar and dsOM from the request; everything below reads these.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strbusndt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' Branch and current product come from the master row, and the renewal product and the
            ' account being renewed come from TBLCONTROL. The old account is looked up with the
            ' current product, while rates and the new ID use the renewal product.
            strBrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strRnewprid = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
            strodacctid = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            ' Same composition as every other entry point, so the connection opened here is the
            ' one FnView and the Finally block close.
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            DsIntParam = New DataSet
            Dim StrSel(2) As String
            StrODIntPerd = New String(2) {}
            StrDesc = New String(2) {}
            DsCont = New DataSet
            Dsodperiod = New DataSet
            DDb = New DataSet
            DsSplCharges = New DataSet
            Dim strddep As Object
            Dim DNewdatetime1 As String

            Select Case strOPRTN
                Case "N"

                    objBL.ScrXmlCaption = _XMLSchema
                    objBL.ScrXmlSchema = XMLSchema

                    ' Key validation by objBL; only "-1" lets the renewal be built. Its second
                    ' element is a revised XML message, re-parsed so later steps see any values it
                    ' filled in.
                    strApr = objBL.FnKeyvaldtn(strUnqID, XMLStr)
                    If strApr(0) = "-1" Then
                        objXMLMsg.FuncGetXMLString(strApr(1), ColnEntVar, dsOM, StrErrMsg)


                        ' Interest parameters come from the renewal product (RPrdID). They are
                        ' converted to element-format XML and kept in intparameters so they travel
                        ' with the screen and reach fnCalMaturityAmt and the save path.
                        strAccparam = objparam.FnGetActIntParam(strUnqID, strBrid, strRnewprid, "")
                        DsIntParam = objTTDepr.FnXMLToDS(strAccparam(1))
                        StrIntParam = objTTDepr.FnXMLInEltFrmt(DsIntParam)
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("intparameters") = StrIntParam


                        '=====================Get the Overdue Period========================
                        StrODIntPerd = objDAL.FnSelODIntPeriod(strUnqID, strprid)

                        If StrODIntPerd(0) = "-1" Then
                            Dsodperiod = objTTDepr.FnXMLToDS(StrODIntPerd(1))
                            ignoremonth = Dsodperiod.Tables(0).Rows(0).Item("ODIntAllowPerd")
                        End If
                        ' Reads the old account's master record. Without a "-1" result none of the
                        ' period or date fields below are set, and the flow goes straight on to
                        ' the overdue calculation.
                        StrSel = objDAL.FnsDEPSelAcctMst(strUnqID, "N", strMnuID, strBrid, strprid, strodacctid)

                        If StrSel(0) = "-1" Then
                            DDb = objTTDepr.FnXMLToDS(StrSel(1))
                            DDb.Tables(0).Rows(0).Item("AcctID") = strAcctid
                            MaturityMnth = DDb.Tables(0).Rows(0).Item("PerdMnth")
                            MaturityDays = DDb.Tables(0).Rows(0).Item("PerdDays")
                            MaturityDate = DDb.Tables(0).Rows(0).Item("MatDt")
                            ' Account type, applicant name, term, currency and identifier fields
                            ' are copied from the old account, so the renewal starts with the same
                            ' values.
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AccType") = DDb.Tables(0).Rows(0).Item("AccType")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("ApplntLName") = DDb.Tables(0).Rows(0).Item("ApplntLName")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth") = DDb.Tables(0).Rows(0).Item("PerdMnth")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays") = DDb.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID") = DDb.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("TXTURNNO") = DDb.Tables(0).Rows(0).Item("TXTURNNO")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("TXTUINO") = DDb.Tables(0).Rows(0).Item("TXTUINO")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("TXTMICR") = DDb.Tables(0).Rows(0).Item("TXTMICR")
                            ' The old deposit amount is kept in OldDepAmt. FnCalcRnwPendingAmt
                            ' compares the new amount against it.
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt") = DDb.Tables(0).Rows(0).Item("DepAmt")
                            GDate = Convert.ToDateTime(DDb.Tables(0).Rows(0).Item("MatDt"), Cinfo)
                            GDDate = Convert.ToDateTime(strbusndt, Cinfo)
                            ' DateDiff counts days from the old maturity to the business date.
                            ' Example with a 7-day grace: maturity on the 10th and business date
                            ' the 15th gives 5, so the new deposit starts at the old maturity. A
                            ' business date of the 20th gives 10, past the grace, so it starts on
                            ' the business date.
                            If DateDiff(DateInterval.Day, GDate, GDDate) <= ignoremonth Then
                                DDb.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = MaturityDate
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = MaturityDate
                                DEffDatetime = DDb.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt")
                                DDatetime = DEffDatetime.ToString("dd-MM-yyyy")
                            Else
                                ' Past the grace period the new deposit starts on the business
                                ' date, the base of its new term.
                                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                DEffDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                DDatetime = DEffDatetime.ToString("dd-MM-yyyy")
                            End If

                            ' The new maturity adds the old term to the effective date in two
                            ' steps, months first and then days. Example: an effective date on the
                            ' 15th with 12 months and 10 days gives the 15th a year later, then
                            ' the 25th. DateAdd moves a month-end overflow to the last day of the
                            ' shorter month.
                            DDaysmonth = FormatDateTime(DateAdd(DateInterval.Year, 0, DEffDatetime), DateFormat.GeneralDate)
                            DDaysmonth = FormatDateTime(DateAdd(DateInterval.Month, MaturityMnth, DDaysmonth), DateFormat.ShortDate)
                            DDaysmonth = FormatDateTime(DateAdd(DateInterval.Day, MaturityDays, DDaysmonth), DateFormat.ShortDate)
                            ' MatDt is stored as dd-MM-yyyy text rather than as a Date.
                            DNewdatetime1 = DDaysmonth.ToString("dd-MM-yyyy")
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatDt") = DNewdatetime1

                        End If

                        ' Runs before the rate lookup because it rewrites DepAmt to include
                        ' overdue principal and, with IsODReq Y, overdue interest, so the rate
                        ' below is found for the new amount. dsOM is changed in place through the
                        ' DataSet reference.
                        fnCalODInterest(dsOM, strUnqID, strprid, strodacctid, strBrid, strbusndt, strOPRTN)
                        strddep = objTTDepr.FnDSToXML(dsOM)
                        ' intparameters holds an XML string that FnDSToXML escapes. Turning &lt;
                        ' and &gt; back into angle brackets hands the interest parameters to the
                        ' rate routine as markup rather than as text.
                        strddep = Replace(strddep, "&lt;", "<")
                        strddep = Replace(strddep, "&gt;", ">")

                        ' Looks up the rate for the renewal product from the new effective date,
                        ' term, amount, deviation and special-rate fields, with the whole screen
                        ' as unescaped XML. A "-1" result is stored in TBLCONTROL.ROI as
                        ' attribute-format XML, the text the rate dialog reads through HDNROI.
                        ' Anything else stores "0.00".
                        strIntRate = objDAL.FnGetROI_Renewal(strUnqID, strRnewprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), 0, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"), strddep)
                        If strIntRate(0) = -1 Then
                            dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1))
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                            End If
                        Else
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                        End If

                        ' Only peeks at the next sequence value for the renewal product and
                        ' branch. Nothing is reserved until FnSetID runs on confirm, so the number
                        ' shown may change on save.
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") = FnGenID(strUnqID, dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID"), strBrid)
                        ' DepDt is always the business date, even when the effective date was kept
                        ' at the old maturity.
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                        StrDesc = objDAL.FnGetDescFld(strUnqID, strBrid, strprid, strAcctid)
                        If StrDesc(0) = "-1" Then
                            DsCont = objTTDepr.FnXMLToDS(StrDesc(1))
                            ' DBrID receives the branch name for display, not an ID.
                            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DBrID") = DsCont.Tables(0).Rows(0).Item("BrName")
                        End If
                        ' Adds a TBLOMTASK row for the overdue-interest field: enabled, visible,
                        ' not read-only, row hidden, not cleared. FntaskgroupPB adds its own row
                        ' that shows the field when IsODReq is Y.
                        FnTaskGroup(dsOM, "LBLODInterest", "y", "y", "n", "y", "n", IsNewDataRow:=True)
                        ' Set only after a successful new-mode build; FnFetchDetls and FnChkRtnDS
                        ' set the same value on their successful loads.
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                        strApr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                ' These tags load an existing record instead of building one. FnView re-parses the
                ' XML and closes the connection itself.
                Case "V", "U", "M", "H", "G"
                    strApr = FnView(strUnqID, XMLStr)
            End Select
            ' A failed key validation returns objBL's own array unchanged, so its message reaches
            ' the client.
            Return strApr
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection on every exit, including the rethrow.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Works out the old account's overdue amounts and writes them into dsDeposit in place. ODInt
    ''' and ODInterest come from the closing interest routine. Outside modify mode DepAmt is then
    ''' rebuilt; in modify mode Int and ODInt are split by the demanded amount. Callers rely only on
    ''' these changes to dsDeposit.
    ''' </summary>
    Private Function fnCalODInterest(ByVal dsDeposit As DataSet, ByVal strUnqID As String, ByVal strPrdID As String, ByVal stroldacct As String, ByVal strBrID As String, ByVal strbusndt As String, ByVal strOprMode As String) As DataSet
        Dim DS, dsDemAmt, dsOmparam, dsp, Strs, dsOmCopy As DataSet
        Dim k1 As Integer
        Dim StrDAmt() As String
        Dim Strdemand, OdDate, strddmount, strodint, strOsprin, Strdoldamount As String
        Dim StrOProt(2) As String
        dsp = New DataSet
        DS = New DataSet
        dsOmparam = New DataSet
        Strs = New DataSet
        dsDemAmt = New DataSet
        dsOmCopy = New DataSet
        Dim stroprtnID, strOverdueprin As String
        Dim StrAccdet(2) As String
        StrDAmt = New String(2) {}

        ' The copy is taken before any change, so the maturity date read below is the one on the
        ' screen when called.
        dsOmCopy = dsDeposit.Copy()

        strddmount = dsDeposit.Tables(0).Rows(0).Item("DepAmt")

        ' The old account's deposit amount is the base to which overdue principal is added.
        StrAccdet = objDAL.FnsDEPSelAcctMst(strUnqID, "N", strMnuID, strBrID, strPrdID, stroldacct)
        If StrAccdet(0) = "-1" Then
            Strs = objTTDepr.FnXMLToDS(StrAccdet(1))

            Strdoldamount = Strs.Tables(0).Rows(0).Item("DepAmt")
            GDate = Convert.ToDateTime(dsOmCopy.Tables(0).Rows(0).Item("MatDt"), Cinfo)
            OdDate = FormatDateTime(DateAdd(DateInterval.Day, -1, GDate), DateFormat.ShortDate)

        End If


        ' The product's operation ID selects which appropriation rows FnGetODAmt reports.
        StrOProt = objDAL.FnSeloprtnID(strUnqID, strPrdID)
        If StrOProt(0) = "-1" Then
            dsp = objTTDepr.FnXMLToDS(StrOProt(1))
            stroprtnID = dsp.Tables(0).Rows(0).Item("oprtnID")
        End If

        ' Asks for the old account's amounts as at the business date in closure mode. Rows with
        ' OptnTypeID 2 give the overdue amount and rows with 1 the outstanding amount. If several
        ' rows match, the last one wins.
        DS = objTTDepr.FnXMLToDS(ObjApprptn.FnGetODAmt(strUnqID, stroldacct, strPrdID, strBrID, stroprtnID, strbusndt, strbusndt, "CLOSURE"))

        For k1 = 0 To DS.Tables(0).Rows.Count - 1
            If DS.Tables(0).Rows(k1).Item("OptnTypeID") = 2 Then
                strOverdueprin = DS.Tables(0).Rows(k1).Item("OverDueAmt")
            End If
            If DS.Tables(0).Rows(k1).Item("OptnTypeID") = 1 Then
                strOsprin = DS.Tables(0).Rows(k1).Item("OsAmt")
            End If
        Next

        ' Overdue principal becomes the reported overdue amount plus any outstanding amount above
        ' the old deposit; VB converts the strings to numbers. Example: overdue 1,000, outstanding
        ' 10,500 and old amount 10,000 give 1,000 + 500 = 1,500.
        strOverdueprin = strOverdueprin + (strOsprin - Strdoldamount)

        ' Runs the interest routine in CLSWODINT mode for the old account, on the business date,
        ' over that overdue principal. The first row's INTEREST column is the overdue interest.
        dsOmparam = ObjDepAccInt.FnIntRoutineOnSCR(strUnqID, "CLSWODINT", strBrID, strPrdID, stroldacct, strbusndt, strbusndt, strbusndt, strUsrID, strOverdueprin)
        ' No table, or a table with no rows, means zero overdue interest. A row without an
        ' INTEREST column leaves ODInt and ODInterest as they came in.
        If dsOmparam.Tables.Count <> 0 Then
            If dsOmparam.Tables(0).Rows.Count > 0 Then
                If dsOmparam.Tables(0).Columns.Contains("INTEREST") Then
                    strodint = dsOmparam.Tables(0).Rows(0).Item("INTEREST")
                    dsDeposit.Tables("TBLCONTROL").Rows(0).Item("ODInt") = strodint
                    dsDeposit.Tables("DEP_tDepAcctMst").Rows(0).Item("ODInterest") = strodint
                End If
            Else

                dsDeposit.Tables("TBLCONTROL").Rows(0).Item("ODInt") = 0
                dsDeposit.Tables("DEP_tDepAcctMst").Rows(0).Item("ODInterest") = 0
            End If
        Else
            dsDeposit.Tables("TBLCONTROL").Rows(0).Item("ODInt") = 0
            dsDeposit.Tables("DEP_tDepAcctMst").Rows(0).Item("ODInterest") = 0
        End If

        ' Outside modify mode the renewed deposit takes in the overdue principal and, with IsODReq
        ' Y, the overdue interest. Example: old amount 10,000, overdue principal 1,000 and overdue
        ' interest 10 give DepAmt 11,010, with Int and TotIntDueTo both set to 1,000.
        If strOprMode <> "M" Then

            dsDeposit.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt") = Strdoldamount
            dsDeposit.Tables("TBLCONTROL").Rows(0).Item("Int") = strOverdueprin
            dsDeposit.Tables("DEP_tAcctBaln").Rows(0).Item("TotIntDueTo") = strOverdueprin

            dsDeposit.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt") = CDbl(Strdoldamount) + CDbl(strOverdueprin) +
                If(dsDeposit.Tables("TBLCONTROL").Rows(0).Item("IsODReq").ToString() = "Y", Val(dsDeposit.Tables("DEP_tDepAcctMst").Rows(0).Item("ODInterest").ToString()), 0)
        Else
            ' Modify mode keeps the stored DepAmt and splits the overdue principal instead: the
            ' demanded amount goes to ODInt and the rest to Int. Example: overdue principal 1,000
            ' with demand 200 gives Int 800 and ODInt 200, replacing the routine's interest
            ' written above.
            StrDAmt = objDAL.FnSelDemandAmt(strUnqID, strBrID, strPrdID, stroldacct, strbusndt)
            If StrDAmt(0) = "-1" Then

                dsDemAmt = objTTDepr.FnXMLToDS(StrDAmt(1))
                Strdemand = dsDemAmt.Tables(0).Rows(0).Item("DemAmt")

            End If
            dsDeposit.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt") = Strdoldamount

            dsDeposit.Tables("TBLCONTROL").Rows(0).Item("Int") = strOverdueprin - Strdemand

            dsDeposit.Tables("TBLCONTROL").Rows(0).Item("ODInt") = Strdemand

        End If

    End Function

    ''' <summary>
    ''' Computes the renewed deposit's maturity amount and writes MatAmt into dsDeposit. It returns
    ''' "-1" with the amount, or "0" with StrErrMsg extended for the caller to show. The branch
    ''' taken depends on IntRepayFreq and IntCalcType in TBLCONTROL.intparameters and on the product
    ''' ID passed in.
    ''' </summary>
    Private Function fnCalMaturityAmt(ByVal dsDeposit As DataSet, ByVal strUnqID As String, ByVal strPrdID As String, ByVal stroldacct As String, ByVal strBrID As String, ByVal strbusndt As String, ByRef StrErrMsg As String) As String()

        Dim Strs, DSMODINT, Strs1, dsparamsT, dsIntParam, Strs4, DSOM2 As DataSet
        Dim StrAppRate As String
        Dim StrAccdet() As String
        Dim Stroldint, StrOMS, StrMatDate As String
        Dim StrOProt(2) As String

        Strs = New DataSet
        DSMODINT = New DataSet
        Strs1 = New DataSet
        dsparamsT = New DataSet
        dsIntParam = New DataSet
        Strs4 = New DataSet
        DSOM2 = New DataSet

        Dim dsddsT() As String
        Dim StrAccdet2(2) As String
        dsddsT = New String(2) {}
        StrAccdet = New String(2) {}
        ' Works on a copy so dsDeposit keeps its tables. The copy is reshaped into the layout
        ' FnCalcMatAmt reads: renewal product as PrdID, three tables dropped, the first table
        ' named ACCTINST and, further down, TBLCONTROL renamed INTPARAMS.
        DSOM2 = dsDeposit.Copy()

        DSOM2.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") = DSOM2.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
        DSOM2.Tables.Remove("TBLCONTROLDEF")
        DSOM2.Tables.Remove("DEP_tAcctBaln")
        DSOM2.Tables.Remove("TBLOMTASK")
        DSOM2.Tables(0).TableName = "ACCTINST"

        ' intparameters arrives as element-format XML. The attribute-format string built from it
        ' is what GetTagValue reads below.
        StrOMS = DSOM2.Tables("TBLCONTROL").Rows(0).Item("intparameters")

        dsIntParam = objTTDepr.FnXMLToDS(StrOMS)
        StrOMS = objTTDepr.FnXMLInAttrFrmt(dsIntParam)

        ' Cleared first so a script from an earlier event is not sent again when no new one is
        ' set.
        objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", "")
        ' Checks run in this order. ONE with DSS on product 4 or 77 is refused with V277, and any
        ' other ONE computes interest. MLY with SMP on those products is refused with V247.
        ' Everything else sets MatAmt equal to DepAmt. The refusals return before MatAmt is
        ' touched.
        If dsIntParam.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE" Then
            If dsIntParam.Tables(0).Rows(0).Item("IntCalcType") = "DSS" And dsIntParam.Tables(0).Rows(0).Item("IntRepayFreq") = "ONE" And (strPrdID = "4" Or strPrdID = "77") Then
                dsddsT(0) = "0"
                ' The V277 resource text is appended to the running message as a validation entry;
                ' the caller shows it with "0".
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V277", "Validation", objTTDepr.FNReadResource("V277", strLang, "MSG"))
                dsddsT(1) = StrErrMsg
                Return dsddsT
            Else
                dsIntParam.Tables(0).Rows(0).Item("IntCalcType") = "SMP"
                dsparamsT = objTTDepr.FnXMLToDS(StrOMS)
                ' The NewDataSet element of the parameter XML replaces the intparameters column,
                ' so the routine receives the parameters under that column name inside INTPARAMS.
                StrAppRate = clsXMLMessage.GetTagValue(StrOMS, "NewDataSet")

                DSOM2.Tables("TBLCONTROL").Columns.Remove("intparameters")
                DSOM2.Tables("TBLCONTROL").Columns.Add("NewDataSet")
                DSOM2.Tables("TBLCONTROL").Rows(0).Item("NewDataSet") = StrAppRate
                DSOM2.Tables("TBLCONTROL").TableName = "INTPARAMS"
                ' Interest runs to the screen's maturity date, with the business date given for
                ' both of the other date arguments.
                StrMatDate = DSOM2.Tables(0).Rows(0).Item("MatDt")
                DSOM2.Tables("ACCTINST").Rows(0).Item("DepAmt") = dsDeposit.Tables(0).Rows(0).Item("DepAmt")
                Dim strMatODXMLAmt As String
                strMatODXMLAmt = objTTDepr.FnDSToXML(DSOM2)
                ' Undoes the escaping of the nested parameter XML the same way FnFetchFrmDB does
                ' before its rate lookup.
                strMatODXMLAmt = Replace(strMatODXMLAmt, "&lt;", "<")
                strMatODXMLAmt = Replace(strMatODXMLAmt, "&gt;", ">")
                ' On success the first result table has an INTEREST column; otherwise it carries
                ' an error code handled below.
                DSMODINT = objDAL.FnCalcMatAmt(strUnqID, strMatODXMLAmt, StrMatDate, strbusndt, strbusndt, strUsrID, "ONSCR")
                If DSMODINT.Tables(0).Columns.Contains("INTEREST") Then
                    Stroldint = DSMODINT.Tables(0).Rows(0).Item("INTEREST")
                    ' Maturity amount is interest plus deposit amount. Example: DepAmt 11,010 and
                    ' INTEREST 850.25 give MatAmt 11,860.25.
                    dsDeposit.Tables(0).Rows(0).Item("MatAmt") = CDbl(Stroldint) + CDbl(dsDeposit.Tables(0).Rows(0).Item("DepAmt"))

                    Dim strAmt As String
                    strAmt = dsDeposit.Tables(0).Rows(0).Item("MatAmt")
                    ' The script is built with &lt; and &gt; so it travels as text inside the XML.
                    ' The client receives it through evOMSplValue and rounds the amount to two
                    ' decimals when setting LBLMatAmt.
                    strTempLink = "&lt;script language='javascript'&gt;document.getElementById('LBLMatAmt').value=round_decimals('" & strAmt & "', '2')" & "&lt;/script&gt;"

                    objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)

                    dsddsT(0) = "-1"
                    dsddsT(1) = dsDeposit.Tables(0).Rows(0).Item("MatAmt")

                Else
                    ' The code in the result's first cell is used both as the message code and as
                    ' the resource key for its text.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DSMODINT.Tables(0).Rows(0).Item(0), "Validation", objTTDepr.FNReadResource(DSMODINT.Tables(0).Rows(0).Item(0), strLang, "MSG"))
                    dsddsT(0) = "0"
                    dsddsT(1) = StrErrMsg
                End If
            End If
        ElseIf (dsIntParam.Tables(0).Rows(0).Item("IntRepayFreq") = "MLY" And dsIntParam.Tables(0).Rows(0).Item("IntCalcType") = "SMP" And (strPrdID = "4" Or strPrdID = "77")) Then
            dsddsT(0) = "0"
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V247", "Validation", objTTDepr.FNReadResource("V247", strLang, "MSG"))
            dsddsT(1) = StrErrMsg
            Return dsddsT
        Else
            ' For other frequencies no interest is added. Example: DepAmt 11,010 gives MatAmt
            ' 11,010.
            dsDeposit.Tables(0).Rows(0).Item("MatAmt") = dsDeposit.Tables(0).Rows(0).Item("DepAmt")
            dsddsT(0) = "-1"
            dsddsT(1) = dsDeposit.Tables(0).Rows(0).Item("MatAmt")
        End If
        Return dsddsT

    End Function

#End Region

#Region "Check for Mandatory Task Fields"
    ''' <summary>
    ''' In every mode but view, adds a TBLOMTASK row for the overdue-interest field: enabled,
    ''' visible, not read-only, not cleared. The row is shown (hide "n") when IsODReq is Y and
    ''' hidden otherwise.
    ''' </summary>
    Public Function FntaskgroupPB(ByRef DsOM As DataSet)
        Dim StrODIntPrd(2) As String
        Dim StrDepMst(2), StrRenRtch(2), StrRoi(2) As String
        Dim DsCont As New DataSet

        If Not strOPRTN = "V" Then


            If DsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y" Then
                FnTaskGroup(DsOM, "LBLODInterest", "y", "y", "n", "n", "n", IsNewDataRow:=True)


            Else

                FnTaskGroup(DsOM, "LBLODInterest", "y", "y", "n", "y", "n", IsNewDataRow:=True)

            End If
        End If


    End Function

    ''' <summary>
    ''' Works out the renewal penalty. It is zero when the new deposit exceeds the old one,
    ''' otherwise old amount plus Int minus new amount; it is stored in RenwlPenalAmt and returned.
    ''' The locals are Integer, so amounts are rounded to whole numbers first. Example: old 10,000,
    ''' Int 800 and new 9,500 give 1,300. strpenaldesc adds 0. In view mode a non-exceeding deposit
    ''' leaves RenwlPenalAmt as it was.
    ''' </summary>
    Public Function FnCalcRnwPendingAmt(ByRef DsOM As DataSet) As String
        Dim strpenalamt As Integer
        Dim DsParameter As New DataSet
        Dim strdepliable As Integer
        Dim strRoi(2) As String
        Dim StrDAmt As Integer
        Dim strpenaldesc As Integer

        strdepliable = DsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
        StrDAmt = DsOM.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt")
        strpenalamt = DsOM.Tables("TBLCONTROL").Rows(0).Item("Int")

        If strdepliable > StrDAmt Then
            DsOM.Tables(0).Rows(0).Item("RenwlPenalAmt") = 0
        Else


            If strOPRTN <> "V" Then
                If DsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y" Then

                    DsOM.Tables(0).Rows(0).Item("RenwlPenalAmt") = StrDAmt + strpenalamt + strpenaldesc - strdepliable
                    ' ODInterest is refreshed from TBLCONTROL.ODInt alongside the penalty.
                    DsOM.Tables(0).Rows(0).Item("ODInterest") = DsOM.Tables("TBLCONTROL").Rows(0).Item("ODInt")


                Else

                    DsOM.Tables(0).Rows(0).Item("RenwlPenalAmt") = StrDAmt + strpenalamt + strpenaldesc - strdepliable
                    DsOM.Tables(0).Rows(0).Item("ODInterest") = DsOM.Tables("TBLCONTROL").Rows(0).Item("ODInt")

                End If
            End If
        End If


        Return DsOM.Tables(0).Rows(0).Item("RenwlPenalAmt")
    End Function
#End Region

#Region "CliFundTransaction function : Inserts/Updates the records in the DB"
    ''' <summary>
    ''' Entry point for saves. It reads the request values into fields, then sends "NC", "MC", "A",
    ''' "GC" and "R" through FnConfirm and "NF" and "GF" through FnSetDraft, which re-parse the XML
    ''' themselves. An unmatched tag returns the array as declared, with Nothing in each element.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim strDepApp(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strBusnsdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")


            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    strDepApp = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"

                    strDepApp = FnSetDraft(XMLStr)

            End Select
            Return strDepApp

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes a pending renewal inside one transaction. If FnsRenewalApproveChk answers "-1", or
    ''' failing that FnsRenewalSendtoEditChk does, the queued unauthorized entries for the key are
    ''' removed and then the renewal itself. If neither check passes, V099 is reported. The
    ''' transaction commits only when the final result is "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false")

        Dim FnDeletion(2) As String
        Dim strDep(2) As String
        Dim blnIsException As Boolean
        FnDeletion(0) = "-1"
        strDep(0) = "-1"

        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            ' ScrMVal is the record key used by the unauthorized queue: branch, product and old
            ' account joined with "|". Example: branch 001, product 12 and old account 0045 give
            ' "001|12|0045".
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal += dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")


            Dim strDelXml As String
            Dim DsODAPP, DsODString As DataSet

            Dim strBrid1, strPid1, strAcct1 As Object
            strBrid1 = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strPid1 = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcct1 = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            Dim strOlddepid3 As Object
            strOlddepid3 = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")


            strUnqID = strUsrID & strMnuID & (strDatetime)

            strConn = objBConfg.GetCnStr()

            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction allows uncommitted reads. The Finally block closes the connection
            ' whatever happens.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
            strTxnFlg = True

            DsODAPP = New DataSet
            Dim strapp As String = "-1"
            DsODString = New DataSet
            ' The snapshot is taken before TBLOMTASK is removed, so the XML passed to
            ' FnsDEPRenewalDel still includes the task table while the dataset sent back does not.
            strDelXml = objTTDepr.FnDSToXML(dsOM)

            dsOM.Tables.Remove("TBLOMTASK")
            ' MnuID and ScrMVal are added to TBLCONTROL of the returned dataset, not to strDelXml.
            dsOM.Tables("TBLCONTROL").Rows(0).Item("MnuID") = strMnuID
            dsOM.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMVal

            FnDeletion = objDAL.FnsRenewalApproveChk(strUnqID, strBrid1, strPid1, strAcct1)

            If FnDeletion(0) = "-1" Then
                ' Queued entries for the key are removed before the renewal itself, in the same
                ' transaction.
                FnDeletion = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                If FnDeletion(0) = "-1" Then

                    FnDeletion = objDAL.FnsDEPRenewalDel(strUnqID, strDelXml, strMnuID, strBrid1, strPid1, strAcct1, strOlddepid3, strScrMVal, strOPRTN, strLang)
                    If FnDeletion(0) = "-1" Then
                        ' P002 reports the deletion. A failure from FnsDEPRenewalDel puts its
                        ' message in StrErrMsg and forces "0", which leads to rollback.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))
                        FnDeletion(1) = StrErrMsg
                    Else
                        StrErrMsg = FnDeletion(1)
                        FnDeletion(0) = "0"

                    End If

                End If
            Else

                FnDeletion = objDAL.FnsRenewalSendtoEditChk(strUnqID, strBrid1, strPid1, strAcct1)
                If FnDeletion(0) = "-1" Then
                    FnDeletion = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                    If FnDeletion(0) = "-1" Then
                        FnDeletion = objDAL.FnsDEPRenewalDel(strUnqID, strDelXml, strMnuID, strBrid1, strPid1, strAcct1, strOlddepid3, strScrMVal, strOPRTN, strLang)
                        If FnDeletion(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"))

                        Else
                            StrErrMsg = FnDeletion(1)
                            FnDeletion(0) = "0"

                        End If

                    End If
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"))

                End If
            End If

            ' Commit or rollback is decided here alone. blnIsException is False on both branches,
            ' so the Finally block only closes the connection.
            If FnDeletion(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                blnIsException = False
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                blnIsException = False
            End If
            ' The reply carries dsOM without TBLOMTASK, with whatever messages the checks
            ' appended.
            FnDeletion(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            strDep(0) = FnDeletion(0)
            strDep(1) = FnDeletion(1)
            Return strDep

        Catch ex As Exception
            Throw
        Finally
            If blnIsException Then objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles server-side button clicks, dispatched by control ID with EventName "ServerClick".
    ''' BTNMaturityAmt validates and recomputes the maturity amount, BTNROint refreshes the rate and
    ''' opens the rate dialog, and BTNintparam opens the interest-parameter dialog. Dialogs are
    ''' requested by putting a script into evOMSplValue. Any other control returns the parsed
    ''' message with "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal blnAllowOverride As String = "false") As String()

        Try
            Dim DsCont, dsmaters, Dsdeppamt, DS As New DataSet
            Dim StrMsg(2) As String
            Dim dsp, DSIRTemp As New DataSet
            Dim strbrid, strbusdt As String
            Dim StrApp(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strbusdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUnqID = strUsrID & strMnuID & (strDatetime)
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            StrApp(0) = "-1"

            If Ctrl = "BTNMaturityAmt" And EventName = "ServerClick" Then
                Dim dsola, DsCopy As DataSet
                Dim dsnong As New DataSet
                Dim DsDep As DataSet
                Dim StrBRVld() As String
                Dim StrXML As String
                Dim StrMatAmt() As String
                Dim stroldacctid As String
                Dim StrGetAccount() As String
                Dim Stramtpaid(2) As String
                StrGetAccount = New String(2) {}
                StrBRVld = New String(2) {}
                DsDep = New DataSet
                DsCopy = New DataSet
                dsola = New DataSet

                strbrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
                strprid = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
                strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                stroldacctid = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
                DsCopy = dsOM.Copy()
                ' The nested Replace calls undo two levels of escaping in the serialized screen.
                ' They turn &lt;, &gt;, &amp;quot; and &amp;lt; back into characters and collapse
                ' an escaped "&gt;" followed by the escaped carriage return and line feed into
                ' ">", so validation sees the embedded parameter XML as markup.
                StrXML = Replace(Replace(Replace(Replace(Replace(objTTDepr.FnDSToXML(DsCopy), "&lt;", "<"), "&gt;", ">"), "&amp;quot;", """"), "&amp;lt;", "<"), "&amp;gt;&amp;#xD;&amp;#xA;", ">")
                ' These task rows are added before validation, so they are in the reply even when
                ' validation or the maturity calculation fails.
                FnTaskGroup(dsOM, "TTNPerdMnth", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "TTNPerdDays", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "BTNROint", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "BTNintparam", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "BTNMaturityAmt", "y", IsNewDataRow:=True)
                FntaskgroupPB(dsOM)
                ' Business-rule validation in "Btn" mode on the unescaped copy. A first element of
                ' 0 stops here with the rule messages and "0".
                StrBRVld = objbr.FnBrValidation(strMnuID, StrXML, "Btn", strUnqID, strLang, False, _XMLSchema, strLogDt, strUsrID, "SCR", stroprbrid)
                If StrBRVld(0) = 0 Then
                    StrErrMsg = StrBRVld(1)
                    StrApp(0) = "0"
                    StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return StrApp
                End If
                ' strprid was just set from RPrdID, so the product checks inside fnCalMaturityAmt
                ' apply to the renewal product.
                StrMatAmt = fnCalMaturityAmt(dsOM, strUnqID, strprid, stroldacctid, strbrid, strbusdt, StrErrMsg)
                If StrMatAmt(0) <> "0" Then
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatAmt") = StrMatAmt(1)
                Else
                    StrApp(0) = StrMatAmt(0)
                    StrErrMsg = StrMatAmt(1)
                    StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return StrApp
                End If
            ElseIf Ctrl = "BTNROint" And EventName = "ServerClick" Then
                strprid = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdID")
                strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
                If strOPRTN <> "V" Then
                    FntaskgroupPB(dsOM)
                    FnTaskGroup(dsOM, "TTNPerdMnth", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "TTNPerdDays", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "BTNROint", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "BTNintparam", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "BTNMaturityAmt", "y", IsNewDataRow:=True)
                End If
                If strOPRTN <> "V" Then
                    Dim strroi As Object
                    strroi = objTTDepr.FnDSToXML(dsOM)
                    strroi = Replace(strroi, "&lt;", "<")
                    strroi = Replace(strroi, "&gt;", ">")
                    strIntRate = objDAL.FnGetROI_Renewal(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), 0, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepAmt"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDev"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("IntDevPerc"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PrdSplRateID"), strroi)
                Else
                    strIntRate = objparam.FnGetAcctROI(strUnqID, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("BrID"), strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("AcctID"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"))
                End If
                ' Only a first table with rows replaces ROI. An empty result leaves ROI as it came
                ' in, while a failed call sets "0.00".
                If strIntRate(0) = -1 Then
                    dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1))
                    If dsIntRate.Tables.Count > 0 Then
                        If dsIntRate.Tables(0).Rows.Count > 0 Then
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                            End If
                        End If
                    End If
                Else
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                End If
                ' The script opens a modal page that reads HDNROI; it reaches the client through
                ' evOMSplValue like every other script here.
                strTempLink = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.str=document.getElementById('HDNROI').value;objAdd=window.showModalDialog('/Includes/UL_ROI.aspx',argobject, 'dialogHeight:325px; dialogWidth:700px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;');&lt;/script&gt;"
                objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)
                StrApp(0) = "-1"
            ElseIf Ctrl = "BTNintparam" And EventName = "ServerClick" Then
                If strOPRTN <> "V" Then
                    FntaskgroupPB(dsOM)
                    FnTaskGroup(dsOM, "TTNPerdMnth", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "TTNPerdDays", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "BTNROint", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "BTNintparam", "y", IsNewDataRow:=True)
                    FnTaskGroup(dsOM, "BTNMaturityAmt", "y", IsNewDataRow:=True)
                End If
                ' The dialog receives HDNintparameters and, through its callback, writes the
                ' edited parameters back into that field.
                strTempLink = "&lt;script language='javascript'&gt;var objAdd=new Object(); var argobject=new Object();argobject.stroprtntag= ' + strmode + ' ; argobject.str=document.getElementById('HDNintparameters').value; argobject.param='A'; objAdd=window.showModalDialog('/Includes/IntParam.aspx',argobject, 'dialogHeight:515px; dialogWidth:415px; edge:Sunken;directories=no;center: Yes;help: no;scrollbars=no; resizable: No; status: no;toolbar=no;menubar=no;location=no; modal=yes;titlebar=no;',function(objAdd) {document.getElementById('HDNintparameters').value=objAdd.str;});&lt;/script&gt;"
                objBSyGen.FnChngEntColValues(ColnEntVar, "evOMSplValue", strTempLink)
                StrApp(0) = "-1"
            End If
            StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrApp
        Catch
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region "Generic function calls"
    ''' <summary>
    ''' Prepares a blank renewal screen without database access. The branch comes from evBrId and
    ''' the deposit, effective and business dates from evBusnsDt; it returns "-1" with the filled
    ''' message. The Finally block closes whatever connection strUnqID names, since this method
    ''' opens none.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal blnAllowOverride As String = "false") As String()
        Try
            Dim strWaves(2) As String
            Dim dtWaves As New DataTable
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strWaves(0) = "-1"
            strWaves(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strWaves

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String) As String
        ' fn called from the UI for filling the dropdowns
        Try
            dsOM = New DataSet
            Dim dcolValues As New Collection ' Collection for Values of criteria
            Dim dcolxcols As Collection
            Dim dsResult As New DataSet
            dcolxcols = New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strScreenID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strUnqID = strUsrID & strMnuID & strDatetime
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)
            If purpose = "SplRt" Or purpose = "pchrge" Then
                dcolxcols.Add("@P_PrdID")
                dcolValues.Add(dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"))
            End If

            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, dcolValues, dcolxcols)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends or overwrites one UI instruction row in TBLOMTASK for control CtlID. With
    ''' IsNewDataRow a row is always added, because ctr becomes Count and the check below always
    ''' holds. Without it the last row is overwritten, which needs at least one row to exist.
    ''' Omitted flags are written as empty strings.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
            ByVal CtlID As String, _
            Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
            Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, _
            Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim ctr As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                ctr = ctr + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= ctr Then
                    Dim dr_task As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr_task)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(ctr).Item("CTLID") = CtlID
            ' A Char left at Nothing compares equal to Nothing, so an omitted flag takes the Else
            ' branch and sets that column to "".
            If Not (yRnEnable = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("ENABLE") = ""
            End If
            If Not (yRnVisible = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("VISIBLE") = ""
            End If
            If Not (yRnReadOnly = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("READONLY") = ""
            End If
            If Not (yRnRowHide = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("ROWHIDE") = ""
            End If
            If Not (yRnClearCtl = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("CLEARCTL") = ""
            End If
            If Not (FocusToCtlID = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(ctr).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Protected Function"
    ' Protected/Private functions called from the above procedures
    ' If TxnFlg = "N" then strUnqID is the local Variable
    Public Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        ' Routes loads of stored records. "V" and "M" pass objBL key validation and then load
        ' through FnFetchDetls; "G", "U" and "H" go straight to FnFetchHDU. The tag comes from the
        ' strOPRTN field set by the caller, not from the XML re-parsed here.
        Dim strFnList(2) As String
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN
                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = _XMLSchema
                    strFnList = objBL.FnKeyvaldtn(strUnqID, XMLStr) ''View BL
                    If strFnList(0) = "-1" Then
                        strFnList = FnFetchDetls(strUnqID, XMLStr)
                    End If
                Case "G", "U", "H"
                    objBL.ScrXmlSchema = XMLSchema
                    strFnList = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return strFnList
        Catch
            Throw
        Finally
            ' Closes the connection on every exit; FnFetchFrmDB's own Finally closes it again
            ' afterwards.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Opens the connection for a save and routes it. "NC", "MC" and "GC" go to FnInsUpdDepMst
    ''' after the schemas are handed to objBL, "A" goes to FnApprove and "R" to FnReject. It relies
    ''' on strOPRTN having been set by FnSetToDB.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strConf(2) As String
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strUsrID & strMnuID & (strDatetime)
            strConn = objBConfg.GetCnStr()
            objTxn.FuncCreateConnection(strUnqID, strConn)

            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlCaption = _XMLSchema
                objBL.ScrXmlSchema = XMLSchema
                strConf = FnInsUpdDepMst(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "A" Then

                strConf = FnApprove(strUnqID, XMLStr, AllowOverride)


            ElseIf strOPRTN = "R" Then

                strConf = FnReject(XMLStr, AllowOverride)
            End If
            Return strConf

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves a new or modified renewal in one transaction. It fixes the account ID and recomputes
    ''' the maturity amount. It stamps approval fields by whether a checker is required, runs
    ''' business-rule validation and writes through FnAutoRenewal or FnAutoRenewalApp. It saves the
    ''' account interest parameters, queues the record when approval is needed and deletes the draft
    ''' for "GC". It commits on "-1" and otherwise rolls back.
    ''' </summary>
    Private Function FnInsUpdDepMst(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim OdDate As String
        Dim stroprtnID As String
        Try
            Dim dsComp, dsTemp, DsMain, dsCust As New DataSet
            Dim dsOld, dsp, dsHist As DataSet
            Dim dsAcct As New DataSet
            Dim DS, dsDemand As DataSet
            Dim dtTemp As DataTable
            Dim IntLoop, intNewMatAmt, intOldMatAmt As Integer
            Dim strAppr, strAccountID As String
            Dim StrChkApp() As String
            Dim strBrid, strXml, strdepamt As String
            Dim StrMatAmt() As String
            Dim strIntRateType As String
            Dim StrApp() As String
            Dim strCaption, stroldacctid As String
            Dim StrAccdet(), StrOProt() As String
            Dim strOverdueprin As String
            Dim strRet(2) As String
            StrChkApp = New String(2) {}
            StrApp = New String(2) {}
            dtTemp = New DataTable
            StrAccdet = New String(2) {}
            dsHist = New DataSet
            dsOld = New DataSet
            dsComp = New DataSet
            StrOProt = New String(2) {}
            dsp = New DataSet
            dsDemand = New DataSet
            DS = New DataSet

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAccountID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("Acctid")
            stroldacctid = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strBrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid
            ' HDU_PK_ID is the draft key for "GC"; FnDeleteDraft removes that draft once the save
            ' succeeds.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
            strTxnFlg = "Y"
            ' The MatAmt captured before recalculation is compared with the new one to tell the
            ' user of a change. Both are Integer, so amounts are rounded first.
            dsOld = dsOM.Copy()
            intOldMatAmt = dsOld.Tables("DEP_tDepAcctMst").Rows(0).Item("MatAmt")
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' SetNextValue commits the proposed ID. If the sequence had already moved past it,
                ' the returned ID differs and the user gets P010 with the new number. Example: the
                ' screen proposed 0045 and the sequence returns 0046, so AcctID becomes 0046.
                strAccountID = FnSetID(strUnqID, strAccountID, dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdId"), strBrid)
                If dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") <> strAccountID Then
                    dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") = strAccountID
                    strCaption = clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "AcctID")
                    strCaption = clsXMLMessage.FnAssgnMsgParam(strCaption & "|" & strCaption, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strCaption & " : " & strAccountID)
                End If
            End If
            ' The queue key uses the current PrdID and the old account, the same key FnFetchDetls,
            ' FnApprove and FnReject build for this record.
            strScrMVal = strBrid & "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strAccountID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            ' Reset before the save, so an earlier penalty value on the screen is not stored.
            dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("RenwlPenalAmt") = 0
            ' Server-side recalculation. A "0" answer returns the error without a commit, and
            ' Finally closes the connection.
            StrMatAmt = fnCalMaturityAmt(dsOM, strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), stroldacctid, strBrid, strBusnsdt, StrErrMsg)
            If StrMatAmt(0) <> "0" Then
                dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatAmt") = StrMatAmt(1)
            Else
                strRet(0) = StrMatAmt(0)
                StrErrMsg = StrMatAmt(1)
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strRet
            End If
            FntaskgroupPB(dsOM)
            If dsOM.Tables("DEP_tDepAcctMst").Columns.Contains("MatAmt") Then
                intNewMatAmt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatAmt")
            Else
                intNewMatAmt = 0
            End If
            ' Example: a stored 11,860.40 rounds to 11,860 and a recomputed 11,861.00 stays
            ' 11,861, so P010 reports the new MatAmt. A change that rounds to the same whole
            ' number goes unreported.
            If intNewMatAmt <> intOldMatAmt Then
                strCaption = clsXMLMessage.FnReadCaption(_XMLSchema, "DEP_tDepAcctMst", "MatAmt")
                strCaption = clsXMLMessage.FnAssgnMsgParam(strCaption & "|" & strCaption, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", (strCaption & " : ") + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("MatAmt"))
            End If
            ' Stamps go on a copy, so dsOM, which is returned to the client and queued for
            ' approval, keeps the screen's own fields.
            DsMain = dsOM.Copy()
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' A "0" answer is treated as no approver needed, and the record is stamped
                ' approved by "Auto" at once. Otherwise it is saved pending, with SENDTOEDIT "Y"
                ' and no approver. strAppr records which case applied.
                StrChkApp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrChkApp(0) = "0" Then
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTAPPRVDBY", "Auto")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTAPPRVDDT", strDatetime)
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "CRTDDT", strDatetime)
                    strAppr = "Y"
                Else
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTAPPRVDBY", "")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTAPPRVDDT", "")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "APPROVE", "N")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "SENDTOEDIT", "Y")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "CRTDBY", strUsrID)
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "CRTDDT", strDatetime)
                    strAppr = "N"
                End If
                strXml = objTTDepr.FnDSToXML(DsMain)
                ' Validation runs on the stamped copy. A "0" rolls back and returns the rule
                ' messages with dsOM.
                StrApp = objbr.FnBrValidation(strMnuID, strXml, strOPRTN, strUnqID, strLang, AllowOverride, _XMLSchema, strLogDt, strUsrID, "", "")
                If StrApp(0) = "0" Then
                    StrErrMsg = StrApp(1)
                    StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                    Return StrApp
                End If
                ' Writes the stamped copy. On success the message is P006 when the record awaits
                ' approval and P020 when it was approved automatically. StrApp(2) carries strAppr
                ' in the first case.
                StrApp = objDAL.FnAutoRenewal(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsMain, StrErrMsg), "", True)
                If StrApp(0) = "-1" Then
                    If StrChkApp(0) = "-1" Then
                        StrApp(0) = "-1"
                        StrApp(2) = strAppr
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTTDepr.FNReadResource("P006", strLang, "MSG"))
                    Else
                        StrApp(0) = "-1"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objTTDepr.FNReadResource("P020", strLang, "MSG"))
                    End If
                Else
                    ' A failed renewal save rolls back and returns "0", as a failed validation does.
                    StrErrMsg = StrApp(1)
                    StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                    Return StrApp
                End If
                ' The account's interest parameters come from TBLCONTROL.intparameters. They get
                ' the same approval stamps as the master record, are converted back to element
                ' format, and are inserted together with the renewal product's parameters.
                dt = dsOM.Tables("TBLCONTROL").Copy()
                dsparam.Tables.Add(dt)
                strparam = dsparam.Tables("TBLCONTROL").Rows(0).Item("intparameters")
                dsparam = objTTDepr.FnXMLToDS(strparam)
                If StrChkApp(0) = "0" Then
                    FnAssignToDS(dsparam, "LstApprvdBy", "Auto")
                    FnAssignToDS(dsparam, "LstApprvdDt", strDatetime)
                    FnAssignToDS(dsparam, "Approve", "Y")
                    FnAssignToDS(dsparam, "Reject", "N")
                    FnAssignToDS(dsparam, "SendToEdit", "N")
                    FnAssignToDS(dsparam, "CrtdDt", strDatetime)
                    FnAssignToDS(dsparam, "CrtdBy", strUsrID)
                Else
                    FnAssignToDS(dsparam, "LstApprvdBy", "")
                    FnAssignToDS(dsparam, "LstApprvdDt", "")
                    FnAssignToDS(dsparam, "Approve", "N")
                    FnAssignToDS(dsparam, "Reject", "N")
                    FnAssignToDS(dsparam, "SendToEdit", "Y")
                    FnAssignToDS(dsparam, "CrtdDt", strDatetime)
                    FnAssignToDS(dsparam, "CrtdBy", strUsrID)
                End If
                Dim strRPrdID As String = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdId")
                strparam = objTTDepr.FnXMLInEltFrmt(dsparam)
                StrApp = objparam.FnGetPrdIntParam(strUnqID, strRPrdID, "", "")
                Dim dsPrdParam As New DataSet
                dsPrdParam = objTTDepr.FnXMLToDS(StrApp(1))
                Dim strPrdParam As String = objTTDepr.FnDSToXML(dsPrdParam)
                strIntRateType = dsPrdParam.Tables(0).Rows(0).Item("IntRateType")
                StrApp = objparam.FnInsActIntParam(strUnqID, strBrid, strRPrdID, strparam, strPrdParam, strAccountID, strAppr)
                dsAcct = dsOM.Copy()
                strdepamt = dsOM.Tables(0).Rows(0).Item("DepAmt")
                ' Reads the old account's maturity. OdDate, the day before it, is the single date
                ' given to the DEMAND interest routine for the old account.
                StrAccdet = objDAL.FnsDEPSelAcctMst(strUnqID, "N", strMnuID, strBrid, strprid, stroldacctid)
                If StrAccdet(0) = "-1" Then
                    dsAcct = objTTDepr.FnXMLToDS(StrAccdet(1))
                    GDate = Convert.ToDateTime(dsAcct.Tables(0).Rows(0).Item("MatDt"), Cinfo)
                    OdDate = FormatDateTime(DateAdd(DateInterval.Day, -1, GDate), DateFormat.ShortDate)
                End If
                dsDemand = ObjDepAccInt.FnIntRoutineOnSCR(strUnqID, "DEMAND", strBrid, strprid, stroldacctid, OdDate, OdDate, OdDate, strUsrID, 0)
                ' With IsODReq Y the overdue principal is looked up as in fnCalODInterest, taking
                ' the last row with OptnTypeID 2.
                If dsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y" Then
                    StrOProt = objDAL.FnSeloprtnID(strUnqID, strprid)
                    If StrOProt(0) = "-1" Then
                        dsp = objTTDepr.FnXMLToDS(StrOProt(1))
                        stroprtnID = dsp.Tables(0).Rows(0).Item("oprtnID")
                    End If
                    DS = objTTDepr.FnXMLToDS(ObjApprptn.FnGetODAmt(strUnqID, stroldacctid, strprid, strBrid, stroprtnID, strBusnsdt, strBusnsdt, "CLOSURE"))
                    For IntLoop = 0 To DS.Tables(0).Rows.Count - 1
                        If DS.Tables(0).Rows(IntLoop).Item("OptnTypeID") = 2 Then
                            strOverdueprin = DS.Tables(0).Rows(IntLoop).Item("OverDueAmt")
                        End If
                    Next
                End If
            End If
            ' StrApp here holds the result of the interest-parameter insert. A "0" from draft
            ' deletion appends Err007, skips the queue step and leads to the rollback below.
            If strOPRTN = "GC" And StrApp(0) = "-1" Then
                StrApp = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                If StrApp(0) = "0" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err007", "Error", objTTDepr.FNReadResource("Err007", strLang, "MSG"))
                Else
                    StrApp(1) = StrErrMsg
                End If
            ElseIf strOPRTN = "MC" Then
                ' In modify mode without a checker, the change is stamped approved and saved
                ' through objARC at once. With a checker the stored renewal is only marked
                ' (SendToEdit, LstModBy, LstModDt), and the change is queued below.
                StrChkApp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrChkApp(0) = "0" Then
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "SENDTOEDIT", "N")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTMODDT", strDatetime)
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTMODBY", strUsrID)
                    StrApp = objARC.FnAutoRenewal(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsMain, StrErrMsg), "Y", True)
                    StrErrMsg = StrApp(1)
                    strAppr = StrApp(2)
                Else
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "SENDTOEDIT", "Y")
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTMODDT", strDatetime)
                    FnAssignDS(DsMain, "DEP_tDepAcctMst", "LSTMODBY", strUsrID)
                    StrApp = objDAL.FnAutoRenewalApp(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsMain, StrErrMsg), "N", True)
                End If
                ' For "MC" the business-rule check runs after the write. Because the write is in
                ' the same transaction, a failure here rolls it back.
                strXml = objTTDepr.FnDSToXML(DsMain)
                StrApp = objbr.FnBrValidation(strMnuID, strXml, strOPRTN, strUnqID, strLang, AllowOverride, _XMLSchema, strLogDt, strUsrID, "", "")
                If StrApp(0) = "0" Then
                    StrErrMsg = StrApp(1)
                    StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    objTxn.FuncRollbackTransaction(strUnqID)
                    objTxn.FuncCloseConnection(strUnqID)
                    Return StrApp
                End If
            End If
            ' After a successful write, a record that needs approval is placed in the unauthorized
            ' queue through FnSetUnAuthorize, using the screen dataset dsOM rather than the
            ' stamped copy. Without a checker the result is simply "-1".
            If StrApp(0) = "-1" Then
                StrApp = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrApp(0) = "-1" Then
                    StrApp = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsOM), strUnqID, strOPRTN, strDatetime, strUsrID)
                    ' For a new renewal awaiting approval, the reply's second element becomes the
                    ' accumulated StrErrMsg.
                    If strOPRTN = "NC" And StrChkApp(0) = "-1" Then
                        StrApp(1) = StrErrMsg
                    End If
                Else
                    StrApp(0) = "-1"
                End If
                ' A modification that got this far successfully adds P001; a failed queue insert
                ' adds Err009 and is rolled back below.
                If strOPRTN = "MC" And StrApp(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTTDepr.FNReadResource("P001", strLang, "MSG"))
                    StrApp(1) = StrErrMsg
                End If
                If StrApp(0) = "0" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err009", "Error", objTTDepr.FNReadResource("Err009", strLang, "MSG"))
                End If
            End If
            If StrApp(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strRet(0) = "-1"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strRet(0) = "0"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return strRet
        Catch
            ' Rolls back and closes when strTxnFlg is "Y"; Finally closes the connection in every
            ' case.
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Loads a stored renewal for "V" or "M". For "M" a pending edit in the unauthorized queue is
    ''' preferred. Otherwise the master row comes from FnsDEPSelAcctRenwal and is combined with the
    ''' screen's own control, definition, task and balance tables. Record-status values go back
    ''' through the entity collection. The final first element is "-1", or "0" with P019 or P010.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Dim tbl_Temp, tbl_TempDef, tbl_Task, tbl_AcctBaln, tbl_Main As DataTable
        Dim dsDet, dsStruc, dsHdn, dsTrans As New DataSet
        Dim strBrId, strPrdId, strAccountID, stroldacctid As String
        Dim strRet(2), strRet1(2) As String
        Dim strAccparam(2) As String

        Try
            tbl_Main = New DataTable("DEP_tDepAcctMst")
            tbl_Temp = New DataTable("TBLCONTROL")
            tbl_TempDef = New DataTable("TBLCONTROLDEF")
            tbl_Task = New DataTable("TBLOMTASK")
            tbl_AcctBaln = New DataTable("DEP_tAcctBaln")


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strTxnFlg = "Y"
            strBrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strPrdId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAccountID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            stroldacctid = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strScrMVal = strBrId + "|" + strPrdId + "|" + stroldacctid
            ' Control tables are copied from the incoming screen before dsOM is rebuilt, so screen
            ' state such as OldAcctID and intparameters survives the reload.
            tbl_Temp = dsOM.Tables("TBLCONTROL").Copy()
            tbl_TempDef = dsOM.Tables("TBLCONTROLDEF").Copy()
            tbl_Task = dsOM.Tables("TBLOMTASK").Copy()
            tbl_AcctBaln = dsOM.Tables("DEP_tAcctBaln").Copy()
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprtnBranch") = stroprbrid

            ' A pending modification under the same key and branch wins; FnChkRtnDS then builds
            ' dsOM from the queued XML.
            If strOPRTN = "M" Then
                strRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                If strRet(0) = "-1" Then
                    strRet = FnChkRtnDS(objTTDepr.FnXMLToDS(strRet(1)), XMLstr, strOPRTN)
                End If
            End If
            ' Reads the stored record for every tag except "M", and for "M" only when the queue
            ' lookup answered "0".
            If (((strOPRTN <> "M")) OrElse ((strOPRTN = "M") And (strRet(0) = "0"))) Then
                strRet = objDAL.FnsDEPSelAcctRenwal(strUnqID, strOPRTN, strMnuID, strBrId, strPrdId, stroldacctid)
                If strRet(0) = "-1" Then
                    dsDet = objTTDepr.FnXMLToDS(strRet(1))
                    tbl_Main = dsDet.Tables("DEP_tDepAcctMst").Copy()
                    tbl_Main.TableName = "DEP_tDepAcctMst"

                    Dim strCusID, stroldamt, strisod, strRenAcctID As String
                    ' The stored renewal's amount becomes OldDepAmt, and its IsODReq and AcctID
                    ' replace the screen's values.
                    strCusID = dsDet.Tables("DEP_tDepAcctMst").Rows(0).Item("CusID")
                    stroldamt = dsDet.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
                    strisod = dsDet.Tables("DEP_tDepAcctMst").Rows(0).Item("IsODReq")
                    strRenAcctID = dsDet.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")


                    If strRet(0) = "-1" Then

                        dsOM = New DataSet

                        dsOM.Tables.Add(tbl_Main)
                        dsOM.Tables.Add(tbl_Temp)
                        dsOM.Tables.Add(tbl_Task)
                        dsOM.Tables.Add(tbl_TempDef)
                        dsOM.Tables.Add(tbl_AcctBaln)


                        dsOM.DataSetName = "DETAIL"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("OldDepAmt") = stroldamt
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = strisod
                        dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID") = strRenAcctID

                        ' The displayed rate is read for the current product and DepDt with zero
                        ' term and amount, with the same ROI handling as for a new renewal.
                        strIntRate = objparam.FnGetROI(strUnqID, strPrdId, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepDt"), "0", "0", "0", "0", "", "", "")
                        If strIntRate(0) = -1 Then
                            dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1))
                            HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)

                            If dsIntRate.Tables.Count > 0 Then
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                            Else
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                            End If
                        Else
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                        End If
                        strRet(0) = "-1"
                        objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                        ' Fills the entity collection with the record's status for the queue key
                        ' and operating branch.
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, stroprbrid, "Y", "N")
                        strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                End If
            End If
            Dim dsStr As New DataSet
            If strOPRTN = "M" Then
                ' For "M" the modified-status, modifier and modification date are sent back. When
                ' the status cannot be read, V015 is added and the reply rebuilt.
                strRet = objDAL.FnFetchRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID"))
                If strRet(0) = "-1" Then
                    dsStr = objTTDepr.FnXMLToDS(strRet(1))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStr.Tables(0).Rows(0).Item("SendToEdit"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStr.Tables(0).Rows(0).Item("LstModBy"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStr.Tables(0).Rows(0).Item("LstModDt"))
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V015", "VALIDATION", objTTDepr.FNReadResource("V015", strLang, "MSG"))
                    strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strRet1(1) = strRet(1)
                End If
            End If

            If strOPRTN <> "V" And strOPRTN <> "M" Then
                ' DisableAll "Y" locks the screen, and enable rows follow for the term fields and
                ' the rate, parameter and maturity buttons.
                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("DisableAll") = "Y"
                FnTaskGroup(dsOM, "TTNPerdMnth", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "TTNPerdDays", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "BTNROint", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "BTNintparam", "y", IsNewDataRow:=True)
                FnTaskGroup(dsOM, "BTNMaturityAmt", "y", IsNewDataRow:=True)
                FntaskgroupPB(dsOM)

            End If
            If strOPRTN = "V" Then
                ' View shows only approved renewals. Approve "Y" keeps "-1", anything else becomes
                ' "0" and gets P019 below, and a failed status read returns at once with P019.
                strRet = objDAL.FnFetchViewRecStatus(strUnqID, dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID"), dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID"), stroldacctid)
                If strRet(0) = "-1" Then
                    dsStr = objTTDepr.FnXMLToDS(strRet(1))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStr.Tables(0).Rows(0).Item("SendToEdit"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStr.Tables(0).Rows(0).Item("LstModBy"))
                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStr.Tables(0).Rows(0).Item("LstModDt"))
                    If dsStr.Tables(0).Rows(0).Item("Approve") = "Y" Then
                        strRet(0) = "-1"
                    Else
                        strRet(0) = "0"
                    End If
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                    strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    strRet1(1) = strRet(1)
                    Return strRet1
                End If
            End If

            ' Maps the outcome to the reply: "-1" passes, while "0" in view mode and "6" produce
            ' messages and "0".
            If strRet(0) = "-1" Then
                strRet1(0) = "-1"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strRet1(1) = strRet(1)
            ElseIf strRet(0) = "0" And strOPRTN = "V" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                strRet1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strRet1(0) = "0"
            ElseIf strRet(0) = "6" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTTDepr.FNReadResource("P010", strLang, "MSG"))
                strRet1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strRet1(0) = "0"
            End If

            Return strRet1
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Approves a queued renewal. The queue's FnApprove returns the queued screen XML plus the
    ''' approver's grid edits, which are laid over the master record, validated and written. Then
    ''' the interest parameters and rate details are updated, the CLSWODINTUPD routine runs when
    ''' IsODReq is Y, and the queue entry is removed. Everything runs in one transaction committed
    ''' only on "-1".
    ''' </summary>
    Public Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strIntRateType As String
        Dim strConterr As String
        Dim stroprtnID As String
        Dim strOverdueprin As String
        Try
            Dim dsComp, dsapp, dsmain, dscmain, dsm, dsc, dsIRUT As DataSet
            dsmain = New DataSet
            dsapp = New DataSet
            dsComp = New DataSet
            dscmain = New DataSet
            dsm = New DataSet
            Dim intjj, IntLoop As Integer
            Dim strdepamt, strlstappby, strlstappdt, strbrid, strXml, strCcyID, strperioday, strIntDev As String
            Dim StrApp() As String
            Dim strperiodmnth, stroldacctid, strdepEffdt, strintdevper As String
            Dim StrMsgApp(2) As String
            StrApp = New String(2) {}
            dsAddress = New DataSet
            dsc = New DataSet
            dsIRUT = New DataSet
            ' These reads happen before the XML is re-parsed, so they come from dsOM as FnSetToDB
            ' loaded it from the same message.
            stroldacctid = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            Dim strRPrdID As String = dsOM.Tables("TBLCONTROL").Rows(0).Item("RPrdId")
            strbrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Rebuilt from fields set by FnSetToDB and FnConfirm, so it matches the connection
            ' FnConfirm opened.
            strUnqID = strUsrID & strMnuID & (strDatetime)
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal = strScrMVal + dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strprid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAcctid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("Acctid")
            strbrid = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
            strCcyID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctCyID")
            strIntDev = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDev")
            strintdevper = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("IntDevPerc")
            Dim strPrdSplRateID As String = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdSplRateID")
            strdepEffdt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepEffDt")
            strperiodmnth = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdMnth")
            strperioday = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PerdDays")
            strdepamt = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("DepAmt")
            strTxnFlg = "Y"
            Dim dsdep, dsPrdParam As DataSet
            Dim dtdep As DataTable
            Dim strPrdParam, strintparam As String
            Dim dsIRU, DsODAmt, dsIRC, dsp As DataSet
            Dim StrOProt() As String

            With objUnAuth
                ' A "1" means the queued record was handed over for approval. Its first column
                ' holds the screen XML as queued, and the other columns hold approval fields.
                StrApp = .FnApprove(strUnqID, strMnuID, strScrMVal, stroprbrid, strUsrID, strDatetime)
                If StrApp(0) = "1" Then
                    dsapp = objTTDepr.FnXMLToDS(StrApp(1))
                    ' The queued screen XML becomes dsOM, so the reply and later reads use the
                    ' record as submitted.
                    dsmain = objTTDepr.FnXMLToDS(dsapp.Tables(0).Rows(0).Item(0))
                    ' Approver and approval date from the queue answer are passed on to
                    ' FnINSRateDetl_REW.
                    strlstappby = dsapp.Tables(0).Rows(0).Item("LSTAPPRVDBY")
                    strlstappdt = dsapp.Tables(0).Rows(0).Item("LSTAPPRVDDT")

                    dsOM = dsmain.Copy()
                    dscmain = dsmain.Copy()

                    'For those fields for which user has updated the values in Unauthorized Grid
                    For IntLoop = 1 To dsapp.Tables(0).Columns.Count - 1
                        ' Columns from the second on are copied onto the master row as strings;
                        ' FnAssignDS adds each as a new column.
                        FnAssignDS(dscmain, "DEP_tDepAcctMst", dsapp.Tables(0).Columns(IntLoop).ToString(), CStr(dsapp.Tables(0).Rows(0).Item(IntLoop)))
                    Next
                    FnAssignDS(dscmain, "DEP_tDepAcctMst", "APPROVE", "Y")
                    FnAssignDS(dscmain, "DEP_tDepAcctMst", "REJECT", "N")
                    FnAssignDS(dscmain, "DEP_tDepAcctMst", "SENDTOEDIT", "N")

                    strXml = objTTDepr.FnDSToXML(dscmain)

                    StrApp = objbr.FnBrValidation(strMnuID, strXml, strOPRTN, strUnqID, strLang, AllowOverride, _XMLSchema, strLogDt, strUsrID, "", "")
                    If StrApp(0) = "0" Then
                        StrErrMsg = StrApp(1)
                        StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUnqID)
                        objTxn.FuncCloseConnection(strUnqID)
                        Return StrApp
                    End If

                    ' Writes the approved record with flag "Y"; only a "-1" continues to the
                    ' interest-parameter update.
                    StrApp = objDAL.FnAutoRenewalApp(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dscmain, StrErrMsg), "Y", True)

                    ''*****Update the Interest Parameters***************
                    If StrApp(0) = "-1" Then
                        dsdep = New DataSet
                        dtdep = New DataTable
                        dtdep = dsOM.Tables("TBLCONTROL").Copy
                        dsdep.Tables.Add(dtdep)
                        strintparam = dsdep.Tables("TBLCONTROL").Rows(0).Item("intparameters")
                        ' The account interest parameters are taken from the queued intparameters,
                        ' given the approval grid's values, and written back with FnUpdActIntParam
                        ' under the renewal product.
                        dsdep = objTTDepr.FnXMLToDS(strintparam)

                        '*********Update the Interest Structure Details with User entered Field Values**********
                        For intjj = 1 To dsapp.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsdep, dsapp.Tables(0).Columns(intjj).ToString(), CStr(dsapp.Tables(0).Rows(0).Item(intjj)))
                        Next
                        strintparam = objTTDepr.FnXMLInEltFrmt(dsdep)

                        StrApp = objparam.FnGetPrdIntParam(strUnqID, strRPrdID, "", "")
                        dsPrdParam = New DataSet
                        dsPrdParam = objTTDepr.FnXMLToDS(StrApp(1))
                        strPrdParam = objTTDepr.FnDSToXML(dsPrdParam)
                        strIntRateType = dsPrdParam.Tables(0).Rows(0).Item("IntRateType")
                        ' Passes the operation tag and "Y" with the element-format parameters and
                        ' the product's own parameter XML.
                        StrApp = objparam.FnUpdActIntParam(strUnqID, strbrid, strRPrdID, strintparam, strPrdParam, strAcctid, strOPRTN, "Y")
                    End If

                    '*******Update the Interest intervals based on updated interest parameters with Interest Calculation Routine
                    If StrApp(0) = "-1" Then
                        ' Reads rate details for the renewal product, currency and effective date
                        ' in "CRDT" mode. On "1" the header table gets the approval values and
                        ' stamps and is re-added after the detail table, so the XML sent on lists
                        ' IRDET before IRHDR. Any other answer is treated as nothing to update and
                        ' counts as success.
                        StrApp = objDAL.FnGetROI_REW(strUnqID, strRPrdID, strCcyID, "CRDT", strdepEffdt)

                        If StrApp(0) = "1" Then
                            dsIRUT = objTTDepr.FnXMLToDS(StrApp(1))
                            dsIRUT.Tables(0).TableName = "IRHDR"
                            dsIRUT.Tables(1).TableName = "IRDET"
                            dt = dsIRUT.Tables(0).Copy
                            dsIRU = New DataSet
                            dsIRUT.Tables.Remove("IRHDR")
                            dsIRU.Tables.Add(dt)


                            For intjj = 1 To dsapp.Tables(0).Columns.Count - 1
                                FnAssignToDS(dsIRU, dsapp.Tables(0).Columns(intjj).ToString(), CStr(dsapp.Tables(0).Rows(0).Item(intjj)))
                            Next

                            FnAssignToDS(dsIRU, "Approve", "Y")
                            FnAssignToDS(dsIRU, "Reject", "N")
                            FnAssignToDS(dsIRU, "SendToEdit", "N")
                            FnAssignToDS(dsIRU, "CrtdDt", strDatetime)
                            FnAssignToDS(dsIRU, "CrtdBy", strUsrID)
                            dt = dsIRU.Tables(0).Copy
                            dsIRUT.Tables.Add(dt)
                            Xmlstr = objTTDepr.FnDSToXML(dsIRUT)

                            StrApp = objDAL.FnINSRateDetl_REW(strUnqID, Xmlstr, strbrid, strRPrdID, strAcctid, strCcyID, strIntDev, strintdevper, strPrdSplRateID, strIntRateType, strdepEffdt, "0", strperiodmnth, strperioday, strdepamt, strlstappdt, strlstappby)
                            ' With IsODReq Y the overdue principal is read as in fnCalODInterest
                            ' and passed to the interest routine in CLSWODINTUPD mode for the old
                            ' account on the business date.
                            If dsOM.Tables("TBLCONTROL").Rows(0).Item("IsODReq") = "Y" Then
                                dsIRC = New DataSet
                                DsODAmt = New DataSet
                                StrOProt = New String(2) {}
                                dsp = New DataSet
                                StrOProt = objDAL.FnSeloprtnID(strUnqID, strprid)
                                If StrOProt(0) = "-1" Then
                                    dsp = objTTDepr.FnXMLToDS(StrOProt(1))
                                    stroprtnID = dsp.Tables(0).Rows(0).Item("oprtnID")
                                End If
                                DsODAmt = objTTDepr.FnXMLToDS(ObjApprptn.FnGetODAmt(strUnqID, stroldacctid, strprid, strbrid, stroprtnID, strBusnsdt, strBusnsdt, "CLOSURE"))
                                For IntLoop = 0 To DsODAmt.Tables(0).Rows.Count - 1
                                    If DsODAmt.Tables(0).Rows(IntLoop).Item("OptnTypeID") = 2 Then
                                        strOverdueprin = DsODAmt.Tables(0).Rows(IntLoop).Item("OverDueAmt")
                                    End If
                                Next
                                dsIRC = ObjDepAccInt.FnIntRoutineOnSCR(strUnqID, "CLSWODINTUPD", strbrid, strprid, stroldacctid, strBusnsdt, strBusnsdt, strBusnsdt, strUsrID, strOverdueprin)
                            End If
                        Else
                            StrApp(0) = "-1"
                        End If
                    End If

                    ' Removing the queue entry is the last step. Its failure gives E001 and rolls
                    ' back everything above.
                    If StrApp(0) = "-1" Then
                        StrApp = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stroprbrid)
                        If StrApp(0) = "-1" Then
                            strConterr = "P003"
                        Else
                            strConterr = "E001"
                        End If
                    Else
                        strConterr = "E001"
                    End If

                ElseIf StrApp(0) = "2" Then
                    ' Other result codes from the queue are refusals, reported with their own
                    ' messages; they answer "0" and roll back, with nothing written.
                    strConterr = "P014"
                    StrApp(0) = "0"
                ElseIf StrApp(0) = "3" Then
                    strConterr = "P007"
                    StrApp(0) = "0"
                ElseIf StrApp(0) = "4" Then
                    strConterr = "Prc010"
                    StrApp(0) = "0"
                ElseIf StrApp(0) = "5" Then
                    strConterr = "P008"
                    StrApp(0) = "0"
                End If
            End With

            ' The chosen message is appended for every outcome before the commit or rollback.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strConterr, "PROCESS", objTTDepr.FNReadResource(strConterr, strLang, "MSG"))
            If StrApp(0) = "-1" Then
                StrMsgApp(0) = "-1"

                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrMsgApp(0) = "0"

                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            StrMsgApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrMsgApp
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Rejects a queued renewal. The queue's FnReject marks the entry, then FnsDEPUpdAcctMstReject
    ''' updates the master from the screen dataset; a "0" from the queue skips that update. "-1"
    ''' commits with P004; otherwise Err006 and rollback.
    ''' </summary>
    Public Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim DSReject, DsOmd As New DataSet
            Dim StrApp(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"

            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal += dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            strUnqID = strUsrID & strMnuID & (strDatetime)
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
            strTxnFlg = "Y"
            StrApp = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, stroprbrid)
            If StrApp(0) = "0" Then

            Else
                Dim DsMain As New DataSet

                Dim dsCmain As New DataSet
                DsMain = dsOM.Copy()
                StrApp = objDAL.FnsDEPUpdAcctMstReject(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, DsMain, StrErrMsg), AllowOverride)

                StrErrMsg = StrApp(1)
            End If
            If StrApp(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUnqID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUnqID)
            End If

            ' Closed before the reply is built; the Finally block closes it again.
            objTxn.FuncCloseConnection(strUnqID)
            StrApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrApp
        Catch
            If strTxnFlg = "Y" Then

                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen dataset as a draft under the menu and queue key. An empty HDU_PK_ID
    ''' inserts a new draft, and a filled one updates that draft. "-1" commits with P005; otherwise
    ''' rollback with Err004.
    ''' </summary>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()
        Dim strSetDraf(2) As String
        Dim strWrkflwXML As String
        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema) ' Fills the Collection(s) from inbound XML
            ' Serialized before any change, so the draft is the screen as sent.
            strWrkflwXML = objTTDepr.FnDSToXML(dsOM)
            strScrMVal = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID") + "|"
            strScrMVal += dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID") + "|"
            strScrMVal += dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr()
            strUnqID = strUsrID & strMnuID & (strDatetime)
            objTxn.FuncCreateConnection(strUnqID, strConn)
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
            strTxnFlg = "Y"
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            With objDrafts
                If strKeyID = "" Then
                    strSetDraf = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, stroprbrid, "", strWrkflwXML, strUsrID, strDatetime)
                Else
                    strSetDraf = .FnUpdateDraft(strUnqID, strKeyID, "", strWrkflwXML, strUsrID, strDatetime)
                End If
            End With

            If strSetDraf(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"))
                strSetDraf(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err004", "Error", objTTDepr.FNReadResource("Err004", strLang, "MSG"))
                strSetDraf(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If

            objTxn.FuncCloseConnection(strUnqID)
            Return strSetDraf
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Loads a record by the key in HDU_PK_ID: "G" from drafts and "U" from the unauthorized queue,
    ''' both through FnChkRtnDS, and "H" from renewal history rebuilt with the screen's control
    ''' tables. An empty key returns "0", and any result other than "-1" adds V017.
    ''' </summary>
    Public Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim dsDet As DataSet
            Dim tbl_TempDef, tbl_Task, tbl_Temp, tbl_Main As DataTable
            Dim dsStruc, dsAcctParam, dsHist As DataSet
            Dim strAccountID, strBrId, strPrdId As String
            Dim strRet1() As String
            Dim strRet(2) As String
            strRet1 = New String(2) {}
            dsHist = New DataSet
            dsDet = New DataSet
            dsAcctParam = New DataSet
            dsStruc = New DataSet
            tbl_Main = New DataTable("DEP_tDepAcctMst")
            tbl_Temp = New DataTable("TBLCONTROL")
            tbl_TempDef = New DataTable("TBLCONTROLDEF")
            tbl_Task = New DataTable("TBLOMTASK")

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strBrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strPrdId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            strAccountID = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("AcctID")
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            tbl_Temp = dsOM.Tables("TBLCONTROL").Copy()
            tbl_TempDef = dsOM.Tables("TBLCONTROLDEF").Copy()
            tbl_Task = dsOM.Tables("TBLOMTASK").Copy()
            strTxnFlg = "Y"
            stroprbrid = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strRet = objDrafts.FnGetDraft(strUnqID, strKeyID)
                    If strRet(0) = "-1" Then
                        strRet = FnChkRtnDS(objTTDepr.FnXMLToDS(strRet(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "U" Then
                    strRet = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strRet(0) = "-1" Then
                        strRet = FnChkRtnDS(objTTDepr.FnXMLToDS(strRet(1)), XMLstr, strOPRTN)
                    End If
                ElseIf strOPRTN = "H" Then
                    ' For history, takes its master row and recorded OldAcctID, plus the interest
                    ' parameters stored for the link ID found by FnselLnkID. The parameters are
                    ' placed in intparameters as an ITEMDET table in element format.
                    strRet = objDAL.FnsDEPSelRenewalHist(strUnqID, strKeyID)
                    If strRet(0) = "-1" Then
                        dsHist = objTTDepr.FnXMLToDS(strRet(1))
                        tbl_Main = dsHist.Tables("DEP_tDepAcctMst").Copy()
                        Dim dsLnk As DataSet
                        Dim strLnkID As String
                        Dim stroldacctid As String = dsHist.Tables("DEP_tDepAcctMst").Rows(0).Item("OldAcctID")
                        dsLnk = New DataSet
                        dsLnk = objDAL.FnselLnkID(strUnqID, strKeyID)
                        ' The link ID is the first cell of the first row of the lookup result.
                        strLnkID = dsLnk.Tables(0).Rows(0).Item(0)
                        strAccparam = objparam.FnGetHisAcctIntParam(strUnqID, strBrId, strPrdId, strLnkID, strAccountID)
                        If strAccparam(0) = "-1" Then
                            dsAcctParam = objTTDepr.FnXMLToDS(strAccparam(1))
                            dsAcctParam.Tables(0).TableName = "ITEMDET"
                            tbl_Temp.Rows(0).Item("intparameters") = objTTDepr.FnXMLInEltFrmt(dsAcctParam)
                        Else
                            strAccparam(0) = "-1"
                        End If
                        If strRet(0) = "-1" Then
                            dsOM = New DataSet
                            dsOM.Tables.Add(tbl_Main)
                            dsOM.Tables.Add(tbl_Temp)
                            dsOM.Tables.Add(tbl_Task)
                            dsOM.Tables.Add(tbl_TempDef)
                            dsOM.DataSetName = "DETAIL"
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID") = stroldacctid
                            ' The history rate lookup uses the stored effective date and term with
                            ' zero amount.
                            strIntRate = objparam.FnGetROI(strUnqID, strprid, dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("DepEffDt"), "0", dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdMnth"), dsOM.Tables("Dep_tDepAcctMst").Rows(0).Item("PerdDays"), "0", "0", "0", "0")
                            If strIntRate(0) = -1 Then
                                dsIntRate = New DataSet
                                dsIntRate = objTTDepr.FnXMLToDS(strIntRate(1))
                                HDNROI = objTTDepr.FnXMLInAttrFrmt(dsIntRate)
                                If dsIntRate.Tables(0).Rows.Count > 0 Then
                                    If dsIntRate.Tables.Count > 0 Then
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = HDNROI
                                    Else
                                        dsOM.Tables("TBLCONTROL").Rows(0).Item("ROI") = "0.00"
                                    End If
                                End If
                            End If
                            strRet(0) = "-1"
                            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    End If
                End If
            Else
                strRet(0) = "0"
                strRet(1) = XMLstr
            End If
            ' V017 covers an empty key, a missing record and any failed load.
            If strRet(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"))
            End If
            ' Overwrites strRet(1) in every case, including the original XML set for an empty key.
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            objTxn.FuncCloseConnection(strUnqID)
            Return strRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncCloseConnection(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Turns a stored record into the working screen. DS's first cell holds a full screen XML,
    ''' which becomes dsOM. HDU_PK_ID from the incoming screen is kept, so a later draft save
    ''' updates the same draft. An empty inner record gives "0"; an empty DS leaves both elements
    ''' Nothing.
    ''' </summary>
    Public Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Try

            Dim dsTemp As New DataSet
            Dim StrChk, StrUID, strBrId, strPrdId, stroldacctid As String
            Dim strIRet(2) As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strBrId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("BrID")
            strPrdId = dsOM.Tables("DEP_tDepAcctMst").Rows(0).Item("PrdID")
            stroldacctid = dsOM.Tables("TBLCONTROL").Rows(0).Item("OldAcctID")
            strScrMVal = strBrId + "|" + strPrdId + "|" + stroldacctid
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strUnqID = strUsrID & strMnuID & (strDatetime)
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then

                    StrChk = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(StrChk)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy()
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, "", "", "N")
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            ' TXTOldAcctID is not enabled, visible, not read-only, row shown and
                            ' not cleared, so the renewed account cannot be changed on a loaded
                            ' record.
                            FnTaskGroup(dsOM, "TXTOldAcctID", "n", "y", "n", "n", "n", IsNewDataRow:=True)

                            FntaskgroupPB(dsOM)
                            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "Show Grid")
                            strIRet(0) = "-1"
                            strIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strIRet(0) = "0"
                            strIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        strIRet(0) = "0"
                        strIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                End If
            End If
            Return strIRet

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a String column named ItmName to the first table and sets it on every row; an empty
    ''' ItmVal leaves the rows DBNull. The column must not exist yet, because adding a duplicate
    ''' name to a DataTable throws. FnAssignToDSApp is the variant that reuses an existing column.
    ''' </summary>
    Public Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intLoop As Integer
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For intLoop = 0 To DSet.Tables(0).Rows.Count - 1
                If (ItmVal <> "") Then
                    DSet.Tables(0).Rows(intLoop).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same as FnAssignToDS for a named table, except that an empty value is written as "" rather
    ''' than skipped. The column must not already exist.
    ''' </summary>
    Private Function FnAssignDS(ByRef DSet As DataSet, ByVal TableName As String, ByVal ItemName As String, ByVal ItemVal As String)
        Dim intLoop As Integer
        Try
            DSet.Tables(TableName).Columns.Add(ItemName, System.Type.GetType("System.String"))
            For intLoop = 0 To DSet.Tables(TableName).Rows.Count - 1
                DSet.Tables(TableName).Rows(intLoop).Item(ItemName) = ItemVal.ToString()
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one row's value. The column is added only for RowID 0, so callers must start at row 0.
    ''' RowID is a string compared and used as a number.
    ''' </summary>
    Public Function FnAssignToDS1(ByRef DSet As DataSet, _
                        ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As String)
        Try
            If RowID = 0 Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one stamped table, built from strAddsXml and renamed ITEMDET, to dsAdds. For "NC" and
    ''' "GC" it gets auto-approved or pending stamps like the master record, with STATUS "I" on
    ''' every row when strExists is "N" for a new record. "MC" adds modifier and creator stamps, and
    ''' "A" adds only purpose and IDs.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByRef dsAdds As DataSet, ByVal Purp As String, ByVal KeyFldID As String, _
                        ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, _
                        ByVal AccessdBy As String, ByVal Oprtn As String, Optional ByVal strExists As String = "")
        Dim intLoop As Integer
        Dim dsData As New DataSet
        Dim dtTable As New DataTable
        Dim StrStatus(2) As String
        Try

            dsData = objTTDepr.FnXMLToDS(strAddsXml)
            dsData.Tables(0).TableName = "ITEMDET"

            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' Uses the strUnqID and strMnuID fields, so the connection must already be open
                ' under that key.
                StrStatus = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If StrStatus(0) = "0" Then
                    FnAssignToDS(dsData, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsData, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsData, "APPROVE", "Y")
                    FnAssignToDS(dsData, "REJECT", "N")
                    FnAssignToDS(dsData, "SENDTOEDIT", "N")
                    FnAssignToDS(dsData, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsData, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsData, "PURPOSE", Purp)
                    FnAssignToDS(dsData, "ID", KeyFldID)
                    FnAssignToDS(dsData, "SUBID", SubID)
                    If strExists = "N" And strOPRTN = "NC" Then
                        For intLoop = 0 To dsData.Tables(0).Rows.Count - 1
                            dsData.Tables(0).Rows(intLoop).Item("STATUS") = "I"

                        Next
                    End If
                    dtTable = dsData.Tables(0).Copy()
                    dsAdds.Tables.Add(dtTable)
                Else
                    FnAssignToDS(dsData, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsData, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsData, "APPROVE", "N")
                    FnAssignToDS(dsData, "REJECT", "")
                    FnAssignToDS(dsData, "SENDTOEDIT", "Y")
                    FnAssignToDS(dsData, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsData, "CRTDDT", AccessdDt)
                    FnAssignToDS(dsData, "PURPOSE", Purp)
                    FnAssignToDS(dsData, "ID", KeyFldID)
                    FnAssignToDS(dsData, "SUBID", SubID)
                    If strExists = "N" And strOPRTN = "NC" Then
                        For intLoop = 0 To dsData.Tables(0).Rows.Count - 1
                            dsData.Tables(0).Rows(intLoop).Item("STATUS") = "I"

                        Next
                    End If
                    dtTable = dsData.Tables(0).Copy()
                    dsAdds.Tables.Add(dtTable)
                End If

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsData, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsData, "LSTMODDT", AccessdDt)
                FnAssignToDSApp(dsData, "PURPOSE", Purp)
                FnAssignToDSApp(dsData, "ID", KeyFldID)
                FnAssignToDSApp(dsData, "SUBID", SubID)
                FnAssignToDSApp(dsData, "CRTDBY", AccessdBy)
                FnAssignToDSApp(dsData, "CRTDDT", AccessdDt)
                ' For "DepCus" only the row at intLoop, still 0 here, decides whether creator
                ' fields are stamped. Other purposes with strExists "N" check each row.
                If Purp = "DepCus" Then
                    If dsData.Tables(0).Rows(intLoop).Item("STATUS") = "I" Then
                        FnAssignToDS(dsData, "CRTDBY", AccessdBy)
                        FnAssignToDS(dsData, "CRTDDT", AccessdDt)
                        FnAssignToDS(dsData, "PURPOSE", Purp)
                        FnAssignToDS(dsData, "ID", KeyFldID)
                        FnAssignToDS(dsData, "SUBID", SubID)
                    End If
                Else
                    If strExists = "N" Then
                        For intLoop = 0 To dsData.Tables(0).Rows.Count - 1
                            If dsData.Tables(0).Rows(intLoop).Item("STATUS") = "I" Then
                                FnAssignToDS(dsData, "CRTDBY", AccessdBy)
                                FnAssignToDS(dsData, "CRTDDT", AccessdDt)
                                FnAssignToDS(dsData, "PURPOSE", Purp)
                                FnAssignToDS(dsData, "ID", KeyFldID)
                                FnAssignToDS(dsData, "SUBID", SubID)
                            End If
                        Next
                    End If
                End If


                dtTable = dsData.Tables(0).Copy()
                dsAdds.Tables.Add(dtTable)
            ElseIf Oprtn = "A" Then
                '*******For Approve
                FnAssignToDSApp(dsData, "PURPOSE", Purp)
                FnAssignToDSApp(dsData, "ID", KeyFldID)
                FnAssignToDSApp(dsData, "SUBID", SubID)
                dtTable = dsData.Tables(0).Copy()
                dsAdds.Tables.Add(dtTable)
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Normalizes a database value for display. DBNull becomes "" for "String" and 0 for the
    ''' numeric type names; then carriage returns and line feeds are removed and the result trimmed.
    ''' Example: " 12" followed by vbCrLf gives "12", and DBNull with "Int32" gives "0" as a string.
    ''' </summary>
    Public Function FnChkDBNull(ByVal strValue As Object, ByVal StrType As Object) As Object
        Try

            Dim StrAssign As String
            StrAssign = UCase(Trim(StrType))
            Select Case StrAssign
                Case UCase("String")
                    If IsDBNull(strValue) Then strValue = ""
                Case UCase("Int16"), UCase("Int32"), UCase("Int64"), UCase("Double")
                    If IsDBNull(strValue) Then strValue = 0
            End Select

            strValue = Replace(strValue, vbCrLf, "")
            strValue = Replace(strValue, vbCr, "")
            strValue = Replace(strValue, vbLf, "")

            Return Trim(strValue)
        Catch
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Queues a record for approval. For "MC" an entry already queued under this menu and key is
    ''' updated. Otherwise, and for every other tag, a new entry is inserted. When ParentMnuId is
    ''' set and the parent menu has no entry yet, _ParentXML is queued under it first. Any insert
    ''' not answering "-1" makes the result "0". "MC" inserts stamp strDatetime, other tags ModDt.
    ''' </summary>
    Public Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
        Dim StrRes(2), StrUnAut1(2) As String

        Try
            With objUnAuth
                .FuncInitComp()
                If Oprtn = "MC" Then
                    StrUnAut1 = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid)
                    If StrUnAut1(0) = "0" Then
                        If _ParentMnuId <> "" Then
                            StrUnAut1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                            If StrUnAut1(0) = "0" Then
                                StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, "", strUsrID, strDatetime, _ParentXML)
                                If StrUnAut1(0) = "-1" Then
                                    StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, strDatetime, Xmlstr)
                                    If StrUnAut1(0) <> "-1" Then
                                        StrUnAut1(0) = "0"
                                    End If
                                Else
                                    StrUnAut1(0) = "0"
                                End If
                            Else
                                StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, strDatetime, Xmlstr)
                                If StrUnAut1(0) <> "-1" Then
                                    StrUnAut1(0) = "0"
                                End If
                            End If
                        Else
                            StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, strDatetime, Xmlstr)
                            If StrUnAut1(0) <> "-1" Then StrUnAut1(0) = "0"
                        End If

                    Else
                        StrUnAut1 = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then

                        StrUnAut1 = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid)
                        If StrUnAut1(0) = "0" Then
                            StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, stroprbrid, "", strUsrID, ModDt, _ParentXML)
                            If StrUnAut1(0) = "-1" Then
                                StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, ModDt, Xmlstr)
                                If StrUnAut1(0) <> "-1" Then
                                    StrUnAut1(0) = "0"
                                End If
                            Else
                                StrUnAut1(0) = "0"
                            End If
                        Else
                            StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, ModDt, Xmlstr)
                            If StrUnAut1(0) <> "-1" Then
                                StrUnAut1(0) = "0"
                            End If
                        End If
                    Else

                        StrUnAut1 = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, stroprbrid, "", strUsrID, ModDt, Xmlstr)
                        If StrUnAut1(0) <> "-1" Then StrUnAut1(0) = "0"
                    End If

                End If
            End With
            Return StrUnAut1
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Advances a sequence by reading the next value and then setting it. When SetNextValue reports
    ''' Changed other than "0", its Value replaces the one read. Returns Nothing when the first read
    ''' has no rows.
    ''' </summary>
    Public Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ' Purpose : Sets the DB sequence
        Try
            Dim strCurrVal As String
            Dim Ds, DS1 As New DataSet
            With objSeqGen
                Ds = objTTDepr.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If Ds.Tables.Count > 0 Then
                    If Ds.Tables(0).Rows.Count > 0 Then
                        strCurrVal = Ds.Tables(0).Rows(0).Item("Value")
                        DS1 = objTTDepr.FnXMLToDS(.SetNextValue(strUnqID, strCurrVal, strPurpose, "", strBrID))
                        If DS1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strCurrVal = DS1.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strCurrVal
                    End If
                End If
            End With

        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Only reads the next value without advancing the sequence, so repeated calls can return the
    ''' same number; FnSetID commits it at save time. No row gives Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Try
            Dim Ds, DS1 As New DataSet
            Dim strCurrVal As String
            With objSeqGen
                Ds = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))
                If Ds.Tables.Count > 0 Then
                    If Ds.Tables(0).Rows.Count > 0 Then
                        strCurrVal = Ds.Tables(0).Rows(0).Item("Value")
                        Return strCurrVal
                    End If
                End If
            End With

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Commits strCurVal as used. When the sequence reports Changed other than "0", the value it
    ''' returns is used instead, and FnInsUpdDepMst compares that with the screen's ID to tell the
    ''' user.
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        'Fn called from Confirm to set Cur Acct ID of the header table
        Try
            Dim Ds, DS1 As New DataSet
            Dim strCurrVal As String


            With objSeqGen
                DS1 = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If DS1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strCurrVal = DS1.Tables(0).Rows(0).Item("Value")
                Else
                    strCurrVal = strCurVal
                End If
                Return strCurrVal
            End With
        Catch
            Throw
        End Try

    End Function
#End Region

#Region "Get and Set Properties"
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' Menu under which FnSetUnAuthorize queues the parent record; empty means no parent entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' Screen XML queued under ParentMnuId.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Sets a value on every row of the first table, adding the String column only when no column
    ''' has exactly that name. An empty value leaves the rows untouched.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, _
    ByVal strItmName As String, ByVal strItmVal As String)
        Dim strFlag As Boolean = False
        Dim intLoop As Integer
        Try
            For intLoop = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intLoop).ColumnName = strItmName Then
                    strFlag = True
                    Exit For
                End If
            Next
            If Not strFlag Then
                DSet.Tables(0).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If

            For intLoop = 0 To DSet.Tables(0).Rows.Count - 1
                If (strItmVal <> "") Then
                    DSet.Tables(0).Rows(intLoop).Item(strItmName) = strItmVal.ToString()
                End If
            Next

        Catch
            Throw
        Finally

        End Try
    End Function
#End Region
End Class
End Namespace
