Imports System.Xml

Namespace THEMEPROCBSFRW.FRW.TTXMLMessage
''' <summary>
''' Reads and writes the screen XML that travels between the UI and the OM classes:
''' &lt;OMXML&gt;&lt;ENTITY&gt;one element a variable&lt;/ENTITY&gt;&lt;DETAIL&gt;the screen DataSet&lt;/DETAIL&gt;&lt;ERRMSG&gt;messages&lt;/ERRMSG&gt;&lt;/OMXML&gt;.
''' The entity variables are kept in a Collection array: (0) the values and (1) the names in
''' document order, both keyed by name (Collection keys ignore case).
''' </summary>
Public Class clsXMLMessage

    Friend Const EmptyMsg As String = "<ERRMSG></ERRMSG>"

    Private Shared ReadOnly colnCaption As New Dictionary(Of String, DataSet)

    ''' <summary>
    ''' Parses a request, a reply or plain DataSet XML. The entity part replaces ColnEntVar (which
    ''' is kept when the input has none), the data part becomes a new DataSet named DETAIL, read
    ''' over XMLSchema when that is a valid XSD, and ErrMsg gets the input's ERRMSG block.
    ''' </summary>
    Public Function FuncGetXMLString(ByVal XMLStr As String, ByRef ColnEntVar() As Collection, ByRef dsData As DataSet, ByRef ErrMsg As String, Optional ByVal XMLSchema As String = "") As Boolean
        Dim xEnt As XmlElement = Nothing
        Dim strData As String = "", strErr As String = ""
        FnSplit(XMLStr, xEnt, strData, strErr)

        If xEnt IsNot Nothing Then
            ColnEntVar = New Collection() {New Collection(), New Collection()}
            For Each xVar As XmlElement In xEnt.ChildNodes.OfType(Of XmlElement)()
                If ColnEntVar(0).Contains(xVar.Name) Then ColnEntVar(0).Remove(xVar.Name) Else ColnEntVar(1).Add(xVar.Name, xVar.Name)
                ColnEntVar(0).Add(xVar.InnerText, xVar.Name)
            Next
        ElseIf ColnEntVar Is Nothing Then
            ColnEntVar = New Collection() {New Collection(), New Collection()}
        End If

        dsData = FnReadData(strData, XMLSchema)
        dsData.DataSetName = "DETAIL"
        ErrMsg = If(strErr = "", EmptyMsg, strErr)
        Return True
    End Function

    ''' <summary>
    ''' The same parse, with the entity variables returned as a DataSet whose Tables(0) has one
    ''' row and one String column a variable.
    ''' </summary>
    Public Function FuncGetXMLString(ByVal XMLStr As String, ByRef dsEnt As DataSet, ByRef dsData As DataSet, ByRef ErrMsg As String) As Boolean
        Dim ColnEntVar() As Collection = Nothing
        FuncGetXMLString(XMLStr, ColnEntVar, dsData, ErrMsg)

        dsEnt = New DataSet("ENTITY")
        Dim dtEnt As DataTable = dsEnt.Tables.Add("ENTITY")
        Dim RowEnt As DataRow = dtEnt.NewRow()
        For Each strName As String In ColnEntVar(1)
            dtEnt.Columns.Add(strName, GetType(String))
            RowEnt(strName) = ColnEntVar(0)(strName)
        Next
        dtEnt.Rows.Add(RowEnt)
        Return True
    End Function

    ''' <summary>
    ''' Builds the reply: the entity variables (written as they are when already XML-safe, as the
    ''' escaped scripts in evOMSplValue are), the DataSet under DETAIL, and the messages. Neither
    ''' argument is changed.
    ''' </summary>
    Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal dsData As DataSet, ByVal ErrMsg As String) As String
        Dim sb As New Text.StringBuilder("<OMXML><ENTITY>")
        If ColnEntVar IsNot Nothing Then
            For Each strName As String In ColnEntVar(1)
                sb.Append("<" & strName & ">" & FnSafeXml(CStr(ColnEntVar(0)(strName))) & "</" & strName & ">")
            Next
        End If
        sb.Append("</ENTITY>")

        If dsData Is Nothing Then
            sb.Append("<DETAIL></DETAIL>")
        Else
            Dim strName As String = dsData.DataSetName
            dsData.DataSetName = "DETAIL"
            sb.Append(dsData.GetXml())
            dsData.DataSetName = strName
        End If

        sb.Append(FnMsgBlock(ErrMsg) & "</OMXML>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Appends one message to a message block (started afresh when MsgXML is not one):
    ''' &lt;MSG&gt;&lt;MSGID/&gt;&lt;MSGTYPE/&gt;&lt;MSGTEXT/&gt;&lt;MSGPARAM/&gt;&lt;/MSG&gt;, the type upper-cased. A message with
    ''' neither id nor text adds nothing.
    ''' </summary>
    Public Function FuncAppendMessage(ByVal MsgXML As String, ByVal MsgID As String, ByVal MsgType As String, ByVal MsgText As String, Optional ByVal MsgParam As String = "") As String
        Dim strBlock As String = FnMsgBlock(MsgXML)
        If MsgID = "" AndAlso MsgText = "" Then Return strBlock
        Return strBlock.Substring(0, strBlock.Length - 9) & "<MSG><MSGID>" & FnEsc(MsgID) & "</MSGID><MSGTYPE>" & UCase(MsgType) &
            "</MSGTYPE><MSGTEXT>" & FnEsc(MsgText) & "</MSGTEXT><MSGPARAM>" & FnEsc(MsgParam) & "</MSGPARAM></MSG></ERRMSG>"
    End Function

    ''' <summary>
    ''' Fills the "|" placeholders of Template, left to right, with the "|"-separated Params;
    ''' placeholders left over become "". A template with none gets the params in front.
    ''' </summary>
    Public Shared Function FnAssgnMsgParam(ByVal Params As Object, ByVal Template As String) As String
        Dim strParams As String = If(Params Is Nothing OrElse IsDBNull(Params), "", CStr(Params))
        If Template Is Nothing Then Template = ""
        If Not Template.Contains("|") Then Return strParams & " " & Template

        Dim Vals() As String = strParams.Split("|"c)
        Dim Parts() As String = Template.Split("|"c)
        Dim sb As New Text.StringBuilder(Parts(0))
        For Indx As Integer = 1 To Parts.Length - 1
            sb.Append(If(Indx <= Vals.Length, Vals(Indx - 1), "") & Parts(Indx))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The label of Table.Field in the screen's caption document: an XSD whose columns carry
    ''' msdata:Caption, or plain &lt;Table&gt;&lt;Field&gt;label&lt;/Field&gt;&lt;/Table&gt; XML. Field itself when
    ''' there is none.
    ''' </summary>
    Public Shared Function FnReadCaption(ByVal CaptionXML As String, ByVal TableName As String, ByVal FieldName As String) As String
        If CaptionXML Is Nothing OrElse CaptionXML.Trim() = "" Then Return FieldName
        Dim dsCap As DataSet = Nothing
        SyncLock colnCaption
            If Not colnCaption.TryGetValue(CaptionXML, dsCap) Then
                dsCap = New DataSet()
                Try
                    If CaptionXML.Contains("XMLSchema") Then dsCap.ReadXmlSchema(New StringReader(CaptionXML)) Else dsCap.ReadXml(New StringReader(CaptionXML))
                Catch
                    dsCap = New DataSet()
                End Try
                colnCaption(CaptionXML) = dsCap
            End If
        End SyncLock

        Dim dtCap As DataTable = dsCap.Tables.Cast(Of DataTable)().FirstOrDefault(Function(t) String.Equals(t.TableName, TableName, StringComparison.OrdinalIgnoreCase))
        If dtCap Is Nothing OrElse Not dtCap.Columns.Contains(FieldName) Then Return FieldName
        If dtCap.Rows.Count > 0 AndAlso Not IsDBNull(dtCap.Rows(0)(FieldName)) Then Return CStr(dtCap.Rows(0)(FieldName))
        Return dtCap.Columns(FieldName).Caption
    End Function

    ''' <summary>
    ''' Message ErrNo with the caption of Table.Ctrl put into its placeholder.
    ''' </summary>
    Public Function FnGetMsg(ByVal ErrNo As String, ByVal Lang As String, ByVal Ctrl As String, ByVal TableName As String, ByVal CaptionXML As String) As String
        Return FnAssgnMsgParam(FnReadCaption(CaptionXML, TableName, Ctrl), New TTDeveloper.StrManip().FNReadResource(ErrNo, Lang, "MSG"))
    End Function

    ''' <summary>
    ''' InnerXml of the first element named TagName anywhere in XMLStr, or "" when there is none.
    ''' </summary>
    Public Shared Function GetTagValue(ByVal XMLStr As String, ByVal TagName As String) As String
        Dim Doc As New XmlDocument() With {.XmlResolver = Nothing}
        Doc.LoadXml(XMLStr)
        Dim Nodes As XmlNodeList = Doc.GetElementsByTagName(TagName)
        Return If(Nodes.Count = 0, "", Nodes(0).InnerXml)
    End Function

    ''' <summary>
    ''' Finds the parts of a request or reply, also when wrapped once more (MAINTAG) or given as
    ''' bare fragments. Input with none of the parts is all data.
    ''' </summary>
    Friend Shared Sub FnSplit(ByVal XMLStr As String, ByRef xEnt As XmlElement, ByRef strData As String, ByRef strErr As String)
        If XMLStr Is Nothing OrElse XMLStr.Trim() = "" Then Exit Sub
        Dim strBody As String = XMLStr.Trim()
        If strBody.StartsWith("<?xml") Then strBody = strBody.Substring(strBody.IndexOf("?>") + 2)

        Dim Doc As New XmlDocument() With {.XmlResolver = Nothing, .PreserveWhitespace = True}
        Doc.LoadXml("<X>" & strBody & "</X>")
        Dim Root As XmlElement = Doc.DocumentElement
        Do
            Dim Elts As List(Of XmlElement) = Root.ChildNodes.OfType(Of XmlElement)().ToList()
            If Elts.Count <> 1 OrElse FnIsPart(Elts(0)) OrElse Not Elts(0).ChildNodes.OfType(Of XmlElement)().Any(AddressOf FnIsPart) Then Exit Do
            Root = Elts(0)
        Loop

        xEnt = Root.Item("ENTITY")
        Dim xDet As XmlElement = Root.Item("DETAIL"), xErr As XmlElement = Root.Item("ERRMSG")
        If xEnt Is Nothing AndAlso xDet Is Nothing AndAlso xErr Is Nothing Then
            strData = Root.InnerXml
        Else
            If xDet IsNot Nothing Then strData = xDet.OuterXml
            If xErr IsNot Nothing AndAlso xErr.HasChildNodes Then strErr = xErr.OuterXml
        End If
    End Sub

    Private Shared Function FnIsPart(ByVal Elt As XmlElement) As Boolean
        Return Elt.Name = "ENTITY" OrElse Elt.Name = "DETAIL" OrElse Elt.Name = "ERRMSG"
    End Function

    ''' <summary>
    ''' Reads DataSet XML: over the XSD when one is given (extended by what the data holds), else
    ''' with its inline schema or by inference. "" gives a DataSet with no tables.
    ''' </summary>
    Friend Shared Function FnReadData(ByVal strData As String, ByVal strSchema As String) As DataSet
        Dim ds As New DataSet()
        If strSchema IsNot Nothing AndAlso strSchema.Trim() <> "" Then
            Try
                ds.ReadXmlSchema(New StringReader(strSchema))
            Catch
                ds = New DataSet()
            End Try
        End If
        If strData IsNot Nothing AndAlso strData.Trim() <> "" Then
            ds.ReadXml(New StringReader(strData), If(ds.Tables.Count > 0, XmlReadMode.InferSchema, XmlReadMode.Auto))
        End If
        Return ds
    End Function

    ''' <summary>
    ''' The ERRMSG block of MsgXML: empty for Nothing or "", the block itself out of a whole reply,
    ''' and plain text as one ERROR message.
    ''' </summary>
    Private Function FnMsgBlock(ByVal MsgXML As String) As String
        If MsgXML Is Nothing OrElse MsgXML.Trim() = "" Then Return EmptyMsg
        Dim Start As Integer = MsgXML.IndexOf("<ERRMSG")
        If Start < 0 Then Return FuncAppendMessage(EmptyMsg, "", "ERROR", MsgXML)
        Dim Fin As Integer = MsgXML.IndexOf("</ERRMSG>", Start)
        If Fin < 0 Then Return EmptyMsg
        Return MsgXML.Substring(Start, Fin + 9 - Start)
    End Function

    Private Shared Function FnEsc(ByVal strVal As String) As String
        If strVal Is Nothing Then Return ""
        Return strVal.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' The value as it stands when it is already XML-safe (no "&lt;", every "&amp;" an entity), else escaped.
    ''' </summary>
    Private Shared Function FnSafeXml(ByVal strVal As String) As String
        If strVal Is Nothing Then Return ""
        If Not strVal.Contains("<") AndAlso Not Text.RegularExpressions.Regex.IsMatch(strVal, "&(?!(#\d+|#x[0-9a-fA-F]+|\w+);)") Then Return strVal
        Return FnEsc(strVal)
    End Function

End Class
End Namespace
