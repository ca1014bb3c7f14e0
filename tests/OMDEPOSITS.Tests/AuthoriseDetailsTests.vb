Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' The authorised-person screen's jobs through OM_AuthoriseDetails. New persons take ids of sequence
''' AUTH; their addresses are SAM_tAddDetl rows of purpose AUTH.
''' </summary>
Public Class AuthoriseDetailsTests
    Inherits AcctPartyTests

    ''' <summary>
    ''' One-address grid in the same NewDataSet/ITEMDET attribute form that Grid builds. Person
    ''' embeds it as each row's AuthAddress by default, and the tests look for its city and street
    ''' again in SAM_tAddDetl and in fetched grids.
    ''' </summary>
    Private Const Addr As String = "<NewDataSet><ITEMDET AddType=""PER"" Address1=""7 Park Street"" City=""Pune"" STATUS=""I"" /></NewDataSet>"
    ''' <summary>
    ''' Two address rows of different AddType. A new person saved with it must end up with two
    ''' SAM_tAddDetl rows of purpose AUTH.
    ''' </summary>
    Private Const TwoAddr As String = "<NewDataSet><ITEMDET AddType=""PER"" Address1=""9 Mall Road"" STATUS=""I"" /><ITEMDET AddType=""OFF"" Address1=""1 Fort"" STATUS=""I"" /></NewDataSet>"

    ''' <summary>
    ''' Builds the authorised-person request on link table DEP_tAcctAuthLnk, keyed by the test's own
    ''' account Acct with empty D* fields. Its control table carries IfExists and the grid, and its
    ''' DEP_tAuthoriseDetl table holds only AuthID. Hdu passes through as the id of a queue entry,
    ''' history row or draft, whichever the tag needs.
    ''' </summary>
    Private Function AXml(ByVal Tag As String, ByVal Mnu As String, Optional ByVal Rows() As String = Nothing, Optional ByVal Usr As String = "MAKER",
                          Optional ByVal Hdu As String = "", Optional ByVal AuthID As String = "", Optional ByVal IfExists As String = "N") As String
        ' With Rows left Nothing, Grid gets a Nothing array and returns "", so jobs without grid
        ' rows (approve, delete, fetch) send an empty GrdAuthDet_GrdXml.
        Return Xml(Tag, Mnu, Usr, "DEP_tAcctAuthLnk", "BrID=001;PrdID=FD01;AcctID=" & Acct & ";DBrID=;DPrdID=;DAcctID=", Hdu,
            Ctl("oprtnbr", "", "IfExists", IfExists, "AuthAdd", "", "GrdAuthDet_GrdXml", Grid(Rows), "GrdAuthDet_DelRows", ""),
            Tbl("DEP_tAuthoriseDetl", "AuthBrID=001;AuthID=" & AuthID & ";Title=;initial=;ApplntLName="))
    End Function

    ''' <summary>
    ''' A grid row: a new person (no ID) named Name, or the stored person ID.
    ''' </summary>
    Private Shared Function Person(Optional ByVal ID As String = "", Optional ByVal Name As String = "Kiran Shah", Optional ByVal St As String = "N",
                                   Optional ByVal Address As String = Addr) As String
        ' The address XML travels as the value of field AuthAddress. Grid splits the row on ';'
        ' and each field at its first '=', so the inner '=' and quotes stay in the value, where
        ' XAttribute escapes them. An address containing ';' would be cut apart. IfExists is Y
        ' exactly when an ID is given.
        Return "AuthID=" & ID & ";AuthBrID=001;Title=Mr;initial=K;ApplntLName=" & Name & ";IfExists=" & If(ID = "", "N", "Y") & ";GrdRecStatus=" & St & ";AuthAddress=" & Address
    End Function

    Private Function Save(ByVal Tag As String, ByVal Mnu As String, ByVal ParamArray Rows() As String) As String()
        ' Always runs as MAKER, the default user of AXml.
        Return New OM_AuthoriseDetails().FnSetToDB(AXml(Tag, Mnu, Rows), "false")
    End Function

    Private Function Persons() As String
        ' Gives "" when the account has no links, as the delete test expects.
        Return Links("DEP_tAcctAuthLnk", "AuthID")
    End Function

    Private Function LastID() As String
        ' Tests call it right after a save that added one person, to take that person's id; after
        ' two new persons it gives the greater id.
        Return CStr(Scalar("SELECT MAX(AuthID) FROM DEP_tAcctAuthLnk WHERE AcctID = @p0", Acct))
    End Function

    ''' <summary>
    ''' ENABLE and FOCUSTOCTRL of the reply's last task row for control CtlID.
    ''' </summary>
    Private Function Task(ByVal Reply As String, ByVal CtlID As String) As String
        ' Last picks the final task row for the control, since a reply may touch the same control
        ' more than once. With no such row Last throws and the test fails.
        Dim Row As XElement = XElement.Parse(Reply).Descendants("TBLOMTASK").Last(Function(t) t.Element("CTLID").Value = CtlID)
        ' For example "n|" is a disabled field with no focus target, and "n|TXTAuthBrID" is one
        ' disabled with focus sent to another control.
        Return Row.Element("ENABLE").Value & "|" & Row.Element("FOCUSTOCTRL").Value
    End Function

    <Fact>
    Public Sub InitPage_StampsOperatingBranch()
        Dim Reply() As String = New OM_AuthoriseDetails().FnInitPage(AXml("N", "AUT01"))
        ' AXml sends oprtnbr empty, so the 001 is filled in by the screen.
        Assert.Equal({"-1", "001"}, {Reply(0), Val(Reply(1), "oprtnbr")})
    End Sub

    <Fact>
    Public Sub FetchNew_NoPersons_AuthIDDisabledDescriptions()
        Dim Reply() As String = New OM_AuthoriseDetails().FnFetchFrmDB(AXml("N", "AUT01"))
        ' No persons are linked yet. DAcctID comes back with the holder name of the account row
        ' the base constructor inserted, and TXTAuthID is disabled with no focus target.
        Assert.Equal({"-1", "Asha Rao", "n|"}, {Reply(0), Val(Reply(1), "DAcctID"), Task(Reply(1), "TXTAuthID")})
    End Sub

    <Fact>
    Public Sub SaveNew_NoChecker_NewPersonNumberedWithAddressOnce()
        Dim Reply() As String = Save("NC", "AUT01", Person())
        Assert.Equal("-1", Reply(0))
        ' On a menu without a checker, the new person's id is reported in the message text and the
        ' link is approved at once.
        Assert.Contains("AuthID is : " & LastID(), Reply(1))
        Assert.Equal(LastID() & ":Y", Persons())
        Assert.Equal("Pune|Y", CStr(Scalar("SELECT CONCAT_WS('|', City, Approve) FROM SAM_tAddDetl WHERE PURPOSE = 'AUTH' AND ID = @p0", LastID())))
    End Sub

    <Fact>
    Public Sub SaveNew_RefusesUnknownStoredUnnamedAndTwiceEntered()
        Save("NC", "AUT01", Person())
        ' Sends four rows in one save: an id absent from the database, a new person with an empty
        ' name, and the just-saved person twice. The whole save answers 0 with three message ids.
        ' V002 is also the answer for the absent id A09999 in the TextChanged test.
        Dim Reply() As String = Save("MC", "AUT01", Person("A09999"), Person(Name:=""), Person(LastID()), Person(LastID()))
        Assert.Equal({"0", "V002 V711 V870"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Modify_ShowsAddress_SaveAddsPersonWithTwoAddressesKeepsHistory_View_UnknownHistoryP019()
        Save("NC", "AUT01", Person())
        Dim First As String = LastID()
        Assert.Contains("7 Park Street", Val(New OM_AuthoriseDetails().FnFetchFrmDB(AXml("M", "AUT01"))(1), "GrdAuthDet_GrdXml"))
        ' Keeps the stored person (status U, no address sent) and adds a new one with two
        ' addresses. The message list is compared untrimmed, with its leading space.
        Dim Reply() As String = Save("MC", "AUT01", Person(First, St:="U", Address:=""), Person(Name:="Leela Iyer", Address:=TwoAddr))
        Assert.Equal({"-1", " P001"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal(First & ":Y|" & LastID() & ":Y", Persons())
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM SAM_tAddDetl WHERE PURPOSE = 'AUTH' AND ID = @p0", LastID())))
        Assert.Contains("Leela Iyer", Val(New OM_AuthoriseDetails().FnFetchFrmDB(AXml("V", "AUT01"))(1), "GrdAuthDet_GrdXml"))
        ' Takes the latest history row, which this modify wrote; fetched with tag H it shows the
        ' grid as it was before, with the first person but not the added one.
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM DEP_tAcctAuthLnk_H WHERE AcctID = @p0", Acct))
        Dim strGrid As String = Val(New OM_AuthoriseDetails().FnFetchFrmDB(AXml("H", "AUT01", Hdu:=Hist))(1), "GrdAuthDet_GrdXml")
        Assert.True(strGrid.Contains("Kiran Shah") AndAlso Not strGrid.Contains("Leela Iyer"))
        ' A history id with no row answers 0 with P019.
        Reply = New OM_AuthoriseDetails().FnFetchFrmDB(AXml("H", "AUT01", Hdu:="99999"))
        Assert.Equal({"0", "P019"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Checker_PendingLoadedApproved_ThenChangeRejected()
        Save("NC", "AUT02", Person())
        Dim ID As String = LastID()
        ' On AUT02 the link waits unapproved (N) until a checker acts.
        Assert.Equal(ID & ":N", Persons())
        ' The checker loads the pending entry by its FRW_tUnAuth UnAuthID for this menu and key.
        Dim Reply() As String = New OM_AuthoriseDetails().FnFetchFrmDB(AXml("U", "AUT02", Usr:="CHECKER", Hdu:=CStr(Queue("AUT02"))))
        Assert.Contains("Kiran Shah", Val(Reply(1), "GrdAuthDet_GrdXml"))
        Assert.Equal("P003", Msgs(New OM_AuthoriseDetails().FnSetToDB(AXml("A", "AUT02", Usr:="CHECKER"), "false")(1)))
        ' Approval also stamps the checker on the person's address row.
        Assert.Equal(ID & ":Y|CHECKER", Persons() & "|" & CStr(Scalar("SELECT LstApprvdBy FROM SAM_tAddDetl WHERE PURPOSE = 'AUTH' AND ID = @p0", ID)))
        Dim Moved As String = "<NewDataSet><ITEMDET PURPOSE=""AUTH"" ID=""" & ID & """ AddType=""PER"" Address1=""8 Park Street"" STATUS=""U"" /></NewDataSet>"
        Assert.Equal("P001", Msgs(Save("MC", "AUT02", Person(ID, St:="U", Address:=Moved))(1)))
        ' Rows is an optional array here, not a ParamArray, so an array literal is needed.
        Reply = New OM_AuthoriseDetails().FnSetToDB(AXml("R", "AUT02", {Person(ID, St:="U")}, Usr:="CHECKER"), "false")
        Assert.Equal({"-1", "P004", "R"}, {Reply(0), Msgs(Reply(1)), CStr(Queue("AUT02", "Status"))})
        ' After the reject the queue entry stands at R and the stored address keeps its approved
        ' street.
        Assert.Equal("7 Park Street", CStr(Scalar("SELECT Address1 FROM SAM_tAddDetl WHERE PURPOSE = 'AUTH' AND ID = @p0", ID)))
    End Sub

    ''' <summary>
    ''' A pending save of persons the first of whom has no address, the others one each,
    ''' and its approval, which leaves the persons, links and addresses approved.
    ''' </summary>
    <Fact>
    Public Sub Checker_PersonsWithAndWithoutAddress_ApprovedWithTheirAddresses()
        ' Saves three new persons, the first with no address. The reply's message ids are trimmed
        ' before comparing.
        Dim Reply() As String = Save("NC", "AUT02", Person(Name:="Gopal Rao", Address:=""), Person(Name:="Hema Rao"), Person(Name:="Esha Jain"))
        Assert.Equal({"-1", "P006"}, {Reply(0), Msgs(Reply(1)).Trim()})
        Assert.Equal("P003", Msgs(New OM_AuthoriseDetails().FnSetToDB(AXml("A", "AUT02", Usr:="CHECKER"), "false")(1)))
        ' Restricts the person and address queries to persons linked to this account.
        Dim strIn As String = " IN (SELECT AuthID FROM DEP_tAcctAuthLnk WHERE AcctID = @p0)"
        ' Each query gives the distinct Approve:SendToEdit pairs, so a single value per table
        ' means every row agrees. The addresses count 2 because only two of the three persons sent
        ' one.
        Assert.Equal({"Y:N", "Y:N", "Y:N:2"}, {
            CStr(Scalar("SELECT GROUP_CONCAT(DISTINCT CONCAT(Approve, ':', SendToEdit)) FROM DEP_tAcctAuthLnk WHERE AcctID = @p0", Acct)),
            CStr(Scalar("SELECT GROUP_CONCAT(DISTINCT CONCAT(Approve, ':', SendToEdit)) FROM DEP_tAuthoriseDetl WHERE AuthID" & strIn, Acct)),
            CStr(Scalar("SELECT CONCAT(GROUP_CONCAT(DISTINCT CONCAT(Approve, ':', SendToEdit)), ':', COUNT(*)) FROM SAM_tAddDetl WHERE PURPOSE = 'AUTH' AND ID" & strIn, Acct))})
    End Sub

    Protected Overrides ReadOnly Property Checker() As String()
        Get
            ' The menu with a checker, link table and id column that the shared tests of
            ' AcctPartyTests work on.
            Return {"AUT02", "DEP_tAcctAuthLnk", "AuthID"}
        End Get
    End Property

    Protected Overrides Function Run(ByVal Tag As String, ByVal Usr As String, ByVal ParamArray Rows() As String) As String()
        ' Tag D goes to FnDeleteFrmDB and any other tag to FnSetToDB, always on menu AUT02.
        If Tag = "D" Then Return New OM_AuthoriseDetails().FnDeleteFrmDB(AXml(Tag, "AUT02", Rows, Usr))
        Return New OM_AuthoriseDetails().FnSetToDB(AXml(Tag, "AUT02", Rows, Usr), "false")
    End Function

    Protected Overrides Function Rows(ByVal IDs() As String) As String()
        ' Two new persons, each with the default address.
        If IDs Is Nothing Then Return {Person(), Person(Name:="Leela Iyer")}
        ' The IDs come in ID order from Links. The first is kept with no address sent, and the
        ' second is marked D for deletion.
        Return {Person(IDs(0), St:="U", Address:=""), Person(IDs(1), St:="D")}
    End Function

    <Fact>
    Public Sub Drafts_SaveLoadUpdateConfirm()
        Assert.Equal("P005", Msgs(Save("NF", "AUT01", Person())(1)))
        ' The newest draft saved under this account's key.
        Dim Draft As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE ScrMVal = @p0", Key))
        Assert.Contains("Kiran Shah", Val(New OM_AuthoriseDetails().FnFetchFrmDB(AXml("G", "AUT01", Hdu:=Draft))(1), "GrdAuthDet_GrdXml"))
        Dim strXml As String = AXml("GF", "AUT01", {Person(Name:="Leela Iyer")}, Hdu:=Draft)
        Assert.Equal("P005", Msgs(New OM_AuthoriseDetails().FnSetToDB(strXml, "false")(1)))
        ' Sends the same request with its tag swapped from GF to GC by the tag's element text, so
        ' the confirm carries exactly the updated grid.
        Assert.Equal("-1", New OM_AuthoriseDetails().FnSetToDB(strXml.Replace(">GF<", ">GC<"), "false")(0))
        Assert.Equal("Leela Iyer", CStr(Scalar("SELECT ApplntLName FROM DEP_tAuthoriseDetl WHERE AuthID = @p0", LastID())))
        ' Confirming removes the draft.
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

    <Fact>
    Public Sub Delete_ApprovedRefusedV099_PendingDeletedWithPersonAndAddress()
        Save("NC", "AUT01", Person())
        Dim Reply() As String = New OM_AuthoriseDetails().FnDeleteFrmDB(AXml("D", "AUT01"))
        ' A person approved on the no-checker menu cannot be deleted: 0 with V099.
        Assert.Equal({"0", "V099"}, {Reply(0), Msgs(Reply(1))})
        Save("MC", "AUT02", Person(Name:="Leela Iyer"))
        Dim ID As String = LastID()
        ' Deleting on AUT02 after the pending save answers P002. It leaves the account with no
        ' links at all, no address for the new person and no queue entry.
        Reply = New OM_AuthoriseDetails().FnDeleteFrmDB(AXml("D", "AUT02"))
        Assert.Equal({"-1", "P002", ""}, {Reply(0), Msgs(Reply(1)), Persons()})
        Assert.Null(Scalar("SELECT 1 FROM SAM_tAddDetl WHERE PURPOSE = 'AUTH' AND ID = @p0", ID))
        Assert.Null(Queue("AUT02"))
    End Sub

    <Fact>
    Public Sub Events_IfExistsTogglesAuthID_AuthIDLoadsPersonOrRefusesV002()
        ' A click on CHKIfExists with no person disables TXTAuthID and moves focus to TXTAuthBrID.
        Assert.Equal("n|TXTAuthBrID", Task(New OM_AuthoriseDetails().FnCallFrmUIEvent(AXml("N", "AUT01"), "CHKIfExists", "Click")(1), "TXTAuthID"))
        Save("NC", "AUT01", Person())
        ' With IfExists Y, entering a stored id loads the person's name and address and enables
        ' TXTAuthID with no focus target.
        Dim Reply() As String = New OM_AuthoriseDetails().FnCallFrmUIEvent(AXml("N", "AUT01", AuthID:=LastID(), IfExists:="Y"), "TXTAuthID", "TextChanged")
        Assert.Equal({"-1", "Kiran Shah", "y|"}, {Reply(0), Val(Reply(1), "ApplntLName"), Task(Reply(1), "TXTAuthID")})
        Assert.Contains("7 Park Street", Val(Reply(1), "AuthAdd"))
        Reply = New OM_AuthoriseDetails().FnCallFrmUIEvent(AXml("N", "AUT01", AuthID:="A09999", IfExists:="Y"), "TXTAuthID", "TextChanged")
        Assert.Equal({"0", "V002"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub List_ByPurpose()
        ' The list for PRDTOPLVL must include product FD01.
        Assert.Contains("FD01", CStr(New OM_AuthoriseDetails().FnRtnListItem("PRDTOPLVL", AXml("N", "AUT01"))))
    End Sub

End Class
