Imports System.Configuration

Namespace THEMEPROCBSFRW.FRW.CBS_Config
''' <summary>
''' The database connection string, read once from the connectionStrings section of the running
''' program's .config file under the name THEMEPROCBS.
''' </summary>
Public Class CBS_Config

    Private Shared strCnStr As String

    Public Function GetCnStr() As String
        If strCnStr Is Nothing Then
            Dim Setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("THEMEPROCBS")
            If Setting Is Nothing Then Throw New ConfigurationErrorsException("No connection string THEMEPROCBS in " & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            strCnStr = Setting.ConnectionString
        End If
        Return strCnStr
    End Function

End Class
End Namespace
