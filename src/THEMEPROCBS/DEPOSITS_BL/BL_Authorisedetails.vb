Namespace THEMEPROCBS.DEPOSITS_BL
''' <summary>
''' Rules of the authorised-person screen. Results: "0" with the messages in (1); else "1" when
''' the account has authorised persons, "-1" when it has none yet, with the request in (1).
''' </summary>
Public Class BL_Authorisedetails

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' The deposit account exists.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return New clsPartyRules(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption, "DEP_tAcctAuthLnk").FnResult(UnqID, XMLStr)
    End Function

    Public Function FnViewvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return FnKeyvaldtn(UnqID, XMLStr)
    End Function

    ''' <summary>
    ''' The account exists; each person of the grid is a stored one (IfExists Y, V002) or a new one
    ''' with a name (V711), and entered once (V870).
    ''' </summary>
    Public Function FnRecordValidation(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim Chk As New clsPartyRules(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption, "DEP_tAcctAuthLnk")
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Row As DataRow In Chk.FnRows("GrdAuthDet_GrdXml")
            Dim strID As String = Row("AuthID").ToString()
            If Row("IfExists").ToString() = "Y" AndAlso Not FnExists(UnqID, strID) Then
                Chk.FnMsg("V002", "DEP_tAuthoriseDetl", "AuthID")
            ElseIf Row("IfExists").ToString() <> "Y" AndAlso Row("ApplntLName").ToString().Trim() = "" Then
                Chk.FnMsg("V711", "DEP_tAuthoriseDetl", "ApplntLName")
            ElseIf strID <> "" AndAlso Not Seen.Add(strID) Then
                Chk.FnMsg("V870", "DEP_tAuthoriseDetl", "AuthID")
            End If
        Next
        Return Chk.FnResult(UnqID, XMLStr)
    End Function

    ''' <summary>
    ''' "-1" when the AuthID entered (DEP_tAuthoriseDetl) names a stored person, else "0" with V002.
    ''' </summary>
    Public Function FnAuthIDValdn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim Chk As New clsPartyRules(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption, "DEP_tAcctAuthLnk", False)
        If Not FnExists(UnqID, Chk.ds.Tables("DEP_tAuthoriseDetl").Rows(0)("AuthID").ToString()) Then Chk.FnMsg("V002", "DEP_tAuthoriseDetl", "AuthID")
        Return Chk.FnResult(UnqID, XMLStr, False)
    End Function

    Private Function FnExists(ByVal UnqID As String, ByVal AuthID As String) As Boolean
        Return DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM DEP_tAuthoriseDetl WHERE AuthID = @id", "@id", AuthID) > 0
    End Function

End Class
End Namespace
