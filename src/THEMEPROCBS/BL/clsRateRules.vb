Imports THEMEPROCBSFRW.FRW
Imports THEMEPROCBS.DAL_DEPOSITS

Namespace THEMEPROCBS.BL_DEPOSITS
''' <summary>
''' FnRecValdtn of the rate, FRW-rate, charge and special-rate screens. The key fields must be
''' given (EffDate a date) and name rows of their masters (V002 with the field's caption). Then
''' N, NC and GC need a new key (V730) and the other modes a saved one (V017). NC, GC and MC of a
''' grid screen also check each slab row not marked deleted: for each slab kind the header names
''' (DurSlabType, AmtSlabType, Per/PercSlabType not empty) a slab of that type (DurSlab, AmtSlab,
''' PerSlab), and the rate (RateCol) a number. Result "-1" valid and new, "1" valid and saved, "0"
''' refused; (1) the messages.
''' </summary>
Friend Class clsRateRules

    Private ReadOnly Tbl As clsRateTbl
    Private ReadOnly RateCol As String
    Private ReadOnly SlabKinds()() As String
    Private ReadOnly Msts()() As String

    ''' <summary>
    ''' Msts: per master, the query counting its row (parameters @p0, @p1 …) and the header fields
    ''' giving them; a missing row names the last field.
    ''' </summary>
    Friend Sub New(ByVal Tbl As clsRateTbl, ByVal RateCol As String, ByVal PerSlabType As String, ByVal ParamArray Msts()() As String)
        Me.Tbl = Tbl : Me.RateCol = RateCol : Me.Msts = Msts
        SlabKinds = {New String() {"DurSlabType", "DurSlab", "Duration"}, New String() {"AmtSlabType", "AmtSlab", "Amount"}, New String() {PerSlabType, "PerSlab", "Percentage"}}
    End Sub

    Friend Function FnRecValdtn(ByVal UnqID As String, ByVal XMLStr As String, ByVal XMLSchema As String, ByVal CaptionXML As String) As String()
        Dim RetArr(2) As String
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, RetArr(1), XMLSchema)
        Dim objGen As New THEMEPROCBSGEN.clsTHEMEPROCBSGEN
        Dim strMode As String = objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag"), strLang As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
        Dim Row As DataRow = ds.Tables(Tbl.HdrTbl).Rows(0)
        Dim Bad As New List(Of String)

        For Each strCol As String In Tbl.KeyCols
            If Row(strCol).ToString().Trim() = "" OrElse (strCol = "EffDate" AndAlso Not IsDate(Row(strCol))) Then Bad.Add(strCol)
        Next
        If Bad.Count = 0 Then
            For Each Mst() As String In Msts
                Dim Prms() As Object = Mst.Skip(1).SelectMany(Function(c, i) New Object() {"@p" & i, Row(c)}).ToArray()
                If DAComCon.FnScalar(UnqID, Mst(0), Prms) = 0 Then Bad.Add(Mst(Mst.Length - 1))
            Next
        End If
        For Each strCol As String In Bad
            RetArr(1) = clsRateTbl.FnMsg(RetArr(1), "V002", strLang, TTXMLMessage.clsXMLMessage.FnReadCaption(CaptionXML, Tbl.HdrTbl, strCol))
        Next
        If Bad.Count > 0 Then
            RetArr(0) = "0"
            Return RetArr
        End If

        Dim blnNew As Boolean = {"N", "NC", "GC"}.Contains(strMode)
        Dim blnSaved As Boolean = Tbl.FnExists(UnqID, Tbl.FnRowKeys(Row))
        If blnNew = blnSaved Then
            RetArr(0) = "0"
            RetArr(1) = clsRateTbl.FnMsg(RetArr(1), If(blnNew, "V730", "V017"), strLang)
            Return RetArr
        End If

        If Tbl.DetTbl IsNot Nothing AndAlso {"NC", "GC", "MC"}.Contains(strMode) Then
            Dim dsGrd As DataSet = New TTDeveloper.StrManip().FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)(Tbl.GrdCol).ToString())
            For Each GrdRow As DataRow In If(dsGrd.Tables.Count > 0, dsGrd.Tables(0).Select(), New DataRow() {})
                If GrdRow.Table.Columns.Contains("GrdRecStatus") AndAlso GrdRow("GrdRecStatus").ToString() = "D" Then Continue For
                For Each Kind() As String In SlabKinds
                    If Row.Table.Columns.Contains(Kind(0)) AndAlso Row(Kind(0)).ToString() <> "" AndAlso
                        Not (GrdRow.Table.Columns.Contains(Kind(1)) AndAlso IsNumeric(GrdRow(Kind(1))) AndAlso
                             DAComCon.FnScalar(UnqID, "SELECT COUNT(*) FROM SAM_tSlabInfo WHERE SlabID = @id AND SlabType = @type", "@id", GrdRow(Kind(1)), "@type", Kind(2)) > 0) Then
                        Bad.Add(Kind(1))
                    End If
                Next
                If Not (GrdRow.Table.Columns.Contains(RateCol) AndAlso GrdRow(RateCol).ToString().Trim() <> "" AndAlso IsNumeric(GrdRow(RateCol))) Then Bad.Add(RateCol)
            Next
            For Each strCol As String In Bad.Distinct()
                RetArr(1) = clsRateTbl.FnMsg(RetArr(1), "V002", strLang, TTXMLMessage.clsXMLMessage.FnReadCaption(CaptionXML, Tbl.DetTbl, strCol))
            Next
        End If
        RetArr(0) = If(Bad.Count > 0, "0", If(blnSaved, "1", "-1"))
        Return RetArr
    End Function

End Class
End Namespace
