Imports System.IO

''' <summary>
''' Lists the files of one folder whose extension is one of those added (all files when none
''' was added) as a table of FILETITLE (name with extension) and FILEDATE (last written).
''' </summary>
Public Class FolderAnalyzer
    Public Event Working(ByVal strMessage As String, ByRef blnCancelOperation As Boolean)
    Public ReadOnly Property FolderName As String
    Private MyExtensions As New List(Of String)

    Friend Sub New(strFolder As String)
        _FolderName = strFolder
    End Sub

    ''' <summary>
    ''' "log", ".log" and "LOG" name the same extension.
    ''' </summary>
    Public Sub AddFileExtension(strExtension As String)
        Dim strExt As String = strExtension.Trim.TrimStart("."c).ToUpperInvariant
        If strExt.Length > 0 AndAlso Not MyExtensions.Contains(strExt) Then MyExtensions.Add(strExt)
    End Sub

    Public Function AnalyzeFolder() As DataTable
        Dim dtFiles As New DataTable("FILES")
        dtFiles.Columns.Add("FILETITLE", GetType(String))
        dtFiles.Columns.Add("FILEDATE", GetType(DateTime))
        Dim blnCancel As Boolean = False
        RaiseEvent Working("Analyzing folder " & FolderName, blnCancel)
        If blnCancel Then Return dtFiles
        For Each oFile As FileInfo In New DirectoryInfo(FolderName).GetFiles()
            If MyExtensions.Count = 0 OrElse MyExtensions.Contains(oFile.Extension.TrimStart("."c).ToUpperInvariant) Then
                dtFiles.Rows.Add(oFile.Name, oFile.LastWriteTime)
                RaiseEvent Working("Found " & oFile.Name, blnCancel)
                If blnCancel Then Exit For
            End If
        Next
        Return dtFiles
    End Function
End Class
