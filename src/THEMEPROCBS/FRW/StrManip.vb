Namespace THEMEPROCBSFRW.FRW.TTDeveloper
''' <summary>
''' Message texts and the conversions between DataSets and XML that every screen uses.
''' </summary>
Public Class StrManip

    ''' <summary>
    ''' Text of message ID in Lang, else in en-US, else in any language, from FRW_tResource; the
    ''' id itself when no text is stored, and "" for no id.
    ''' </summary>
    Public Function FNReadResource(ByVal ID As Object, ByVal Lang As String, ByVal ResType As String) As String
        If ID Is Nothing OrElse IsDBNull(ID) OrElse CStr(ID) = "" Then Return ""
        Dim Text As Object = DAComCon.FnScalar("", "SELECT ResText FROM FRW_tResource WHERE ResID = @id AND ResType = @type " &
            "ORDER BY LangID = @lang DESC, LangID = 'en-US' DESC LIMIT 1", "@id", CStr(ID), "@type", ResType, "@lang", If(Lang, ""))
        Return If(Text Is Nothing, CStr(ID), CStr(Text))
    End Function

    ''' <summary>
    ''' The DataSet's XML as GetXml writes it: no declaration, nested XML entity-escaped.
    ''' </summary>
    Public Function FnDSToXML(ByVal ds As DataSet) As String
        If ds Is Nothing Then Return ""
        Return ds.GetXml()
    End Function

    ''' <summary>
    ''' Reads XML into a new DataSet (inline schema honoured, else inferred, all columns String).
    ''' Of a whole request or reply only the DETAIL part is read; "" gives no tables.
    ''' </summary>
    Public Function FnXMLToDS(ByVal XMLStr As String, Optional ByVal XMLSchema As String = "") As DataSet
        Dim xEnt As Xml.XmlElement = Nothing
        Dim strData As String = "", strErr As String = ""
        TTXMLMessage.clsXMLMessage.FnSplit(XMLStr, xEnt, strData, strErr)
        Return TTXMLMessage.clsXMLMessage.FnReadData(strData, XMLSchema)
    End Function

    ''' <summary>
    ''' GetXml of a copy in which every column is an attribute and NULL is "".
    ''' </summary>
    Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
        Return FnCopyAs(ds, MappingType.Attribute).GetXml()
    End Function

    ''' <summary>
    ''' GetXml of a copy in which every column is an element and NULL is "".
    ''' </summary>
    Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
        Return FnCopyAs(ds, MappingType.Element).GetXml()
    End Function

    Private Function FnCopyAs(ByVal ds As DataSet, ByVal Mapping As MappingType) As DataSet
        Dim dsCopy As New DataSet(ds.DataSetName)
        For Each dt As DataTable In ds.Tables
            Dim dtCopy As DataTable = dsCopy.Tables.Add(dt.TableName)
            For Each Col As DataColumn In dt.Columns
                dtCopy.Columns.Add(Col.ColumnName, GetType(String)).ColumnMapping = Mapping
            Next
            For Each Row As DataRow In dt.Rows
                dtCopy.Rows.Add(Row.ItemArray.Select(Function(v) If(IsDBNull(v), "", v)).ToArray())
            Next
        Next
        Return dsCopy
    End Function

End Class
End Namespace
