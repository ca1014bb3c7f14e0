Namespace THEMEPROCBS
''' <summary>
''' Business-rule and operation helpers that the instalment ledger creates and calls nothing of.
''' </summary>
Public Class clsBLBusnValidation
End Class

Public Class clsBusnsOprtnComp
End Class
End Namespace
