Imports System.Configuration
Imports System.IO
Imports OM_DEPOSITS.DEPOSITS_OM
Imports OM_DEPOSITS.OM_Deposit

''' <summary>
''' The collector screens' jobs: OM_DDCEnty (menus DDC01, DDC02 with a checker), OM_ChangeDDCID (CDD01, CDD02),
''' OM_DDCTxtFleGen, OM_DDCUpload (DDU01, DDU02) and OM_DDCPosting. The rows of examples/DDC.sql are loaded
''' afresh before each test (collectors DDC901 and DDC902, RD accounts 200951 and 200952 of DDC901, ledger group
''' 901 of 200951) and the example collection files put into the branch's Upload folder.
''' </summary>
Public Class DDCTests

    ''' <summary>
    ''' Ent and Up are the record tables named in each request. Up is also joined directly into the
    ''' SQL text of Stored02 and the reject test.
    ''' </summary>
    Private Const Ent As String = "DEP_tDDCEntity", Up As String = "Dep_tDDCUpLoad"
    ''' <summary>
    ''' These controls go out with empty values on every DDC01/DDC02 request. The tests later read
    ''' OpBrID, Add and Address back from the replies.
    ''' </summary>
    Private Const EntCtl As String = "OpBrID=;BusnsDate=;Add=;Address="

    Public Sub New()
        Scalar(Example("DDC.sql"))
        ' The branch folder is joined by plain string concatenation, so the FTPDDCPath setting
        ' must already end with a path separator.
        Dim strUp As String = ConfigurationManager.AppSettings("FTPDDCPath") & "001/Upload"
        ' CreateDirectory does nothing when the folder exists, so the constructor can run before
        ' every test.
        Directory.CreateDirectory(strUp)
        ' Only files matching coll*.xml are copied. nofile.xml therefore never reaches the Upload
        ' folder, which is the case Upload_Refused expects V990 for.
        For Each strFile As String In Directory.GetFiles(Path.Combine(ExamplesDir(), "DDCUpload"), "coll*.xml")
            ' Overwrite is on, so a file that an earlier test changed or replaced is restored
            ' before the next test.
            File.Copy(strFile, Path.Combine(strUp, Path.GetFileName(strFile)), True)
        Next
    End Sub

    ''' <summary>
    ''' A new customer of branch 001 (with an address when City is given).
    ''' </summary>
    Private Function NewCus(Optional ByVal City As String = "") As String
        ' "T" plus the first 10 hex digits of a new GUID gives an 11-character ID. Repeated calls
        ' in one run get distinct customers.
        Dim ID As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Collector_View_ShowsNameAndAddress expects this last name back as DDCLName.
        Scalar("INSERT INTO CUS_tCusMst (CusID, BrID, ApplntLName) VALUES (@p0, '001', 'Test Collector')", ID)
        ' The address row is written only for a non-empty City. The view and TextChanged tests
        ' look for that city inside the reply's Address.
        If City <> "" Then Scalar("INSERT INTO SAM_tAddDetl (PURPOSE, ID, City) VALUES ('Cus', @p0, @p1)", ID, City)
        Return ID
    End Function

    ''' <summary>
    ''' Hdu carries a different ID depending on Tag: the queue UnAuthID for U, a HistID for H, and a
    ''' DraftID for G, GF and GC. Usr defaults to MAKER, and checker steps pass CHECKER.
    ''' </summary>
    Private Function EXml(ByVal Tag As String, ByVal Mnu As String, ByVal DDCNo As String, ByVal CusID As String, Optional ByVal Usr As String = "MAKER", Optional ByVal Hdu As String = "") As String
        Return Xml(Tag, Mnu, Usr, Ent, "BrID=001;DDCNo=" & DDCNo & ";CusID=" & CusID & ";DDCLName=", Hdu, EntCtl)
    End Function

    ''' <summary>
    ''' Saves (NC) a collector for CusID on Mnu with the number that N shows, and returns the number.
    ''' </summary>
    Private Function NewDDC(ByVal Mnu As String, ByVal CusID As String) As String
        ' An N fetch returns the next free collector number in its DDCNo field, and the same
        ' number is then used for the save.
        Dim No As String = Val(New OM_DDCEnty().FnFetchFrmDB(EXml("N", Mnu, "", ""))(1), "DDCNo")
        ' A first reply element of "-1" is the success status throughout these tests. Any refusal
        ' stops the helper here.
        Assert.Equal("-1", New OM_DDCEnty().FnSetToDB(EXml("NC", Mnu, No, CusID), False)(0))
        Return No
    End Function

    ''' <summary>
    ''' MySQL's CONCAT_WS skips NULL arguments, so COALESCE keeps Reject in third place. A pending
    ''' row reads "cus|N||N" rather than "cus|N|N".
    ''' </summary>
    Private Function DDCRow(ByVal No As String) As String
        Return CStr(Scalar("SELECT CONCAT_WS('|', CusID, Approve, COALESCE(Reject, ''), Deleted) FROM DEP_tDDCEntity WHERE BrID = '001' AND DDCNo = @p0", No))
    End Function

    ''' <summary>
    ''' After an approval the tests assert that this lookup returns Null, meaning no queue entry
    ''' remains for the key.
    ''' </summary>
    Private Function QueueID(ByVal Mnu As String, ByVal Key As String) As String
        Return CStr(Scalar("SELECT UnAuthID FROM FRW_tUnAuth WHERE MnuID = @p0 AND ScrMVal = @p1", Mnu, Key))
    End Function

    <Fact>
    Public Sub Collector_InitPage_AndListOfTheBranch()
        ' OpBrID comes back as the operating branch 001.
        Assert.Equal("001", Val(New OM_DDCEnty().FnInitPage(EXml("N", "DDC01", "", ""))(1), "OpBrID"))
        ' DDC901 is listed because it is one of the example collectors loaded for branch 001.
        Assert.Contains("<Value>DDC901</Value>", New OM_DDCEnty().FnRtnListItem("DDC", EXml("N", "DDC01", "", "")))
    End Sub

    <Fact>
    Public Sub Collector_SaveWithoutChecker_SavesApproved()
        Dim No As String = NewDDC("DDC01", NewCus())
        ' Numbers are "DDC" followed by exactly three digits, as the example rows DDC901 and
        ' DDC902 are.
        Assert.Matches("^DDC\d{3}$", No)
        ' DDC01 has no checker, so the first save already leaves Approve Y, Reject N and Deleted
        ' N.
        Assert.EndsWith("|Y|N|N", DDCRow(No))
    End Sub

    <Theory>
    <InlineData("C021", "V023")>
    <InlineData("C999", "V002")>
    Public Sub Collector_SaveRefused(ByVal CusID As String, ByVal MsgID As String)
        ' DDC998 is only a number to save under; the refusal comes from the customer, so nothing
        ' is written.
        Dim Reply() As String = New OM_DDCEnty().FnSetToDB(EXml("NC", "DDC01", "DDC998", CusID), False)
        Assert.Equal({"0", MsgID}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Collector_View_ShowsNameAndAddress()
        Dim Reply() As String = New OM_DDCEnty().FnFetchFrmDB(EXml("V", "DDC01", NewDDC("DDC01", NewCus("Nashik")), ""))
        ' Add is "Y" because NewCus wrote an address row for Nashik.
        Assert.Equal({"-1", "Test Collector", "Y"}, {Reply(0), Val(Reply(1), "DDCLName"), Val(Reply(1), "Add")})
        Assert.Contains("Nashik", Val(Reply(1), "Address"))
    End Sub

    <Fact>
    Public Sub Collector_ModifyAndSave_HistoryKeepsEarlierCustomer()
        Dim Cus1 As String = NewCus(), Cus2 As String = NewCus()
        Dim No As String = NewDDC("DDC01", Cus1)
        ' An M fetch shows the stored record before any change, here still Cus1.
        Assert.Equal(Cus1, Val(New OM_DDCEnty().FnFetchFrmDB(EXml("M", "DDC01", No, ""))(1), "CusID"))
        Assert.Equal("-1", New OM_DDCEnty().FnSetToDB(EXml("MC", "DDC01", No, Cus2), False)(0))
        Assert.StartsWith(Cus2 & "|", DDCRow(No))
        ' The highest HistID of this number is the history row written by the MC save, and it
        ' holds the customer as it was before the change.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM DEP_tDDCEntity_H WHERE DDCNo = @p0", No))
        ' An H fetch loads that history row by its HistID passed in Hdu.
        Assert.Equal(Cus1, Val(New OM_DDCEnty().FnFetchFrmDB(EXml("H", "DDC01", "", "", Hdu:=Hist))(1), "CusID"))
    End Sub

    <Fact>
    Public Sub Collector_WithChecker_PendingLoadedAndApproved()
        Dim No As String = NewDDC("DDC02", NewCus())
        ' On the checker menu DDC02 the saved row waits unapproved: Approve N, Reject NULL (empty)
        ' and Deleted N.
        Assert.EndsWith("|N||N", DDCRow(No))
        ' The queue key is BrID and DDCNo joined by "|", e.g. "001|DDC903". The U fetch opens that
        ' entry for the checker.
        Dim Pending As String = New OM_DDCEnty().FnFetchFrmDB(EXml("U", "DDC02", "", "", "CHECKER", QueueID("DDC02", "001|" & No)))(1)
        Assert.Equal(No, Val(Pending, "DDCNo"))
        Assert.Equal("P003", Msgs(New OM_DDCEnty().FnSetToDB(EXml("A", "DDC02", No, "", "CHECKER"), False)(1)))
        Assert.EndsWith("|Y|N|N", DDCRow(No))
        ' Approval removes the queue entry as well as setting Approve.
        Assert.Null(QueueID("DDC02", "001|" & No))
    End Sub

    <Fact>
    Public Sub Collector_WithChecker_Rejected()
        Dim No As String = NewDDC("DDC02", NewCus())
        Assert.Equal("P004", Msgs(New OM_DDCEnty().FnSetToDB(EXml("R", "DDC02", No, "", "CHECKER"), False)(1)))
        ' A reject sets Reject Y and leaves Approve N, so the row stays in the table.
        Assert.EndsWith("|N|Y|N", DDCRow(No))
    End Sub

    <Fact>
    Public Sub Collector_DraftSavedLoadedAndConfirmed()
        Dim Cus As String = NewCus()
        ' NF saves a draft with an empty DDCNo and answers P005, not a record message.
        Assert.Equal("P005", Msgs(New OM_DDCEnty().FnSetToDB(EXml("NF", "DDC01", "", Cus), False)(1)))
        ' The newest DraftID of DDC01 is taken to be the draft just saved.
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE MnuID = 'DDC01'"))
        Assert.Equal(Cus, Val(New OM_DDCEnty().FnFetchFrmDB(EXml("G", "DDC01", "", "", Hdu:=DraftID))(1), "CusID"))
        ' GF saves the same draft again under its DraftID, and the reply is again P005.
        Assert.Equal("P005", Msgs(New OM_DDCEnty().FnSetToDB(EXml("GF", "DDC01", "", Cus, Hdu:=DraftID), False)(1)))
        ' GC confirms the draft into a record, and the reply carries the DDCNo that was assigned.
        Dim Reply As String = New OM_DDCEnty().FnSetToDB(EXml("GC", "DDC01", "", Cus, Hdu:=DraftID), False)(1)
        Assert.StartsWith(Cus & "|Y", DDCRow(Val(Reply, "DDCNo")))
        ' The draft row is gone once it is confirmed.
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", DraftID))
    End Sub

    <Fact>
    Public Sub Collector_Delete_MarksDeleted_KeyCheckThenRefusesIt()
        Dim No As String = NewDDC("DDC01", NewCus())
        Assert.Equal("-1", New OM_DDCEnty().FnDeleteFrmDB(EXml("D", "DDC01", No, ""))(0))
        ' Delete only sets Deleted to "Y"; the row itself stays.
        Assert.EndsWith("|Y", DDCRow(No))
        Dim Reply() As String = New OM_DDCEnty().FnFetchFrmDB(EXml("V", "DDC01", No, ""))
        ' A view of the deleted number is refused with V002, the same message as the unknown
        ' customer C999 in Collector_SaveRefused.
        Assert.Equal({"0", "V002"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Theory>
    <InlineData("", "-1", "")>
    <InlineData("C021", "0", "V023")>
    Public Sub Collector_CustomerEvent(ByVal CusID As String, ByVal Status As String, ByVal MsgID As String)
        ' An empty CusID in the data row means a fresh customer with an address in Satara.
        If CusID = "" Then CusID = NewCus("Satara")
        Dim Reply() As String = New OM_DDCEnty().FnCallFrmUIEvent(EXml("N", "DDC01", "", CusID), "TXTCusID", "TextChanged")
        ' On success the expected message ID is empty, so Msgs of the reply must give "".
        Assert.Equal({Status, MsgID}, {Reply(0), Msgs(Reply(1))})
        If Status = "-1" Then Assert.Contains("Satara", Val(Reply(1), "Address"))
    End Sub

    Private Function HXml(ByVal Tag As String, ByVal Mnu As String, ByVal DDCID As String, Optional ByVal Usr As String = "MAKER", Optional ByVal Hdu As String = "",
                          Optional ByVal Grp As String = "901") As String
        ' The header key is account 200951, product RD01 and date 15-12-2026, with group 901
        ' unless Grp is set. DDCID is the collector the header should move to.
        Return Xml(Tag, Mnu, Usr, "DEP_tInstLdgrHdr", "AcctID=200951;BrID=001;PrdID=RD01;BusnDt=15-12-2026;InsGrpID=" & Grp & ";DDCID=" & DDCID, Hdu, "HdnOprBrID=001")
    End Function

    Private Function HdrDDC() As String
        ' This reads collector, SendToEdit and Reject of the one header row of group 901 for
        ' 200951.
        Return CStr(Scalar("SELECT CONCAT_WS('|', DDCID, SendToEdit, Reject) FROM DEP_tInstLdgrHdr WHERE InsGrpID = 901 AND AcctID = '200951'"))
    End Function

    <Fact>
    Public Sub ChangeDDC_InitViewAndModify()
        Assert.Equal("15-12-2026", Val(New OM_ChangeDDCID().FnInitPage(HXml("N", "CDD01", ""))(1), "BusnDt"))
        Assert.Equal("DDC901", Val(New OM_ChangeDDCID().FnFetchFrmDB(HXml("V", "CDD01", ""))(1), "DDCID"))
        Assert.Equal("DDC901", Val(New OM_ChangeDDCID().FnFetchFrmDB(HXml("M", "CDD01", ""))(1), "DDCID"))
        ' Group 999 has no header for 200951, and the view is refused with V017.
        Assert.Equal("V017", Msgs(New OM_ChangeDDCID().FnFetchFrmDB(HXml("V", "CDD01", "", Grp:="999"))(1)))
    End Sub

    <Fact>
    Public Sub ChangeDDC_WithoutChecker_WritesCollector()
        Assert.Equal("P001", Msgs(New OM_ChangeDDCID().FnSetToDB(HXml("MC", "CDD01", "DDC902"), False)(1)))
        ' Without a checker the new collector is written at once, and both flags stay N.
        Assert.Equal("DDC902|N|N", HdrDDC())
    End Sub

    <Theory>
    <InlineData("DDC999", "V002")>
    <InlineData("DDC901", "V991")>
    Public Sub ChangeDDC_Refused(ByVal DDCID As String, ByVal MsgID As String)
        Dim Reply() As String = New OM_ChangeDDCID().FnSetToDB(HXml("MC", "CDD01", DDCID), False)
        Assert.Equal({"0", MsgID}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub ChangeDDC_WithChecker_PendingUntilApproved()
        Assert.Equal("P001", Msgs(New OM_ChangeDDCID().FnSetToDB(HXml("MC", "CDD02", "DDC902"), False)(1)))
        ' On CDD02 the header keeps DDC901 and only SendToEdit turns Y until the checker acts.
        Assert.Equal("DDC901|Y|N", HdrDDC())
        ' The queue key of a header is BrID|PrdID|AcctID, and the pending entry shows DDC902.
        Assert.Equal("DDC902", Val(New OM_ChangeDDCID().FnFetchFrmDB(HXml("U", "CDD02", "", "CHECKER", QueueID("CDD02", "001|RD01|200951")))(1), "DDCID"))
        Assert.Equal("P003", Msgs(New OM_ChangeDDCID().FnSetToDB(HXml("A", "CDD02", "", "CHECKER"), False)(1)))
        Assert.Equal("DDC902|N|N", HdrDDC())
    End Sub

    <Fact>
    Public Sub ChangeDDC_DraftSavedLoadedAndConfirmed_DeleteRefused()
        Assert.Equal("P005", Msgs(New OM_ChangeDDCID().FnSetToDB(HXml("NF", "CDD01", "DDC902"), False)(1)))
        Dim DraftID As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE MnuID = 'CDD01'"))
        Assert.Equal("DDC902", Val(New OM_ChangeDDCID().FnFetchFrmDB(HXml("G", "CDD01", "", Hdu:=DraftID))(1), "DDCID"))
        ' GF overwrites the draft with DDC901. The confirm on the next line then sends DDC902, and
        ' that is the value written.
        Assert.Equal("P005", Msgs(New OM_ChangeDDCID().FnSetToDB(HXml("GF", "CDD01", "DDC901", Hdu:=DraftID), False)(1)))
        ' Confirming a draft on CDD01 answers P001 like a direct change, not P005.
        Assert.Equal("P001", Msgs(New OM_ChangeDDCID().FnSetToDB(HXml("GC", "CDD01", "DDC902", Hdu:=DraftID), False)(1)))
        Assert.Equal({"DDC902|N|N", "0"}, {HdrDDC(), CStr(Scalar("SELECT COUNT(*) FROM FRW_tDraft WHERE DraftID = @p0", DraftID))})
        Dim Reply() As String = New OM_ChangeDDCID().FnDeleteFrmDB(HXml("D", "CDD01", ""))
        ' Deleting a header on this screen is refused with E014.
        Assert.Equal({"0", "E014"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    Private Function FXml(ByVal DDCNo As String) As String
        ' DDCFilePath is sent empty. The reply fills it with the path of the generated file.
        Return Xml("E", "DDG01", "MAKER", Ent, "BrID=001;DDCNo=" & DDCNo & ";DDDCNo=;DDCFilePath=", Ctrl:="OprBrID=")
    End Function

    <Fact>
    Public Sub DownloadFile_WritesCollectorsAccounts()
        Assert.Equal("001", Val(New OM_DDCTxtFleGen().FnInitPage(FXml(""))(1), "BrID"))
        Dim Reply() As String = New OM_DDCTxtFleGen().FnSetToDB(FXml("DDC901"), "False")
        Assert.Equal({"-1", "P036"}, {Reply(0), Msgs(Reply(1))})
        ' Backslashes in the returned path are turned into forward slashes before loading. Each
        ' DDCAcct element gives one AcctID.
        Dim Accts = XElement.Load(Val(Reply(1), "DDCFilePath").Replace("\", "/")).Elements("DDCAcct").Select(Function(a) a.Element("AcctID").Value)
        ' The file lists both RD accounts of DDC901 in this order.
        Assert.Equal({"200951", "200952"}, Accts)
    End Sub

    <Theory>
    <InlineData("DDC902", "V017")>
    <InlineData("DDC999", "V002")>
    Public Sub DownloadFile_Refused(ByVal DDCNo As String, ByVal MsgID As String)
        Dim Reply() As String = New OM_DDCTxtFleGen().FnSetToDB(FXml(DDCNo), "False")
        Assert.Equal({"0", MsgID}, {Reply(0), Msgs(Reply(1))})
    End Sub

    Private Function UXml(ByVal Tag As String, ByVal Mnu As String, ByVal SLNo As String, Optional ByVal FileName As String = "", Optional ByVal Usr As String = "MAKER",
                          Optional ByVal Hdu As String = "") As String
        ' Every upload is for collector DDC901 on 15-12-2026, with the display fields empty and
        ' IsParent false.
        Return Xml(Tag, Mnu, Usr, Up, "BrID=001;DDCID=DDC901;SLNo=" & SLNo & ";BusnsDt=15-12-2026;FileName=" & FileName & ";DispFileName=;DBrID=;DDDCID=;IsParent=false", Hdu)
    End Function

    ''' <summary>
    ''' Takes in FileName (NC) on Mnu as the serial number that N shows, and returns the reply.
    ''' </summary>
    Private Function NewUp(ByVal Mnu As String, ByVal FileName As String) As String()
        ' An N fetch gives the next serial, and the NC save below takes the file in under it.
        Dim SLNo As String = Val(New OM_DDCUpload().FnFetchFrmDB(UXml("N", Mnu, ""))(1), "SLNo")
        ' The whole reply is returned so that callers can check refusals as well as the serial.
        Return New OM_DDCUpload().FnSetToDB(UXml("NC", Mnu, SLNo, FileName), False)
    End Function

    Private Function Loaded(ByVal SLNo As String) As String
        ' The date is compared in ISO form, while requests send 15-12-2026. With no rows SUM is
        ' NULL, so the result is "0|". coll1.xml gives "2|800.00".
        Return CStr(Scalar("SELECT CONCAT(COUNT(*), '|', COALESCE(SUM(CollAmt), '')) FROM DEP_tDDCUpLoadData WHERE DDCID = 'DDC901' AND BusnsDt = '2026-12-15' AND SLNo = @p0", SLNo))
    End Function

    <Fact>
    Public Sub Upload_InitAndNew_NextSerialAndNames()
        Assert.Equal("15-12-2026", Val(New OM_DDCUpload().FnInitPage(UXml("N", "DDU01", ""))(1), "BusnsDt"))
        ' The maximum is read before the N fetch, so the expected serial is Max+1, or 1 when
        ' DDC901 has no file that day.
        Dim Max As Long = CLng(Scalar("SELECT COALESCE(MAX(SLNo), 0) FROM Dep_tDDCUpLoad WHERE DDCID = 'DDC901' AND BusnsDt = '2026-12-15'"))
        Dim Reply As String = New OM_DDCUpload().FnFetchFrmDB(UXml("N", "DDU01", ""))(1)
        ' DBrID and DDDCID come back as display names, not as codes.
        Assert.Equal({(Max + 1).ToString(), "Main Branch", "Ravi Kumar"}, {Val(Reply, "SLNo"), Val(Reply, "DBrID"), Val(Reply, "DDDCID")})
    End Sub

    <Fact>
    Public Sub Upload_WithoutChecker_LoadsFile_ViewHistoryModify()
        Dim Reply() As String = NewUp("DDU01", "coll1.xml")
        Dim SLNo As String = Val(Reply(1), "SLNo")
        Assert.Equal({"-1", "P020", "2|800.00"}, {Reply(0), Msgs(Reply(1)), Loaded(SLNo)})
        ' The taken-in file is also found under the FTPDBFilePath folder of branch 001.
        Assert.True(File.Exists(ConfigurationManager.AppSettings("FTPDBFilePath") & "001/Upload/coll1.xml"))
        Assert.Equal("Y", Val(New OM_DDCUpload().FnFetchFrmDB(UXml("V", "DDU01", SLNo))(1), "Approve"))
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM Dep_tDDCUpLoad_H WHERE SLNo = @p0 AND DDCID = 'DDC901'", SLNo))
        Assert.Equal("coll1.xml", Val(New OM_DDCUpload().FnFetchFrmDB(UXml("H", "DDU01", SLNo, Hdu:=Hist))(1), "FileName"))
        ' MC with coll2.xml replaces the loaded collections instead of adding to them: one row of
        ' 1000.00, not three rows.
        Assert.Equal("P001", Msgs(New OM_DDCUpload().FnSetToDB(UXml("MC", "DDU01", SLNo, "coll2.xml"), False)(1)))
        Assert.Equal("1|1000.00", Loaded(SLNo))
    End Sub

    <Fact>
    Public Sub Upload_WithChecker_ReopenedLoadedAndApproved()
        Dim SLNo As String = Val(NewUp("DDU02", "coll1.xml")(1), "SLNo")
        ' Upload queue keys are BrID|DDCID|SLNo|BusnsDt, with the date in request form.
        Dim Key As String = "001|DDC901|" & SLNo & "|15-12-2026"
        ' On the checker menu a new file stays open for editing: the M fetch shows SendToEdit Y
        ' and the view shows evRecModifiedStatus Y.
        Assert.Equal("Y", Val(New OM_DDCUpload().FnFetchFrmDB(UXml("M", "DDU02", SLNo))(1), "SendToEdit"))
        Assert.Equal("Y", Val(New OM_DDCUpload().FnFetchFrmDB(UXml("V", "DDU02", SLNo))(1), "evRecModifiedStatus"))
        Assert.Equal(SLNo, Val(New OM_DDCUpload().FnFetchFrmDB(UXml("U", "DDU02", SLNo, Usr:="CHECKER", Hdu:=QueueID("DDU02", Key)))(1), "SLNo"))
        Assert.Equal("P003", Msgs(New OM_DDCUpload().FnSetToDB(UXml("A", "DDU02", SLNo, "coll1.xml", "CHECKER"), False)(1)))
        Assert.Equal("Y", CStr(Scalar("SELECT Approve FROM Dep_tDDCUpLoad WHERE DDCID = 'DDC901' AND BusnsDt = '2026-12-15' AND SLNo = @p0", SLNo)))
        Assert.Null(QueueID("DDU02", Key))
    End Sub

    <Theory>
    <InlineData("coll-bad.xml", "V227")>
    <InlineData("nofile.xml", "V990")>
    Public Sub Upload_Refused(ByVal FileName As String, ByVal MsgIDs As String)
        Dim Reply() As String = NewUp("DDU01", FileName)
        ' A refused file leaves no collection rows under the serial the reply names.
        Assert.Equal({"0", MsgIDs, "0|"}, {Reply(0), Msgs(Reply(1)), Loaded(Val(Reply(1), "SLNo"))})
    End Sub

    <Fact>
    Public Sub Upload_Delete_RemovesFileAndCollections_Event()
        Dim SLNo As String = Val(NewUp("DDU01", "coll1.xml")(1), "SLNo")
        Assert.Equal("P002", Msgs(New OM_DDCUpload().FnDeleteFrmDB(UXml("D", "DDU01", SLNo))(1)))
        ' Deleting the file also removes all its collection rows.
        Assert.Equal("0|", Loaded(SLNo))
        ' A click on TVDDC answers with the task name TopLevelEn.
        Assert.Equal("TopLevelEn", Val(New OM_DDCUpload().FnCallFrmUIEvent(UXml("N", "DDU01", ""), "TVDDC", "Click")(1), "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub Upload_ChangeOnCheckerMenu_WaitsForApproval()
        Dim SLNo As String = New02("DDU02")
        ' The maker's change to coll2.xml on DDU02 is only queued.
        Assert.Equal("P001", Msgs(Save02("DDU02", "MC", "MAKER", SLNo)(1)))
        ' Until approval the record keeps coll1.xml with SendToEdit Y, and coll1's two collections
        ' stay loaded.
        Assert.Equal({"coll1.xml|Y|Y", "2|800.00"}, {Stored02("DDU02", SLNo), Loaded(SLNo)})
        Assert.Equal("P003", Msgs(Save02("DDU02", "A", "CHECKER", SLNo)(1)))
        ' Approval swaps in coll2.xml and its single 1000.00 collection and clears SendToEdit.
        Assert.Equal({"coll2.xml|Y|N", "1|1000.00"}, {Stored02("DDU02", SLNo), Loaded(SLNo)})
    End Sub

    ''' <summary>
    ''' The checker's reject on DDU02 only marks the file rejected: a new file stays unapproved and is not
    ''' posted, a second reject is refused (V040); an approved file whose re-take was rejected keeps its file
    ''' and collections, also while it is taken in again.
    ''' </summary>
    <Fact>
    Public Sub Upload_WithChecker_Rejected_FileStaysAsItWas()
        Dim SLNo As String = Val(NewUp("DDU02", "coll1.xml")(1), "SLNo")
        Dim Reply() As String = Save02("DDU02", "R", "CHECKER", SLNo)
        ' The reject sets the queue entry's Status to R and the file to Approve N, Reject Y,
        ' SendToEdit N, and it leaves the collections loaded.
        Assert.Equal({"-1", "P004", "R", "N|Y|N", "2|800.00"}, {Reply(0), Msgs(Reply(1)), CStr(Scalar("SELECT Status FROM FRW_tUnAuth WHERE MnuID = 'DDU02' AND ScrMVal = @p0", "001|DDC901|" & SLNo & "|15-12-2026")),
                     CStr(Scalar("SELECT CONCAT_WS('|', Approve, Reject, SendToEdit) FROM " & Up & " WHERE DDCID = 'DDC901' AND BusnsDt = '2026-12-15' AND SLNo = @p0", SLNo)), Loaded(SLNo)})
        Reply = Save02("DDU02", "R", "CHECKER", SLNo)
        Assert.Equal({"0", "V040"}, {Reply(0), Msgs(Reply(1))})
        ' Every other branch-001 file is marked posted, so only the rejected file is left
        ' unposted. Posting then finds nothing with V199, so a rejected file is not posted.
        Scalar("UPDATE " & Up & " SET Posted = 'Y' WHERE BrID = '001' AND NOT (DDCID = 'DDC901' AND BusnsDt = '2026-12-15' AND SLNo = @p0)", SLNo)
        Assert.Equal("V199", Msgs(New OM_DDCPosting().FnSetToDB(PXml("15-12-2026"), "False")(1)))
        Dim Appr As String = New02("DDU02")
        Save02("DDU02", "MC", "MAKER", Appr)
        ' This rejects a queued change to an approved file.
        Assert.Equal("P004", Msgs(Save02("DDU02", "R", "CHECKER", Appr)(1)))
        ' After the reject the approved file keeps coll1.xml and its collections with SendToEdit
        ' N.
        Assert.Equal({"coll1.xml|Y|N", "2|800.00"}, {Stored02("DDU02", Appr), Loaded(Appr)})
        Save02("DDU02", "MC", "MAKER", Appr)
        ' Queuing the change again only sets SendToEdit Y, and coll1's collections stay in place
        ' meanwhile.
        Assert.Equal({"coll1.xml|Y|Y", "2|800.00"}, {Stored02("DDU02", Appr), Loaded(Appr)})
    End Sub

    ''' <summary>
    ''' An approved record made on the menu without a checker: a collector (its number), ledger group 901
    ''' of 200951 (""), a file of DDC901 (its SLNo).
    ''' </summary>
    Private Function New02(ByVal Mnu As String) As String
        Select Case Mnu
            ' Collectors and files are made on the menus without a checker, so they start out
            ' approved.
            Case "DDC02" : Return NewDDC("DDC01", NewCus())
            Case "DDU02" : Return Val(NewUp("DDU01", "coll1.xml")(1), "SLNo")
        End Select
        ' For CDD02 the key is "", because the example header of group 901 already exists and HXml
        ' ignores the key.
        Return ""
    End Function

    ''' <summary>
    ''' Tag on checker menu Mnu as Usr: collector Key to a new customer, group 901 to DDC902, file Key to coll2.xml.
    ''' </summary>
    Private Function Save02(ByVal Mnu As String, ByVal Tag As String, ByVal Usr As String, ByVal Key As String) As String()
        Select Case Mnu
            ' Only MC sends a new customer, so an approved change always differs from the stored
            ' CusID. Every other tag sends an empty CusID.
            Case "DDC02" : Return New OM_DDCEnty().FnSetToDB(EXml(Tag, Mnu, Key, If(Tag = "MC", NewCus(), ""), Usr), False)
            Case "DDU02" : Return New OM_DDCUpload().FnSetToDB(UXml(Tag, Mnu, Key, "coll2.xml", Usr), False)
        End Select
        ' Any menu other than DDC02 and DDU02 goes to the ledger header screen with DDC902 as the
        ' new collector, and Key is not used.
        Return New OM_ChangeDDCID().FnSetToDB(HXml(Tag, Mnu, "DDC902", Usr), False)
    End Function

    ''' <summary>
    ''' The stored record of New02: customer, collector or file name, then Approve and SendToEdit.
    ''' </summary>
    Private Function Stored02(ByVal Mnu As String, ByVal Key As String) As String
        Select Case Mnu
            ' Each of the three queries returns its fields in the same order: key value, Approve,
            ' SendToEdit.
            Case "DDC02" : Return CStr(Scalar("SELECT CONCAT_WS('|', CusID, Approve, SendToEdit) FROM DEP_tDDCEntity WHERE BrID = '001' AND DDCNo = @p0", Key))
            Case "DDU02" : Return CStr(Scalar("SELECT CONCAT_WS('|', FileName, Approve, SendToEdit) FROM " & Up & " WHERE DDCID = 'DDC901' AND BusnsDt = '2026-12-15' AND SLNo = @p0", Key))
        End Select
        Return CStr(Scalar("SELECT CONCAT_WS('|', DDCID, Approve, SendToEdit) FROM DEP_tInstLdgrHdr WHERE InsGrpID = 901 AND AcctID = '200951'"))
    End Function

    ''' <summary>
    ''' A change on a checker menu only marks the approved record pending; a reject leaves it approved as
    ''' it was, and the approval writes the change.
    ''' </summary>
    <Theory>
    <InlineData("DDC02")>
    <InlineData("CDD02")>
    Public Sub CheckerMenu_ChangeWaits_RejectLeavesRecord_ApprovalWritesIt(ByVal Mnu As String)
        Dim Key As String = New02(Mnu), Before As String = Stored02(Mnu, Key)
        Assert.Equal("-1", Save02(Mnu, "MC", "MAKER", Key)(0))
        ' A queued change only turns SendToEdit from N to Y. "cus|Y|N" becomes "cus|Y|Y", while
        ' the first field stays as before.
        Assert.Equal(Before.Remove(Before.Length - 1) & "Y", Stored02(Mnu, Key))
        Assert.Equal("P004", Msgs(Save02(Mnu, "R", "CHECKER", Key)(1)))
        Assert.Equal(Before, Stored02(Mnu, Key))
        Assert.Equal("-1", Save02(Mnu, "MC", "MAKER", Key)(0))
        Assert.Equal("P003", Msgs(Save02(Mnu, "A", "CHECKER", Key)(1)))
        ' After approval the first field holds the changed value.
        Assert.NotEqual(Before, Stored02(Mnu, Key))
        Assert.EndsWith("|Y|N", Stored02(Mnu, Key))
    End Sub

    ''' <summary>
    ''' Refused approvals answer "0" with their message and write nothing: nothing pending (P014), the
    ''' maker approving his own change (P007), a rejected change (V040).
    ''' </summary>
    <Theory>
    <InlineData("DDC02")>
    <InlineData("CDD02")>
    <InlineData("DDU02")>
    Public Sub CheckerMenu_RefusedApprovals(ByVal Mnu As String)
        Dim Key As String = New02(Mnu)
        Dim Reply() As String = Save02(Mnu, "A", "CHECKER", Key)
        ' Approving when nothing is queued is refused with P014.
        Assert.Equal({"0", "P014"}, {Reply(0), Msgs(Reply(1))})
        Save02(Mnu, "MC", "MAKER", Key)
        ' The pending state is kept to check that the refusals below write nothing.
        Dim Pending As String = Stored02(Mnu, Key)
        Reply = Save02(Mnu, "A", "MAKER", Key)
        ' The maker cannot approve his own queued change, and the answer is P007.
        Assert.Equal({"0", "P007"}, {Reply(0), Msgs(Reply(1))})
        ' This marks every queue entry of the menu rejected, so the next approval meets a rejected
        ' change.
        Scalar("UPDATE FRW_tUnAuth SET Status = 'R' WHERE MnuID = @p0", Mnu)
        Reply = Save02(Mnu, "A", "CHECKER", Key)
        Assert.Equal({"0", "V040", Pending}, {Reply(0), Msgs(Reply(1)), Stored02(Mnu, Key)})
    End Sub

    Private Function PXml(ByVal BusnsDt As String) As String
        ' Posting requests name the upload table, with an empty DDCID and only the date varying.
        Return Xml("E", "DDP01", "MAKER", Up, "BrID=001;BusnsDt=" & BusnsDt & ";DDCID=")
    End Function

    <Fact>
    Public Sub Posting_PostsApprovedFilesThroughTheLedger_ThenNothingLeft()
        Assert.Equal("001", Val(New OM_DDCPosting().FnInitPage(PXml(""))(1), "OprBrID"))
        ' Every existing file of branch 001 is marked posted first, so the posting below takes
        ' only the new coll1.xml.
        Scalar("UPDATE Dep_tDDCUpLoad SET Posted = 'Y' WHERE BrID = '001'")
        Dim SLNo As String = Val(NewUp("DDU01", "coll1.xml")(1), "SLNo")
        Assert.Equal("P040", Msgs(New OM_DDCPosting().FnSetToDB(PXml("15-12-2026"), "False")(1)))
        ' The collection rows of the file name the ledger group that the posting filled.
        Dim Grp As Object = Scalar("SELECT MAX(InsGrpID) FROM DEP_tDDCUpLoadData WHERE DDCID = 'DDC901' AND BusnsDt = '2026-12-15' AND SLNo = @p0", SLNo)
        ' MIN(Approve) is "Y" only if no header of the group is "N". The group has 2 headers, all
        ' under DDC901.
        Assert.Equal("DDC901|Y|2", CStr(Scalar("SELECT CONCAT_WS('|', MAX(DDCID), MIN(Approve), COUNT(*)) FROM DEP_tInstLdgrHdr WHERE BusnDt = '2026-12-15' AND InsGrpID = @p0", Grp)))
        ' The principal balance of 200951 after posting is 1000.
        Assert.Equal(1000D, CDec(Scalar("SELECT PrinBaln FROM DEP_tDepAcctMst WHERE AcctID = '200951'")))
        Dim Reply() As String = New OM_DDCPosting().FnSetToDB(PXml("15-12-2026"), "False")
        ' A second posting finds nothing left and answers status "1" with V199, unlike the "0" of
        ' refusals.
        Assert.Equal({"1", "V199"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Posting_DateAfterBusinessDate_RefusedV820()
        ' 16-12-2026 is one day after the business date 15-12-2026 and is refused with V820.
        Dim Reply() As String = New OM_DDCPosting().FnSetToDB(PXml("16-12-2026"), "False")
        Assert.Equal({"0", "V820"}, {Reply(0), Msgs(Reply(1))})
    End Sub

End Class
