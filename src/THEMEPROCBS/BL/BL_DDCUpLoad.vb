Imports THEMEPROCBSFRW.FRW

Namespace THEMEPROCBS.BL_Deposits
''' <summary>
''' Rules of the collection-file screen (table Dep_tDDCUpLoad, key BrID, DDCID, BusnsDt, SLNo).
''' Results: "-1" passed, "0" refused; (1) is the screen XML with the messages.
''' </summary>
Public Class BL_DDCUpLoad

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

    ''' <summary>
    ''' BrID, BusnsDt, on a save (NC, GC, MC) FileName, and DDCID are required (V711); DDCID must be an
    ''' approved collector of the branch that is not deleted (V002).
    ''' </summary>
    Public Function FnKeyvaldtn(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim Required As New List(Of String) From {"BrID", "BusnsDt"}
        If {"NC", "GC", "MC"}.Contains(TTXMLMessage.clsXMLMessage.GetTagValue(XMLStr, "evOprtnTag")) Then Required.Add("FileName")
        Return BL_DDCTxtFleGen.FnChkDDC(UnqID, XMLStr, "Dep_tDDCUpLoad", "DDCID", ScrXmlSchema, ScrXmlCaption, Required.ToArray())
    End Function

    ''' <summary>
    ''' The file of the key must exist (P019).
    ''' </summary>
    Public Function FnChkExists(ByVal UnqID As String, ByVal XMLStr As String) As String()
        Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strMsg As String = ""
        Call New TTXMLMessage.clsXMLMessage().FuncGetXMLString(XMLStr, ColnEntVar, ds, strMsg, ScrXmlSchema)
        Dim Row As DataRow = ds.Tables("Dep_tDDCUpLoad").Rows(0)
        Dim blnFound As Boolean = DAComCon.FnScalar(UnqID, "SELECT 1 FROM Dep_tDDCUpLoad WHERE BrID = @br AND DDCID = @ddc AND BusnsDt = @dt AND SLNo = @sl",
                                                    DAL_Deposits.DAL_DDCUpLoad.FnPrms(Row("BrID"), Row("DDCID"), Row("BusnsDt"), Row("SLNo"))) IsNot Nothing
        Return BL_DDCTxtFleGen.FnResult(ColnEntVar, ds, strMsg, If(blnFound, "", "P019"), "Dep_tDDCUpLoad", "SLNo", ScrXmlCaption)
    End Function

End Class
End Namespace
