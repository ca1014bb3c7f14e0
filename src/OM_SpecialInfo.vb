' Declares a public class with no members or behaviour, after importing two namespaces.
Imports THEMEPROCBSFRW.THEMEPROCBS
Imports THEMEPROCBSFRW.TTDataAccess

Public Class OM_SpecialInfo
End Class
