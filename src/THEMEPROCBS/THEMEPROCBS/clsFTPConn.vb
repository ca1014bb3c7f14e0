Imports System.Configuration

Namespace THEMEPROCBS
''' <summary>
''' The transfer of a collector's collection file from the branch's Upload folder (under setting
''' FTPDDCPath) to where the data post reads it: the branch's Upload folder under setting
''' FTPDBFilePath (once an FTP push to the database server; here a copy into that folder).
''' </summary>
Public Class clsFTPConn

    ''' <summary>
    ''' Copies the file to FTPDBFilePath&lt;BrID&gt;\Upload\. "-1"; "0" with message id V990 in (1)
    ''' when the file is not there or no target is set.
    ''' </summary>
    Public Function UploadFile(ByVal FilePath As String, ByVal BrID As String) As String()
        Dim strSrc As String = FnLocal(FilePath)
        Dim strRoot As String = ConfigurationManager.AppSettings("FTPDBFilePath")
        If strRoot Is Nothing OrElse Not File.Exists(strSrc) Then Return {"0", "V990", ""}
        Dim strDir As String = FnLocal(strRoot & BrID & "\Upload\")
        Directory.CreateDirectory(strDir)
        Dim strDest As String = Path.Combine(strDir, Path.GetFileName(strSrc))
        If Path.GetFullPath(strDest) <> Path.GetFullPath(strSrc) Then File.Copy(strSrc, strDest, True)
        Return {"-1", "", ""}
    End Function

    ''' <summary>
    ''' A path the screens build with "\" as one of this machine.
    ''' </summary>
    Friend Shared Function FnLocal(ByVal strPath As String) As String
        Return If(strPath, "").Replace("\"c, Path.DirectorySeparatorChar)
    End Function

End Class
End Namespace
