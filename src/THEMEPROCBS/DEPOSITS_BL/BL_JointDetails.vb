Namespace THEMEPROCBS.DEPOSITS_BL
''' <summary>
''' Rules of the joint-holder screen. Results: "0" with the messages in (1); else "1" when the
''' account has holders, "-1" when it has none yet, with the request in (1).
''' </summary>
Public Class BL_JointDetails

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' The deposit account exists.
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return New clsPartyRules(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption, "DEP_tAcctJntHldrLnk").FnResult(UnqID, XMLStr)
    End Function

    Public Function Fnviewvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Return FnKeyvaldtn(UnqID, XMLStr)
    End Function

    ''' <summary>
    ''' The account exists; each holder of the grid is a customer of its branch (V025), not the
    ''' account's own customer (V002) and entered once (V870).
    ''' </summary>
    Public Function FnRecordValidation(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim Chk As New clsPartyRules(UnqID, XMLStr, ScrXmlSchema, ScrXmlCaption, "DEP_tAcctJntHldrLnk")
        If Chk.blnAcct Then
            Dim CusID As String = CStr(DAComCon.FnScalar(UnqID, "SELECT CusID FROM DEP_tDepAcctMst WHERE BrID = @br AND PrdID = @prd AND AcctID = @acct", Chk.FnPrms()))
            Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each Row As DataRow In Chk.FnRows("GrdJointDet_GrdXml")
                Dim strID As String = Row("JntHldrID").ToString()
                If strID = CusID Then
                    Chk.FnMsg("V002", "DEP_tAcctJntHldrLnk", "JntHldrID")
                ElseIf DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM CUS_tCusMst WHERE CusID = @id AND BrID = @hbr", "@id", strID,
                                         "@hbr", If(Row.Table.Columns.Contains("JntHldrBrID"), Row("JntHldrBrID"), Nothing)) = 0 Then
                    Chk.FnMsg("V025", "DEP_tAcctJntHldrLnk", "JntHldrID")
                ElseIf Not Seen.Add(strID) Then
                    Chk.FnMsg("V870", "DEP_tAcctJntHldrLnk", "JntHldrID")
                End If
            Next
        End If
        Return Chk.FnResult(UnqID, XMLStr)
    End Function

End Class
End Namespace
