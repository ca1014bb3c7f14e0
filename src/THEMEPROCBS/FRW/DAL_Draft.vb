Namespace THEMEPROCBSFRW.FRW.TTDraft
''' <summary>
''' Drafts of screens in FRW_tDraft, on the connection and transaction of the unique id given.
''' </summary>
Public Class DAL_Draft

    Public Sub FnInitComp()
    End Sub

    ''' <summary>
    ''' Saves a new draft: "-1" with the new draft id in (1).
    ''' </summary>
    Public Function FnInsertDraft(ByVal UnqID As String, ByVal MnuID As String, ByVal ScrMVal As String, ByVal BrID As String, ByVal DispVal As String, ByVal XMLStr As String, ByVal UsrID As String, ByVal DtTime As String) As String()
        Dim RetArr(2) As String
        RetArr(1) = CStr(DAComCon.FnScalar(UnqID, "INSERT INTO FRW_tDraft (MnuID, ScrMVal, BrID, DispVal, ScrXML, CrtdBy, CrtdDt) VALUES (@mnu, @key, @br, @disp, @xml, @usr, @dt); SELECT LAST_INSERT_ID()",
            "@mnu", MnuID, "@key", ScrMVal, "@br", BrID, "@disp", DispVal, "@xml", XMLStr, "@usr", UsrID, "@dt", DtTime))
        RetArr(0) = "-1"
        Return RetArr
    End Function

    Public Function FnUpdateDraft(ByVal UnqID As String, ByVal DraftID As String, ByVal DispVal As String, ByVal XMLStr As String, ByVal UsrID As String, ByVal DtTime As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(DAComCon.FnExecute(UnqID, "UPDATE FRW_tDraft SET DispVal = @disp, ScrXML = @xml, LstModBy = @usr, LstModDt = @dt WHERE DraftID = @id",
            "@id", FnID(DraftID), "@disp", DispVal, "@xml", XMLStr, "@usr", UsrID, "@dt", DtTime) > 0, "-1", "0")
        Return RetArr
    End Function

    ''' <summary>
    ''' "-1" with the draft, its first cell the saved XML; "0" with a table of no rows.
    ''' </summary>
    Public Function FnGetDraft(ByVal UnqID As String, ByVal DraftID As String) As String()
        Return DAComCon.FnRtnArr(DAComCon.FnGetDS(UnqID, "SELECT ScrXML, DraftID, MnuID, ScrMVal, BrID, DispVal, CrtdBy, CrtdDt, LstModBy, LstModDt FROM FRW_tDraft WHERE DraftID = @id", "@id", FnID(DraftID)))
    End Function

    Public Function FnDeleteDraft(ByVal UnqID As String, ByVal DraftID As String) As String()
        Dim RetArr(2) As String
        RetArr(0) = If(DAComCon.FnExecute(UnqID, "DELETE FROM FRW_tDraft WHERE DraftID = @id", "@id", FnID(DraftID)) > 0, "-1", "0")
        Return RetArr
    End Function

    Private Function FnID(ByVal DraftID As String) As Object
        Return If(IsNumeric(DraftID), DraftID, Nothing)
    End Function

End Class
End Namespace
