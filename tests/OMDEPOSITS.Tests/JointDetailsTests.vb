Imports OM_DEPOSITS.DEPOSITS_OM

''' <summary>
''' The joint-holder screen's jobs through OM_JointDetails. Holders C011 and C012 have addresses;
''' C001 owns the account.
''' </summary>
Public Class JointDetailsTests
    Inherits AcctPartyTests

    ''' <summary>
    ''' Builds a request for the link table of branch 001, product FD01 and the test account, with
    ''' AccType defaulting to JNTLY, the grid built from Rows, any deleted grid rows, and the holder
    ''' and customer detail tables.
    ''' </summary>
    Private Function JXml(ByVal Tag As String, ByVal Mnu As String, Optional ByVal Rows() As String = Nothing, Optional ByVal Usr As String = "MAKER",
                          Optional ByVal Hdu As String = "", Optional ByVal HldrID As String = "", Optional ByVal AccType As String = "JNTLY", Optional ByVal DelRows As String = "") As String
        Return Xml(Tag, Mnu, Usr, "DEP_tAcctJntHldrLnk", "BrID=001;PrdID=FD01;AcctID=" & Acct & ";DBrID=;DPrdID=;DAcctID=;JntHldrID=" & HldrID, Hdu,
            Ctl("OprtnBranch", "", "AccType", AccType, "HdnAddr", "", "JointAdd", "", "GrdJointDet_GrdXml", Grid(Rows), "GrdJointDet_DelRows", DelRows),
            Tbl("DEP_tDepJointHldrDetl", "JntHldrBrID=001") & Tbl("CUS_tCusMst", "MemLName="))
    End Function

    Private Shared Function Hldr(ByVal ID As String, Optional ByVal St As String = "N") As String
        ' Builds one grid row for a holder of branch 001; St is the row's grid status, with N for
        ' new, U for changed and D for deleted.
        Return "JntHldrBrID=001;JntHldrID=" & ID & ";MemLName=;GrdRecStatus=" & St & ";JNADD="
    End Function

    Private Function Save(ByVal Tag As String, ByVal Mnu As String, ByVal ParamArray IDs() As String) As String()
        ' Rows are marked U for a modify save and N otherwise; the second argument is the string
        ' "False".
        Return New OM_JointDetails().FnSetToDB(JXml(Tag, Mnu, IDs.Select(Function(i) Hldr(i, If(Tag = "MC", "U", "N"))).ToArray()), "False")
    End Function

    Private Function Holders() As String
        ' Each link appears as the holder ID and its approval flag, for example "C011:Y", with
        ' links joined by "|"; the result is empty when the account has none.
        Return Links("DEP_tAcctJntHldrLnk", "JntHldrID")
    End Function

    <Fact>
    Public Sub InitPage_RefusesSelfAndMinorAccounts()
        ' A joint account opens the page.
        Assert.Equal("-1", New OM_JointDetails().FnInitPage(JXml("N", "JNT01"))(0))
        For Each strType As String In {"SLF", "MINACCT"}
            Dim Reply() As String = New OM_JointDetails().FnInitPage(JXml("N", "JNT01", AccType:=strType))
            ' Self and minor accounts are refused with "0", yet the reply still carries operating
            ' branch 001.
            Assert.Equal({"0", "001"}, {Reply(0), Val(Reply(1), "OprtnBranch")})
        Next
    End Sub

    <Fact>
    Public Sub FetchNew_NoHoldersDescriptionsOnly_UnknownAccountV002()
        Dim Reply() As String = New OM_JointDetails().FnFetchFrmDB(JXml("N", "JNT01"))
        ' A new fetch returns "-1" with the branch and owner descriptions and an empty grid.
        Assert.Equal({"-1", "Main Branch", "Asha Rao", ""}, {Reply(0), Val(Reply(1), "DBrID"), Val(Reply(1), "DAcctID"), Val(Reply(1), "GrdJointDet_GrdXml")})
        ' Swapping in an account ID that does not exist gives V002.
        Reply = New OM_JointDetails().FnFetchFrmDB(JXml("N", "JNT01").Replace(Acct, "X0"))
        Assert.Equal({"0", "V002"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub SaveNew_NoChecker_LinksApproved_ModifyShowsCustomerAddresses()
        ' JNT01 has no checker, so the link is approved at once.
        Assert.Equal("-1", Save("NC", "JNT01", "C011")(0))
        Assert.Equal("C011:Y", Holders())
        Dim Reply() As String = New OM_JointDetails().FnFetchFrmDB(JXml("M", "JNT01"))
        Assert.Equal({"-1", "Authorised"}, {Reply(0), Val(Reply(1), "EVRECSTATUS")})
        ' The grid shows the holder's address taken from the customer records.
        Assert.Contains("4 Hill Road", Val(Reply(1), "GrdJointDet_GrdXml"))
    End Sub

    <Fact>
    Public Sub SaveNew_RefusesOwnUnknownAndTwiceEnteredHolders()
        Dim Reply() As String = Save("NC", "JNT01", "C001", "C099", "C011", "C011")
        ' The owner gives V002, the unknown ID gives V025 and the repeated C011 gives V870, in row
        ' order; the valid first C011 is not saved either.
        Assert.Equal({"0", "V002 V025 V870"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("", Holders())
    End Sub

    <Fact>
    Public Sub SaveModify_NoChecker_ReplacesHolders_ViewAndHistory()
        Save("NC", "JNT01", "C011")
        ' C012 comes in as a new row, and C011 goes out through the deleted-rows list.
        Dim Reply() As String = New OM_JointDetails().FnSetToDB(JXml("MC", "JNT01", {Hldr("C012")}, DelRows:=Grid(Hldr("C011", "U"))), "False")
        Assert.Equal({"-1", "P001", "C012:Y"}, {Reply(0), Msgs(Reply(1)), Holders()})
        Assert.Contains("Vikram Rao", Val(New OM_JointDetails().FnFetchFrmDB(JXml("V", "JNT01"))(1), "GrdJointDet_GrdXml"))
        Dim Hist As String = CStr(Scalar("SELECT MAX(HistID) FROM DEP_tAcctJntHldrLnk_H WHERE AcctID = @p0", Acct))
        ' The latest history entry holds the holder set from before the change, so it shows C011
        ' and not C012.
        Reply = New OM_JointDetails().FnFetchFrmDB(JXml("H", "JNT01", Hdu:=Hist))
        Dim strGrid As String = Val(Reply(1), "GrdJointDet_GrdXml")
        Assert.True(strGrid.Contains("C011") AndAlso Not strGrid.Contains("C012") AndAlso Val(Reply(1), "EVRECSTATUS") = "Authorised")
    End Sub

    <Fact>
    Public Sub View_NoHoldersP019_UnknownHistoryRefusedP019()
        Assert.Equal("P019", Msgs(New OM_JointDetails().FnFetchFrmDB(JXml("V", "JNT01"))(1)))
        ' A history ID that does not exist is refused in the same way as an empty view.
        Dim Reply() As String = New OM_JointDetails().FnFetchFrmDB(JXml("H", "JNT01", Hdu:="99999"))
        Assert.Equal({"0", "P019"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub Checker_PendingLoaded_SameUserRefusedP007_Approved()
        Save("NC", "JNT02", "C011")
        ' JNT02 needs a checker, so the saved link stays unapproved until approval.
        Assert.Equal("C011:N", Holders())
        ' The checker's fetch uses the queue entry's ID to load the pending holders.
        Dim Reply() As String = New OM_JointDetails().FnFetchFrmDB(JXml("U", "JNT02", Usr:="CHECKER", Hdu:=CStr(Queue("JNT02"))))
        Assert.Contains("C011", Val(Reply(1), "GrdJointDet_GrdXml"))
        Reply = New OM_JointDetails().FnSetToDB(JXml("A", "JNT02"), "False")
        ' The user who made the change cannot approve it.
        Assert.Equal({"0", "P007"}, {Reply(0), Msgs(Reply(1))})
        Assert.Equal("P003", Msgs(New OM_JointDetails().FnSetToDB(JXml("A", "JNT02", Usr:="CHECKER"), "False")(1)))
        Assert.Equal("C011:Y", Holders())
        ' Approval by another user approves the link and removes the queue entry.
        Assert.Null(Queue("JNT02"))
    End Sub

    Protected Overrides ReadOnly Property Checker() As String()
        Get
            ' Gives the inherited AcctPartyTests a menu with a checker, the link table and its
            ' holder column.
            Return {"JNT02", "DEP_tAcctJntHldrLnk", "JntHldrID"}
        End Get
    End Property

    Protected Overrides Function Run(ByVal Tag As String, ByVal Usr As String, ByVal ParamArray Rows() As String) As String()
        ' Deletes go to FnDeleteFrmDB and every other tag goes to FnSetToDB, all on JNT02.
        If Tag = "D" Then Return New OM_JointDetails().FnDeleteFrmDB(JXml(Tag, "JNT02", Rows, Usr))
        Return New OM_JointDetails().FnSetToDB(JXml(Tag, "JNT02", Rows, Usr), "False")
    End Function

    Protected Overrides Function Rows(ByVal IDs() As String) As String()
        ' With no IDs, two new holders are returned; otherwise the first ID is marked changed and
        ' the second deleted.
        If IDs Is Nothing Then Return {Hldr("C011"), Hldr("C012")}
        Return {Hldr(IDs(0), "U"), Hldr(IDs(1), "D")}
    End Function

    <Fact>
    Public Sub Drafts_SaveLoadUpdateConfirm()
        ' NF keeps the screen as a draft, returning P005, instead of saving links.
        Assert.Equal("P005", Msgs(Save("NF", "JNT01", "C011")(1)))
        ' Takes the newest draft saved under this account's key.
        Dim Draft As String = CStr(Scalar("SELECT MAX(DraftID) FROM FRW_tDraft WHERE ScrMVal = @p0", Key))
        Assert.Contains("C011", Val(New OM_JointDetails().FnFetchFrmDB(JXml("G", "JNT01", Hdu:=Draft))(1), "GrdJointDet_GrdXml"))
        Dim strXml As String = JXml("GF", "JNT01", {Hldr("C011"), Hldr("C012")}, Hdu:=Draft)
        ' GF updates the draft, again returning P005.
        Assert.Equal("P005", Msgs(New OM_JointDetails().FnSetToDB(strXml, "False")(1)))
        ' GC confirms the draft: both links are saved as approved, and the draft is removed.
        Assert.Equal("-1", New OM_JointDetails().FnSetToDB(strXml.Replace(">GF<", ">GC<"), "False")(0))
        Assert.Equal("C011:Y|C012:Y", Holders())
        Assert.Null(Scalar("SELECT 1 FROM FRW_tDraft WHERE DraftID = @p0", Draft))
    End Sub

    <Fact>
    Public Sub Delete_ApprovedRefusedV099_PendingChangeDeleted()
        Save("NC", "JNT01", "C011")
        Dim Reply() As String = New OM_JointDetails().FnDeleteFrmDB(JXml("D", "JNT01"))
        ' An approved link under the no-checker menu cannot be deleted.
        Assert.Equal({"0", "V099"}, {Reply(0), Msgs(Reply(1))})
        Save("MC", "JNT02", "C011", "C012")
        ' A pending change on JNT02 can be deleted: the call returns P002, leaves no links and
        ' clears the change's queue entry.
        Reply = New OM_JointDetails().FnDeleteFrmDB(JXml("D", "JNT02"))
        Assert.Equal({"-1", "P002", ""}, {Reply(0), Msgs(Reply(1)), Holders()})
        Assert.Null(Queue("JNT02"))
    End Sub

    <Fact>
    Public Sub HolderEvent_LoadsCustomer_OwnCustomerV002_UnknownV025()
        Dim Reply() As String = New OM_JointDetails().FnCallFrmUIEvent(JXml("N", "JNT01", HldrID:="C012"), "TXTJntHldrID", "TextChanged")
        ' HdnAddr comes back "Y", and JointAdd holds the holder's address.
        Assert.Equal({"-1", "Vikram Rao", "Y"}, {Reply(0), Val(Reply(1), "MemLName"), Val(Reply(1), "HdnAddr")})
        Assert.Contains("9 Lake View", Val(Reply(1), "JointAdd"))
        For Each Pair As String() In {New String() {"C001", "V002"}, New String() {"C099", "V025"}}
            Reply = New OM_JointDetails().FnCallFrmUIEvent(JXml("N", "JNT01", HldrID:=Pair(0)), "TXTJntHldrID", "TextChanged")
            Assert.Equal({"0", Pair(1)}, {Reply(0), Msgs(Reply(1))})
        Next
        ' The account's own customer is refused also when the holder's branch is not the account's.
        Scalar("INSERT INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, CusID, Approve) VALUES ('002', 'FD01', @p0, 'C001', 'Y')", Acct & "B")
        ' Only the BrID element is changed, so the holder branch in the detail table stays 001
        ' while the account is the one at branch 002.
        Reply = New OM_JointDetails().FnCallFrmUIEvent(JXml("N", "JNT01", HldrID:="C001").Replace("<BrID>001</BrID>", "<BrID>002</BrID>").Replace(Acct, Acct & "B"), "TXTJntHldrID", "TextChanged")
        Assert.Equal({"0", "V002"}, {Reply(0), Msgs(Reply(1))})
    End Sub

    <Fact>
    Public Sub List_ByPurpose()
        ' PRDTOPLVL lists the product FD01 that the test account uses.
        Assert.Contains("FD01", CStr(New OM_JointDetails().FnRtnListItem("PRDTOPLVL", JXml("N", "JNT01"))))
    End Sub

End Class
