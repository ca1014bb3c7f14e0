Namespace THEMEPROCBS.THEMEPROCBSGEN
''' <summary>
''' Reads and changes the entity variables that clsXMLMessage keeps in a Collection array:
''' (0) the values and (1) the names, both keyed by name, so that a name matches in any case.
''' </summary>
Public Class clsTHEMEPROCBSGEN

    Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
        If ColnEntVar Is Nothing OrElse Not ColnEntVar(0).Contains(strName) Then Return ""
        Return CStr(ColnEntVar(0)(strName))
    End Function

    ''' <summary>
    ''' Sets the variable, adding it when absent; an existing one keeps its spelling. NULL is "".
    ''' </summary>
    Public Sub FnChngEntColValues(ByRef ColnEntVar() As Collection, ByVal strName As String, ByVal Val As Object)
        If ColnEntVar Is Nothing Then ColnEntVar = New Collection() {New Collection(), New Collection()}
        If ColnEntVar(0).Contains(strName) Then ColnEntVar(0).Remove(strName) Else ColnEntVar(1).Add(strName, strName)
        ColnEntVar(0).Add(If(Val Is Nothing OrElse IsDBNull(Val), "", CStr(Val)), strName)
    End Sub

End Class
End Namespace
