' Produces a file from saved screen data. FnSetToDB validates keys through BL_DDCTxtFleGen and
' inserts within a ReadCommitted transaction through DAL_DDCTxtFleGen. On success it writes the
' XML returned by the insert to a file under the folder named by the FTPDDCPath app setting.
' ChkFilePath supplies an evBrId subfolder with a Download folder beneath it, and IsWithinFolder
' rejects paths that resolve outside their base. FnAssgnEvToStr must run first to fill the header
' fields and connection key, and strtxnflag lets the Finally block roll back anything left
' uncommitted.
Imports System.Configuration
Imports System.Data
Imports System.IO
Imports System.Web.HttpContext
Imports THEMEPROCBS.Deposits
Imports THEMEPROCBS.DAL_Deposits
Imports THEMEPROCBSFRW.FRW
Imports TTDataAccess.FRW
Imports THEMEPROCBS
Imports System.Security.Principal
Imports THEMEPROCBS.SAM
Imports System.Web.HttpServerUtility


Namespace OM_Deposit
Public Class OM_DDCTxtFleGen
    Dim objXMLMsg As New THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage

    Dim objTHEMEPROCBSGEN As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN

    Dim objBConfg As New THEMEPROCBSFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objBL As New BL_Deposits.BL_DDCTxtFleGen
    Dim objdal As New DAL_Deposits.DAL_DDCTxtFleGen
    Dim objTDll As New THEMEPROCBSFRW.FRW.TTDeveloper.StrManip
    Dim _ScrXmlCaption As String
    Dim _ScrXmlSchema As String
    Dim StrErrmsg As String
    Dim ds As New DataSet
    Dim ColnEntVar() As Collection
    Dim StrRet(2) As String
    Dim StrScrId As String
    Dim strUsrID As String
    Dim strLang As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strbusnsdt As String
    Dim strDtTime As String
    Dim strUnqID As String
    Dim StrOprBrId As String
    Dim strConn As String
    Dim dsRtn As New DataSet
    Dim dsobj As New DataSet
    Dim StrCommitFld As String
    Dim strTblName As String
    Dim StrDispFld As String
    Dim StrBrid As String
    Dim StrDDCNo As String
    Dim strScrMVal As String
    Dim strPkid As String
    Dim StrLclRet(2) As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Holds "Y" between FuncBeginTransaction and the commit in FnSetToDB; the Finally block rolls
    ''' back while it is still "Y".
    ''' </summary>
    Dim strtxnflag As String

    ''' <summary>
    ''' Copies evBrId into DEP_tDDCEntity.BrID and TBLCONTROL.OprBrID before the screen is shown,
    ''' then returns "-1" with the re-serialized XML. Both tables need a first row.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal Allowoverride As Boolean = True) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, StrErrmsg, _ScrXmlSchema)
            ds.Tables("DEP_tDDCEntity").Rows(0).Item("BrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal Allowoverride As Boolean = True) As String()
    End Function

    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim StrFileName As String
        Dim StrFilePath As String
        Dim sw As StreamWriter
        Dim ObjSamSecurity As ClsSecurity
        Dim StrMsg As String

        Try
            StrCommitFld = "-1"

            FnAssgnEvToStr(strXml, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, StrErrmsg, _ScrXmlSchema)

            ' The DEP_tDDCEntity row must carry DDDCNo, BrID and DDCNo columns. strScrMVal joins
            ' BrID and DDCNo with a pipe, e.g. "12|345".
            strTblName = dsRtn.Tables("DEP_tDDCEntity").TableName
            StrDispFld = dsRtn.Tables("DEP_tDDCEntity").Rows(0).Item("DDDCNo")
            StrBrid = dsRtn.Tables("DEP_tDDCEntity").Rows(0).Item("BrID")
            StrDDCNo = dsRtn.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
            strScrMVal = StrBrid & "|" & StrDDCNo
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "E"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' A status of "0" from key validation returns before any transaction begins,
                    ' so only the connection is closed afterwards.
                    StrLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg))
                    If StrLclRet(0) = "0" Then
                        Return StrLclRet
                    End If

                    ' The flag is set right after the transaction starts, so any exception or
                    ' early return from here on leads to a rollback in Finally.
                    tranmode2 = objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' The insert gets the re-serialized dsRtn, which already holds the stamped
                    ' OprBrID, plus AllowOverride as passed in.
                    StrLclRet = objdal.FuncIns_DDC(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg), AllowOverride)

                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrLclRet(0) = "-1" Then

                        ' Slot 1 of the insert result is XML. Its DataSet, not dsRtn, is what gets
                        ' written to the file.
                        ds = objTDll.FnXMLToDS(StrLclRet(1), "")
                        StrDDCNo = dsRtn.Tables("DEP_tDDCEntity").Rows(0).Item("DDCNo")
                        Dim Loc As Integer

                        'To avoid the msec time
                        Loc = InStr(strDtTime, ".")
                        ' evDateTime must contain a "."; without one, InStr returns 0 and Left
                        ' with length -1 throws, which rolls the insert back.
                        strDtTime = Left(strDtTime, Loc - 1)
                        ' Only double spaces, colons and dots become underscores, and the name
                        ' uses BrID and DDCNo from the request data. For example, BrID "12", DDCNo
                        ' "7" and a trimmed time "10  11:22:33" give "12_7_10_11_22_33.Xml".
                        StrFileName = StrBrid & "_" & StrDDCNo & "_" & Replace(Replace(Replace(strDtTime, "  ", "_"), ":", "_"), ".", "_") & ".Xml"


                        ' If the setting is missing or the folder does not exist, the V136 text is
                        ' returned under code P036 with status "0". Because strtxnflag is still
                        ' "Y", Finally then rolls the insert back.
                        StrFilePath = System.Configuration.ConfigurationSettings.AppSettings.Get("FTPDDCPath")

                        If Directory.Exists(StrFilePath) Then
                            StrFilePath = ChkFilePath(StrFilePath)
                        Else
                            StrMsg = objTDll.FNReadResource("V136", strLang, "MSG")
                            StrErrmsg = objXMLMsg.FuncAppendMessage(StrErrmsg, "P036", "PROCESS", StrMsg, "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg)
                            Return StrLclRet
                        End If

                        ' StrFilePath ends in "\Download\" as returned by ChkFilePath, so the name
                        ' is appended directly.
                        StrFileName = StrFilePath & StrFileName

                        ' A file name whose full path leaves the Download folder, for instance
                        ' through "..\" in DDCNo, throws here and the insert is rolled back.
                        If Not IsWithinFolder(StrFilePath, StrFileName) Then
                            Throw New ArgumentException("Invalid DDC file name.")
                        End If

                        dsRtn.Tables("DEP_tDDCEntity").Rows(0).Item("DDCFilePath") = StrFileName

                        ObjSamSecurity = New ClsSecurity

                        ' When IsImpersonation is true for the current Windows identity, the write
                        ' is wrapped in a Logon to Global_asax.MachineName. The matching Logoff
                        ' sits in the Finally, so it runs even if the write fails.
                        If ObjSamSecurity.IsImpersonation(WindowsIdentity.GetCurrent.Name) Then
                            ObjSamSecurity.Logon(Global_asax.MachineName)
                            Try
                                ' Append is False, so an existing file of the same name is
                                ' overwritten. GetXml writes the data without the schema.
                                sw = New StreamWriter(StrFileName, False)
                                sw.Write(ds.GetXml())
                            Finally
                                If sw IsNot Nothing Then sw.Close()
                                ObjSamSecurity.Logoff()
                            End Try
                        Else
                            Try
                                sw = New StreamWriter(StrFileName, False)
                                sw.Write(ds.GetXml())
                            Finally
                                If sw IsNot Nothing Then sw.Close()
                            End Try
                        End If

                        StrMsg = objTDll.FNReadResource("V139", strLang, "MSG")
                        StrMsg = THEMEPROCBSFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrDDCNo, StrMsg)

                        StrErrmsg = objXMLMsg.FuncAppendMessage(StrErrmsg, "P036", "PROCESS", StrMsg, "")
                        StrLclRet(1) = StrErrmsg

                        StrLclRet(0) = "-1"

                        ' Committing sets the flag to "N" so Finally does not roll back.
                        If StrCommitFld = "-1" Then

                            objDATxn.FuncCommitTransaction(strUnqID)

                            strtxnflag = "N"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)

                            strtxnflag = "N"
                        End If

                    Else
                        ' On a failed insert V017 is appended and slot 0 keeps the DAL status.
                        ' With strtxnflag still "Y", the Finally block rolls the transaction back.
                        StrErrmsg = objXMLMsg.FuncAppendMessage(StrErrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrmsg

                    End If

                    ' Slot 1 is replaced by the re-serialized dsRtn carrying all accumulated
                    ' messages.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrmsg)
                    Return StrLclRet
                Case Else

            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only a transaction this call left open, then always closes the connection
            ' keyed by strUnqID.
            If strtxnflag = "Y" Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Appends evBrId directly to StrFolder, so the configured folder must end with a separator.
    ''' "D:\x\" with evBrId "12" yields "D:\x\12\Download\", creating both folders when absent,
    ''' while "D:\x" would give "D:\x12", which IsWithinFolder rejects with an exception. This
    ''' method also overwrites the StrBrid field after FnSetToDB has already built the file name
    ''' from the request's BrID.
    ''' </summary>
    Public Function ChkFilePath(ByVal StrFolder As String) As String

        StrBrid = objTHEMEPROCBSGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

        If Not IsWithinFolder(StrFolder, StrFolder & StrBrid) Then
            Throw New ArgumentException("Invalid branch folder.")
        End If

        Dim FldInfo As DirectoryInfo = New DirectoryInfo(StrFolder)

        If Directory.Exists(StrFolder & StrBrid) Then
            StrFolder = StrFolder & StrBrid
            FldInfo = New DirectoryInfo(StrFolder)

            If Directory.Exists(StrFolder & "\Download") = False Then
                FldInfo.CreateSubdirectory("Download")
            End If


        Else
            FldInfo.CreateSubdirectory(StrBrid)

            StrFolder = StrFolder & StrBrid
            FldInfo = New DirectoryInfo(StrFolder)

            If Directory.Exists(StrFolder & "\Download") = False Then
                FldInfo.CreateSubdirectory("Download")
            End If
        End If
        StrFolder = StrFolder & "\Download\"

        Return StrFolder

    End Function

    ''' <summary>
    ''' Resolves both paths with Path.GetFullPath and checks a case-insensitive prefix. The base
    ''' gets a trailing separator first, so "C:\a\b\c.Xml" counts as inside "C:\a\b" while
    ''' "C:\a\bc.Xml" does not.
    ''' </summary>
    Private Function IsWithinFolder(ByVal StrBase As String, ByVal StrPath As String) As Boolean
        Dim StrBaseFull As String = Path.GetFullPath(StrBase)
        If Not StrBaseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            StrBaseFull = StrBaseFull & Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(StrPath).StartsWith(StrBaseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal Allowoverride As Boolean = True) As String()
    End Function
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal Allowoverride As Boolean = True)
        Try
        Catch ex As Exception
            Exit Function
        End Try
    End Function
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim dsXml As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strXML, dsXml, DS, StrErrmsg)
            StrScrId = dsXml.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsXml.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsXml.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsXml.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsXml.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsXml.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsXml.Tables(0).Rows(0).Item("evDateTime")
            strUnqID = strUsrID & StrScrId & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsXml.Tables(0).Rows(0).Item("evBrId")
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' The schema is used by every FuncGetXMLString call and handed to objBL, so it must be set
    ''' before FnInitPage or FnSetToDB.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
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
