' Represents one folder path, kept with a trailing backslash, and answers questions about it from
' the file system on each call: whether it exists, how to create it, which files it holds and
' which child or descendant folders lie beneath it. Each query first goes through Exists, which
' also normalizes FolderPath, and the list queries return an empty list when the folder is missing
' or an exception occurs. PollFolderForFiles filters files by extension and age, sorts them, and
' raises PollingFolderForFiles periodically so a handler can cancel a long scan. Nothing is
' cached, and each property reads the disk again.
Imports System.IO
Public Class UPFolderInformation
    Private _LastAccessed As String = ""
    Public Property LastAccessed() As String
        Get
            Return _LastAccessed
        End Get
        Set(ByVal value As String)
            _LastAccessed = value
        End Set
    End Property
    Private _FolderPath As String = ""
    Private _Tag As String = ""
    Public Property Tag() As String
        Get
            Return _Tag
        End Get
        Set(ByVal value As String)
            _Tag = value
        End Set
    End Property
    Private _IntegerTag As String = ""
    Public Property IntegerTag() As String
        Get
            Return _IntegerTag
        End Get
        Set(ByVal value As String)
            _IntegerTag = value
        End Set
    End Property
    Public Property FolderPath() As String
        Get
            Return _FolderPath
        End Get
        Set(ByVal value As String)
            _FolderPath = value
        End Set
    End Property
    Private MyUtilities As New HL7Utilities
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Adds the trailing backslash at construction; the parameterless constructor leaves FolderPath
    ''' empty, which makes Exists False and every query return empty results.
    ''' </summary>
    Public Sub New(ByVal strFolder As String)
        FolderPath = Local_AddBackSlash(strFolder)
    End Sub
    ''' <summary>
    ''' Raised before the first file and then before every fifth one; setting CancelOperation stops
    ''' the scan but still sorts and returns the files gathered so far.
    ''' </summary>
    Public Event PollingFolderForFiles(ByVal strFolder As String, ByRef CancelOperation As Boolean)
    ''' <summary>
    ''' enSystem keeps the order Directory.GetFiles returned, and the ascending modified order lists
    ''' the newest file first.
    ''' </summary>
    Public Enum FolderPollResultSortOrder
        enSystem = -1
        enFileModified = 0
        enFileName = 1
        enFileSize = 2
        enFileModifiedDescending = 3
        enFileNameDescending = 4
        enFileSizeDescending = 5
    End Enum
    Public Function PollFolderForFiles(Optional ByVal LowerCaseFileExtensions As List(Of String) = Nothing, _
        Optional ByVal blnIgnoreZeroBytFiles As Boolean = True, Optional ByVal MinimumFileAgeInSeconds As Integer = 0, _
        Optional ByVal ResultSortOrder As FolderPollResultSortOrder = FolderPollResultSortOrder.enFileModified) _
        As List(Of UPFileInformation)
        Dim UPFileList As New List(Of UPFileInformation)
        Try
            If Exists = False Then Return UPFileList
            Dim strFiles As String() = Directory.GetFiles(FolderPath)
            Dim intPtr As Integer
            ' Cutoff for the age filter: with MinimumFileAgeInSeconds at 30, a file modified
            ' within the last 30 seconds falls at or after this time and is skipped.
            Dim datMinFileDate As Date = Date.Now().AddSeconds(MinimumFileAgeInSeconds * -1)
            ' Starting at 5 raises the event before the first file; with 12 files it is raised
            ' before indexes 0, 5 and 10.
            Dim PollCount As Integer = 5
            Dim CancelOperation As Boolean = False
            For intPtr = 0 To UBound(strFiles)
                If PollCount >= 5 Then
                    RaiseEvent PollingFolderForFiles(FolderPath, CancelOperation)
                    If CancelOperation = True Then Exit For
                    PollCount = 0
                End If
                PollCount += 1
                Dim oInfo As New UPFileInformation(strFiles(intPtr))
                Dim blnGoodFile As Boolean = True
                ' A Nothing or empty list accepts every extension; otherwise the lowercased
                ' extension must appear in the list exactly as written, so entries must be
                ' lowercase and in the same form FileExtension returns.
                If LowerCaseFileExtensions IsNot Nothing AndAlso LowerCaseFileExtensions.Count > 0 Then
                    If LowerCaseFileExtensions.Contains(oInfo.FileExtension.ToLower) = False Then blnGoodFile = False
                End If
                ' A zero or negative age turns this filter off.
                If MinimumFileAgeInSeconds > 0 And blnGoodFile = True Then
                    If oInfo.FileLastModified >= datMinFileDate Then
                        'The file is too new to be polled.
                        blnGoodFile = False
                    End If
                End If
                If blnGoodFile = True Then UPFileList.Add(oInfo)

            Next
            If UPFileList.Count > 0 Then
                If ResultSortOrder <> FolderPollResultSortOrder.enSystem Then
                    Select Case ResultSortOrder
                        Case FolderPollResultSortOrder.enFileName
                            UPFileList = (From myFilex In UPFileList Order By myFilex.FileTitle).ToList
                        Case FolderPollResultSortOrder.enFileNameDescending
                            UPFileList = (From myFilex In UPFileList Order By myFilex.FileTitle Descending).ToList
                        Case FolderPollResultSortOrder.enFileModified
                            ' Sorting by the time elapsed since modification puts the most
                            ' recently modified file first; the descending case puts the oldest
                            ' first.
                            UPFileList = (From myFilex In UPFileList
                                          Order By TSpanUntilNow(myFilex.FileLastModified).TotalMilliseconds
                                         ).ToList
                        Case FolderPollResultSortOrder.enFileModifiedDescending
                            UPFileList = (From myFilex In UPFileList
                                          Order By TSpanUntilNow(myFilex.FileLastModified).TotalMilliseconds Descending
                                          ).ToList
                        Case FolderPollResultSortOrder.enFileSize
                            UPFileList = (From myFilex In UPFileList Order By myFilex.FileSize).ToList
                        Case FolderPollResultSortOrder.enFileSizeDescending
                            UPFileList = (From myFilex In UPFileList Order By myFilex.FileSize Descending).ToList
                    End Select
                End If
            End If
            Return UPFileList
        Catch ex As Exception
            Return New List(Of UPFileInformation)
        End Try
    End Function
    Private Function TSpanUntilNow(ByVal olderDate As Date) As TimeSpan
        Return Date.Now.Subtract(olderDate)
    End Function
    Public Function GetAllDescendantFolders() As List(Of UPFolderInformation)
        Try
            If Exists = False Then Return New List(Of UPFolderInformation)
            Dim UPFL As New List(Of UPFolderInformation)
            ' Paths are gathered recursively with parents ahead of their children; the sort below
            ' then orders them by path.
            Dim FolderArray As String() = Local_GetReadableDescendants(FolderPath).ToArray
            Const FolderLen As Short = 0
            Dim h As Integer = 0

            For h = 0 To UBound(FolderArray)

                If Len(FolderArray(h)) > FolderLen Then
                    Dim UPF As New UPFolderInformation(FolderArray(h))
                    UPFL.Add(UPF)

                End If
            Next h
            ' Each wrapper has already appended a backslash, so the ordering is by path with the
            ' trailing backslash.
            UPFL = (From fx In UPFL Order By fx.FolderPath).ToList
            Return UPFL
        Catch ex As Exception
            Return New List(Of UPFolderInformation)
        End Try
    End Function
    ''' <summary>
    ''' Depth-first walk that returns every path below strFolder; a folder whose children cannot be
    ''' listed adds nothing beneath it but is still included by its parent, so one unreadable branch
    ''' does not end the walk.
    ''' </summary>
    Private Function Local_GetReadableDescendants(ByVal strFolder As String) As List(Of String)
        Dim Found As New List(Of String)
        Dim Children As String()
        Try
            Children = Directory.GetDirectories(strFolder, "*", System.IO.SearchOption.TopDirectoryOnly)
        Catch ex As Exception
            Return Found
        End Try
        For Each strChild As String In Children
            Found.Add(strChild)
            Found.AddRange(Local_GetReadableDescendants(strChild))
        Next
        Return Found
    End Function
    Public Function GetChildFolders() As List(Of UPFolderInformation)
        Try
            If Exists = False Then Return New List(Of UPFolderInformation)

            Dim UPFL As New List(Of UPFolderInformation)

            ' Lists only the immediate subfolders, which are sorted by path before returning.
            Dim FolderArray As String() = Directory.GetDirectories(FolderPath, "*", System.IO.SearchOption.TopDirectoryOnly)
            Const FolderLen As Short = 0

            Dim h As Integer = 0

            For h = 0 To UBound(FolderArray)

                If Len(FolderArray(h)) > FolderLen Then
                    Dim UPF As New UPFolderInformation(FolderArray(h))
                    UPFL.Add(UPF)
                End If
            Next h
            UPFL = (From fx In UPFL Order By fx.FolderPath).ToList
            Return UPFL

        Catch ex As Exception
            Return New List(Of UPFolderInformation)
        End Try
    End Function
    ''' <summary>
    ''' Builds and discards the whole child list on each read, so HasChildFolders also costs a
    ''' directory listing.
    ''' </summary>
    Public ReadOnly Property ChildFolderCount As Integer
        Get
            Try

                Return GetChildFolders.Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    Public ReadOnly Property HasChildFolders As Boolean
        Get
            Try
                Return ChildFolderCount <> 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' This property and DescendantFolders build fresh lists from disk on every access, so repeated
    ''' reads repeat the scan.
    ''' </summary>
    Public ReadOnly Property ChildFolders() As List(Of UPFolderInformation)
        Get
            Return GetChildFolders()
        End Get
    End Property
    Public ReadOnly Property DescendantFolders() As List(Of UPFolderInformation)
        Get
            Return GetAllDescendantFolders()
        End Get
    End Property
    ''' <summary>
    ''' Reading Exists rewrites FolderPath with a trailing backslash, so a path assigned through the
    ''' property is normalized the first time any query runs.
    ''' </summary>
    Public ReadOnly Property Exists As Boolean
        Get
            Try
                FolderPath = Local_AddBackSlash(FolderPath)
                If Len(FolderPath) = 0 Then Return False
                Return Directory.Exists(FolderPath)

            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Function CreateTheFolder() As Boolean
        Try
            ' Directory.CreateDirectory also creates missing parent folders, and success is judged
            ' by checking Exists again.
            If Exists = True Then Return True
            If Len(FolderPath) = 0 Then Return False
            Directory.CreateDirectory(FolderPath)
            Return Exists
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends a backslash unless the path is empty or already ends with one: C:\data becomes
    ''' C:\data\, while an empty path and C:\data\ are returned unchanged.
    ''' </summary>
    Private Function Local_AddBackSlash(ByVal strPath As String) As String
        If Len(strPath) > 0 And Right$(strPath, 1) <> "\" Then
            Return strPath & "\"
        Else
            Return strPath
        End If
    End Function
End Class
