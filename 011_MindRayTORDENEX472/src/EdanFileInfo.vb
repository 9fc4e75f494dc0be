' Keeps a snapshot of one file's existence, last write time and size so that later calls can tell
' whether the file has changed. The constructor and Refresh take the snapshot. IsDirty compares it
' with a fresh one but does not update the stored values while the file exists, so a changed file
' keeps reporting dirty until Refresh is called again.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.IO
Class EdanFileInfo
        Public Property Exists As Boolean
        Public Property LastModified As Date
        Public Property SizeOfFile As Long
        Public Property FileName As String
        Public Sub ClearValues()
            Exists = False
            LastModified = Date.MinValue
            SizeOfFile = 0
        End Sub
        ''' <summary>
        ''' A file that was missing and has since appeared counts as dirty at once, and the snapshot
        ''' is updated. A present file counts as dirty only when its new state is non-empty and
        ''' either newer or a different size, such as 1200 bytes then 1350. Any exception reads as
        ''' not dirty.
        ''' </summary>
        Public Function IsDirty() As Boolean
            Try
                If Not Exists Then
                    Call Refresh(FileName)
                    If Not Exists Then
                        Return False
                    Else
                        Return True
                    End If
                End If
                Dim fNewInfo As New EdanFileInfo(FileName)
                If Not fNewInfo.Exists Then Return False
                If fNewInfo.SizeOfFile = 0 Then Return False
                If fNewInfo.LastModified > LastModified Then Return True
                If fNewInfo.SizeOfFile <> SizeOfFile Then Return True
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function
        Public Sub Refresh(sFileName As String)
            Call ClearValues()
            FileName = sFileName
            Try
                If String.IsNullOrEmpty(FileName) Then Return
                If Not File.Exists(FileName) Then Return
                Exists = True
                LastModified = System.IO.File.GetLastWriteTime(FileName)
                SizeOfFile = FileLen(FileName)
            Catch ex As Exception
                Call ClearValues()
            End Try
        End Sub
        Public Sub New(sFileName As String)
            Exists = False
            SizeOfFile = 0
            FileName = ""
            Try
                Call Refresh(sFileName)
            Catch ex As Exception
                Exists = False
                LastModified = Date.MinValue
                SizeOfFile = 0
            End Try
        End Sub
    End Class
