' Wraps one file path with existence, size, name-part parsing, copy and delete operations, and
' counts or extracts HL7 messages through an analyzer obtained from an UltraPortHL7Controller.
' Copy and delete failures record an HL7Exception, read through LastError or LastException, and
' return False. The analysis methods instead record an EHFA_ErrorType in LastAnalysisError and
' return zero or an empty list. While an analysis runs, each analyzer progress event is relayed as
' Working. Its ByRef cancel flag is stored in _Cancelled and handed back to the analyzer, so a
' listener can stop the run.
Option Explicit On
Option Strict On
Imports System.IO

Public Class UPFileInformation

#Region "Error Handling"
'The default error handling in this class and child classes has been that when a function fails it will set up an error message, error method and erro number, and return false. This used to also write the error message to the error log file. 
'The error logging should now (12/2022) be being done by the individual objects in their own log file.
    Private _LastException As New HL7Exception
    ''' <summary>
    ''' Gives the extended text of the last recorded exception; ClearErrors at the start of each
    ''' copy or delete resets it, so it describes only the most recent such call.
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Public ReadOnly Property LastException As HL7Exception
        Get
            Return _LastException
        End Get

    End Property

    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    ''' <summary>
    ''' Any failure while recording the error is swallowed, so reporting an error never throws into
    ''' the method that is already failing.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try

    End Sub
#End Region
#Region "File Properties"

    ''' <summary>
    ''' A listener sets blnCancel to True to stop the current analysis; because _Cancelled itself is
    ''' passed ByRef, the value persists across later events in the same run until the next analysis
    ''' call resets it.
    ''' </summary>
    Public Event Working(strFileName As String, ByRef blnCancel As Boolean)
    Private _Cancelled As Boolean = False
    Public Property Key As String = ""
    Public Property Index As Integer = 0
    Public Property IntegerTag As Integer = 0
    Public Property Tag As String = ""
    Public Property FileName As String = ""
    ''' <summary>
    ''' Set only for the duration of an analysis call so that the handlers below receive its events;
    ''' ClearFileAnalyzer sets it back to Nothing on every exit path.
    ''' </summary>
    Private WithEvents MyFileAnalyzer As HL7FileAnalyzer = Nothing
    Private _LastAnalysisError As HL7FileAnalyzer.EHFA_ErrorType = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError

    Public ReadOnly Property LastAnalysisError As HL7FileAnalyzer.EHFA_ErrorType
        Get
            Return _LastAnalysisError
        End Get
    End Property

    ''' <summary>
    ''' A real count of zero and a failure both return 0, so callers must check LastAnalysisError,
    ''' which ends as NoError, FileDoesNotExist, the analyzer's own code, AnalysisCancelled or
    ''' SystemError.
    ''' </summary>
    Public Function CountHL7MessagesInFile(oController As UltraPortHL7Controller) As Integer
        Try
            _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError
            Dim nCount As Integer = 0
            _Cancelled = False
            If Not Exists Then
                _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_FileDoesNotExist
                Return 0
            End If
            ' Releases any analyzer still held before the field is replaced, so its events stop
            ' reaching this object.
            ClearFileAnalyzer()
            MyFileAnalyzer = oController.NewHL7FileAnalyzer

            With MyFileAnalyzer
                _LastAnalysisError = .AnalyzeHL7File(FileName)

                ' An error code from AnalyzeHL7File is reported as returned even if the run was
                ' cancelled; AnalysisCancelled is set only when analysis returned NoError with
                ' _Cancelled raised.
                If LastAnalysisError <> HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError Then
                    ClearFileAnalyzer()
                    Return 0
                End If
                If _Cancelled Then
                    ClearFileAnalyzer()
                    _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_AnalysisCancelled
                    Return 0
                End If
                If _Cancelled Then
                    nCount = 0
                Else
                    ' The count is read before the analyzer is cleared and released on the next
                    ' line.
                    nCount = .FileMessageCount
                End If
                ClearFileAnalyzer()
            End With

            Return nCount

        Catch ex As Exception
            ClearFileAnalyzer()
            _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Follows the same sequence as CountHL7MessagesInFile but adds a loading step, during which
    ''' the Working listener can also cancel.
    ''' </summary>
    Public Function GetHL7MessageStrings(oController As UltraPortHL7Controller) As List(Of String)
        Try
            _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError
            Dim lstMessages As New List(Of String)
            _Cancelled = False
            If Not Exists Then
                _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_FileDoesNotExist
                Return lstMessages
            End If
            ClearFileAnalyzer()
            MyFileAnalyzer = oController.NewHL7FileAnalyzer
            With MyFileAnalyzer
                _LastAnalysisError = .AnalyzeHL7File(FileName)
                If LastAnalysisError <> HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError Then
                    ClearFileAnalyzer()
                    Return lstMessages
                End If
                If _Cancelled Then
                    ClearFileAnalyzer()
                    _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_AnalysisCancelled
                    Return lstMessages
                End If
                ' The list built by the analyzer replaces the empty one created above.
                lstMessages = .GetHL7MessageStrings(0, 0)
                ClearFileAnalyzer()
                ' A cancel raised during loading is seen only after the analyzer is released, and
                ' the partial list is emptied so callers never get an incomplete result.
                If _Cancelled Then
                    _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_AnalysisCancelled
                    lstMessages.Clear()
                End If
            End With
            Return lstMessages
        Catch ex As Exception
            ClearFileAnalyzer()
            _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError
            Return New List(Of String)
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty list for a missing file, a failed analysis, a cancellation or an exception
    ''' alike; LastAnalysisError is reset to NoError at the start and stays NoError in each of these
    ''' cases.
    ''' </summary>
    Public Function GetHL7Messages(oController As UltraPortHL7Controller) As List(Of HL7Message)
        Try
            _LastAnalysisError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError
            Dim lstMessages As New List(Of HL7Message)
            _Cancelled = False
            If Not Exists Then
                Return lstMessages
            End If
            ClearFileAnalyzer()

            MyFileAnalyzer = oController.NewHL7FileAnalyzer
            With MyFileAnalyzer
                If .AnalyzeHL7File(FileName) <> HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError Then
                    ClearFileAnalyzer()
                    Return lstMessages
                End If
                If _Cancelled Then
                    ClearFileAnalyzer()
                    Return lstMessages
                End If
                lstMessages = .GetHL7Messages(1, 0)
                ClearFileAnalyzer()
                If _Cancelled Then
                    lstMessages.Clear()
                End If
            End With


            Return lstMessages
        Catch ex As Exception
            ClearFileAnalyzer()
            Return New List(Of HL7Message)
        End Try

    End Function

    ''' <summary>
    ''' Calls the analyzer's Clear before dropping the reference, which also detaches the WithEvents
    ''' handlers; errors are swallowed so cleanup inside a Catch block cannot throw again.
    ''' </summary>
    Private Sub ClearFileAnalyzer()
        Try
            If Not IsNothing(MyFileAnalyzer) Then
                MyFileAnalyzer.Clear()
                MyFileAnalyzer = Nothing
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For "C:\Data\in.hl7" this gives "in.hl7".
    ''' </summary>
    Public ReadOnly Property FileTitle() As String
        Get
            Return local_GetFileTitle(FileName)
        End Get
    End Property
    ''' <summary>
    ''' For "in.hl7" this gives "in"; a title with no period, or ending in one, gives "".
    ''' </summary>
    Public ReadOnly Property FileTitleNoExtension() As String
        Get
            Return local_NoFileExtension(FileTitle)
        End Get
    End Property

    Public Function CopyToFile(obFileInformation As UPFileInformation, Optional blnOverWriteIfExists As Boolean = False) As Boolean
        Return CopyToFile(obFileInformation.FileName, blnOverWriteIfExists)
    End Function
    ''' <summary>
    ''' Checks run in order: the source must exist, the destination folder must exist, the name must
    ''' be non-empty, the two paths must differ, and an existing target is deleted only when
    ''' overwriting is allowed.
    ''' </summary>
    Public Function CopyToFile(strFileName As String, Optional blnOverWriteIfExists As Boolean = False) As Boolean
        Try
            ClearErrors()
            If Not Exists Then
                SetException("Destionation Folder Not Found!", "CopyToFile()", 3013994)
                Return False
            End If
            Dim FileToCopyTo As New UPFileInformation(strFileName)
            Dim obDestinationFolder As New UPFolderInformation(FileToCopyTo.FilePath)
            If Not obDestinationFolder.Exists Then
                SetException("Destionation Folder Not Found!", "CopyToFile()", 3013994)
                Return False
            End If
            If Len(FileToCopyTo.FileName) = 0 Then
                SetException("Destionation Folder Not Found!", "CopyToFile()", 3013994)
                Return False
            End If
            ' Compares the two path strings case-insensitively as written; it does not resolve
            ' relative paths or other differing forms of the same path.
            If FileToCopyTo.FileName.ToUpper = Me.FileName.ToUpper Then
                SetException("File cannot be copied to itself.", "CopyToFolder()", 30133125)
                Return False
            End If

            If FileToCopyTo.Exists Then
                If blnOverWriteIfExists = False Then
                    SetException("Destionation File Already Exists!", "CopyToFile()", 3013994)
                    Return False
                End If
                If Not FileToCopyTo.DeleteFile() Then
                    SetException(FileToCopyTo.LastError, "CopyToFile()")
                    Return False
                End If
            End If
            ' File.Copy is called without its overwrite argument and throws if the target exists,
            ' so the delete above is what makes overwriting work; a throw lands in the Catch with
            ' its message recorded.
            System.IO.File.Copy(Me.FileName, FileToCopyTo.FileName)
            ' Rechecks existence after the copy so that a copy which returned without producing
            ' the file still reports failure.
            If Not FileToCopyTo.Exists Then
                SetException("System Error. File was not copied successfully!", "CopyToFile()", 8013994)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "CopyToFile()", 1104232)

            Return False
        End Try

    End Function
    Public Function CopyToFolder(obFolderInformation As UPFolderInformation, Optional blnOverWriteIfExists As Boolean = False) As Boolean
        Return CopyToFolder(obFolderInformation.FolderPath, blnOverWriteIfExists)
    End Function
    ''' <summary>
    ''' Same rules as CopyToFile, with the target name formed from the folder and this file's title.
    ''' </summary>
    Public Function CopyToFolder(strFolderToCopyTo As String, Optional blnOverWriteIfExists As Boolean = False) As Boolean
        Try
            ClearErrors()
            Dim oDestinationFolder As New UPFolderInformation(strFolderToCopyTo)
            If Not Exists Then
                SetException("Source file Not found!", "CopyToFolder()", 3013994)
                Return False
            End If
            If oDestinationFolder.Exists = False Then
                SetException("Destionation Folder Not Found!", "CopyToFolder()", 3013994)
                Return False
            End If
            ' Plain concatenation with no separator added, so the folder path must end with a
            ' backslash, e.g. "C:\Out\" & "in.hl7" gives "C:\Out\in.hl7".
            Dim oNewFileCopy As New UPFileInformation(oDestinationFolder.FolderPath & Me.FileTitle)
            If oNewFileCopy.FileName.ToUpper = Me.FileName.ToUpper Then
                SetException("File cannot be copied to itself.", "CopyToFolder()", 30133125)
                Return False
            End If

            If oNewFileCopy.Exists Then
                If blnOverWriteIfExists = False Then
                    SetException("Destionation File Already Exists!", "CopyToFolder()", 3013994)
                    Return False
                End If
                If oNewFileCopy.DeleteFile = False Then
                    SetException(oNewFileCopy.LastError, "CopyToFolder()")
                    Return False
                End If
            End If
            System.IO.File.Copy(Me.FileName, oNewFileCopy.FileName)
            If Not oNewFileCopy.Exists Then
                SetException("System Error. File was not copied successfully!", "CopyToFolder()", 8013994)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "CopyToFolder()", 1004232)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A file that is already missing counts as success, so the copy methods can call this on an
    ''' existing target and only fail when removal really fails.
    ''' </summary>
    Public Function DeleteFile() As Boolean
        Try
            ClearErrors()
            If Not Exists Then Return True
            System.IO.File.Delete(FileName)

            ' Existence is rechecked because the delete call can return while the file is still
            ' present.
            If Exists Then
                SetException("Error deleting " & FileTitle, "DeleteFile()", 301861)
                Return False
            End If
            Return True
        Catch ex As Exception

            SetException(ex.Message, "DeleteFile()", 534100)
            Return False
        End Try
    End Function
    Public ReadOnly Property FilePath() As String
        Get
            Return local_GetFolderFromFile(FileName)
        End Get
    End Property

    Public ReadOnly Property FileExtension() As String
        Get
            Return local_GetFileExtension(FileName)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 for a missing or unreadable file, so 0 does not prove the file is empty.
    ''' </summary>
    Public ReadOnly Property FileSize() As Long
        Get
            Try
                If Not Exists Then Return 0
                Return FileLen(FileName)
            Catch
                Return 0
            End Try
        End Get
    End Property


    ''' <summary>
    ''' An empty name returns False before File.Exists is called; any exception is also reported as
    ''' not existing.
    ''' </summary>
    Public ReadOnly Property Exists() As Boolean
        Get
            If Len(FileName) = 0 Then Return False
            Try
                Return File.Exists(FileName)
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' If reading the file information throws, the current time is returned, which cannot be told
    ''' apart from a file written just now.
    ''' </summary>
    Public ReadOnly Property FileLastModified() As DateTime
        Get
            Try
                Return My.Computer.FileSystem.GetFileInfo(FileName).LastWriteTime
            Catch
                Return Date.Now
            End Try
        End Get
    End Property
#End Region
#Region "Setup Object"
    Public Sub New(strFileName As String)
        MyBase.New()

        FileName = strFileName
    End Sub
    Public Sub New()
    End Sub
#End Region
#Region "Object-Specific Properties"

    ''' <summary>
    ''' InStrRev is 1-based and searches the whole path, so a period in a folder name counts:
    ''' "C:\a.b\file" finds the period at 5 and returns "C:\a".
    ''' </summary>
    Public Function local_NoFileExtension(ByVal strfilepath As String) As String
        'Return the string to the left of the last period in a file
        'path.  If there is no period, or a period with no chars
        'following it, then return an empty string.

        Try
            If Len(strfilepath) = 0 Then Return ""
            Dim nIndexLastPeriod As Integer = InStrRev(strfilepath, ".")

            If nIndexLastPeriod = 0 Or nIndexLastPeriod = Len(strfilepath) Then Return ""
            Return Left(strfilepath, nIndexLastPeriod - 1)

        Catch ex As Exception
            Return ""      'return the empty string on error
        End Try

    End Function


    ''' <summary>
    ''' For "C:\Data\in.hl7" the last backslash is at 8 and Mid from 9 gives "in.hl7"; only
    ''' backslashes are treated as separators.
    ''' </summary>
    Public Function local_GetFileTitle(ByVal strFilePath As String) As String
        'Return the string to the right of the rightmost backslash 
        'in the path.  If there is no backslash, or the last char 
        'is a backslash, return the entire path.

        Try
            If Len(strFilePath) = 0 Then Return ""

            Dim nIndexLastBackslash As Integer = InStrRev(strFilePath, "\")

            If nIndexLastBackslash = 0 Or nIndexLastBackslash = Len(strFilePath) Then Return strFilePath

            Return Mid(strFilePath, nIndexLastBackslash + 1)

        Catch ex As Exception
            Return ""      'Return the empty string on error
        End Try

    End Function

    ''' <summary>
    ''' For "C:\Data\in.hl7" the backslash at 8 gives "C:\Data\", keeping the trailing separator
    ''' that CopyToFolder's concatenation relies on; a name without a backslash gives "", so
    ''' FilePath is "" for a bare file name.
    ''' </summary>
    Public Function local_GetFolderFromFile(ByVal strFilePath As String) As String
        'Return the string up to and including the rightmost backslash 
        'in the file path.  If there is no backslash, or the last char 
        'is a backslash, return the empty string.

        Try
            If Len(strFilePath) = 0 Then Return ""

            Dim nIndexLastBackslash As Integer = InStrRev(strFilePath, "\")

            If nIndexLastBackslash = 0 Or nIndexLastBackslash = Len(strFilePath) Then Return ""

            Return Left(strFilePath, nIndexLastBackslash)

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' For "in.hl7" the period is at 3 and Mid from 4 gives "hl7", without the leading period.
    ''' </summary>
    Private Function local_GetFileExtension(ByVal strfilepath As String) As String
        'Return the string to the right of the last period in 
        'path.  If there is no period, or a period with no chars
        'following it, then return the empty string.
        Try
            If Len(strfilepath) = 0 Then Return ""
            Dim nIndexLastPeriod As Integer = InStrRev(strfilepath, ".")

            If nIndexLastPeriod = 0 Or nIndexLastPeriod = Len(strfilepath) Then Return ""
            Return Mid(strfilepath, nIndexLastPeriod + 1)

        Catch ex As Exception
            Return ""      'return the empty string on error
        End Try

    End Function
#End Region
    ''' <summary>
    ''' The percentage is not used; the listener's current cancel choice is returned to the analyzer
    ''' on each progress event.
    ''' </summary>
    Private Sub MyFileAnalyzer_AnalyzingFile(ByRef blnCancelOperation As Boolean, ByVal nPercentComplete As Integer) Handles MyFileAnalyzer.AnalyzingFile
        Try

            RaiseEvent Working(FileName, _Cancelled)

            blnCancelOperation = _Cancelled

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Relays loading progress the same way, letting GetHL7MessageStrings and GetHL7Messages be
    ''' cancelled while messages are being loaded.
    ''' </summary>
    Private Sub MyFileAnalyzer_LoadingHL7Messages(ByRef blnCancelOperation As Boolean, ByVal nPercentComplete As Integer) Handles MyFileAnalyzer.LoadingHL7Messages
        Try

            RaiseEvent Working(FileName, _Cancelled)

            blnCancelOperation = _Cancelled

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Relays each detected message the same way, ignoring its index, so a listener can stop a long
    ''' file part way through detection.
    ''' </summary>
    Private Sub MyFileAnalyzer_HL7MessageDetected(ByRef blnCancelOperation As Boolean, ByVal nMessageIndex As Integer) Handles MyFileAnalyzer.HL7MessageDetected
        Try

            RaiseEvent Working(FileName, _Cancelled)

            blnCancelOperation = _Cancelled

        Catch ex As Exception

        End Try
    End Sub
End Class
