Namespace THEMEPROCBS.BL_DEPOSITS
''' <summary>
''' Rules of the rate change screen: the screen's own checks are business rules (ClsBRValidation),
''' so this class only keeps the screen's schema and captions.
''' </summary>
Public Class BL_ChangeROI

    Public Property ScrXmlSchema() As String
    Public Property ScrXmlCaption() As String

End Class
End Namespace
