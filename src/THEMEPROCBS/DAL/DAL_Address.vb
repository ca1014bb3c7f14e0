Namespace THEMEPROCBS
''' <summary>
''' Addresses of customers, accounts and nominees. The slab screen only creates it; the members
''' come with the screens that call them.
''' </summary>
Public Class DAL_Address
End Class
End Namespace
