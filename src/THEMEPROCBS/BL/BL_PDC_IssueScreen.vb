Namespace THEMEPROCBS.BL_Deposits
''' <summary>
''' Rules of the PDC screen: the screen only hands it its schema and caption (the checks are in
''' DAL_PDC_IssueScreen).
''' </summary>
Public Class BL_PDC_IssueScreen

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

End Class
End Namespace
