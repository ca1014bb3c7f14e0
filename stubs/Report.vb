' Stand-in for the report renderer (OM_Reports.Report), which is not part of this product: it
' renders nothing. ViewReport writes the report code and the parameter values it is handed to a
' text file and returns that file's path, which the screens hand back as the report's URL.
Namespace THEMEPROCBS.OM_Reports
Public Class Report

    Public Function ViewReport(ByVal UnqID As String, ByVal RptID As String, ByVal UsrID As String, ByVal Params() As String,
                               Optional ByVal Opt1 As Object = Nothing, Optional ByVal Opt2 As Object = Nothing) As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "OMReports")
        Directory.CreateDirectory(strDir)
        Dim strFile As String = Path.Combine(strDir, RptID & "_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".txt")
        File.WriteAllLines(strFile, {"Report=" & RptID, "User=" & UsrID}.Concat(If(Params, New String() {})))
        Return strFile
    End Function

End Class
End Namespace
