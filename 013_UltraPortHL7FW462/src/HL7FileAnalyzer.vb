' Scans an HL7 file for message boundaries and then hands its messages back by number, doing the
' work through a wrapped clsHL7Mapper. AnalyzeHL7File splits the path into folder, title and
' extension, passes the file name and load limit to the mapper and runs its analysis. The
' retrieval methods then fetch messages by 1-based index from the mapper, turning each one into an
' HL7Message made by the parent controller. Every failure is recorded in one shared HL7Exception
' plus an error-type field rather than thrown, and the mapper's progress events are re-raised as
' this class's own events.
Imports System.IO
Imports System.Threading
Public Class HL7FileAnalyzer

#Region "Public Properties and Mehtods"

    Public Property Tag As String = ""

    ''' <summary>
    ''' Declared WithEvents so the Handles subs at the end can forward its events; created in the
    ''' constructor, and every message count and message text comes through it.
    ''' </summary>
    Private WithEvents MyManager As clsHL7Mapper

    ''' <summary>
    ''' True only while AnalyzeHL7File runs and reset on each of its exit paths; a second call in
    ''' that window returns EHFA_InvalidObjectState instead of starting over.
    ''' </summary>
    Private blnInProcess As Boolean
    Private bisError As Boolean
    Private sErrorText As String
    ''' <summary>
    ''' Holds the result of the last analysis or SetError call and is what LastErrorType reports;
    ''' Clear puts it back to EHFA_NoError.
    ''' </summary>
    Private enLastErrorType As EHFA_ErrorType = EHFA_ErrorType.EHFA_NoError

    Friend blnOpenedByVendor As Boolean = False
    Public Event GeneralErrorEvent()
    ''' <summary>
    ''' The first three events pass their cancel flag ByRef, so a handler sets it True to stop the
    ''' work in progress.
    ''' </summary>
    Public Event AnalyzingFile(ByRef blnCancelOperation As Boolean, nPercentComplete As Integer)
    Public Event LoadingHL7Messages(ByRef blnCancelOperation As Boolean, nPercentComplete As Integer)
    Public Event HL7MessageDetected(ByRef blnCancelOperation As Boolean, nMessageIndex As Integer)
    Public Event AnalysisCompleted(enCompletionError As EHFA_ErrorType)


    ''' <summary>
    ''' Builds an empty table with this column layout: the index, offset, size and loaded columns
    ''' are Double and the text column is String. The True arguments make GetType throw on an
    ''' unknown type name and ignore its case.
    ''' </summary>
    Friend Function BlankAnalDT() As DataTable
        Dim dt As New DataTable With {.TableName = "FILEANALYZER"}
        dt.Columns.Add("IDX", Type.GetType("System.Double", True, True))
        dt.Columns.Add("MessageStart", Type.GetType("System.Double", True, True))
        dt.Columns.Add("MessageEnd", Type.GetType("System.Double", True, True))
        dt.Columns.Add("MessageSize", Type.GetType("System.Double", True, True))
        dt.Columns.Add("MessageLoaded", Type.GetType("System.Double", True, True))
        dt.Columns.Add("MessageText", Type.GetType("System.String", True, True))
        Return dt
    End Function

    Public ReadOnly Property LastError() As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    Private _LastException As HL7Exception = New HL7Exception

    Public ReadOnly Property LastException As HL7Exception
        Get
            Return Me._LastException
        End Get
    End Property

    ''' <summary>
    ''' The retrieval methods call this first, so IsException afterwards reflects only the current
    ''' call.
    ''' </summary>
    Public Sub ClearErrors()
        Me.LastException.Clear()
    End Sub

    ''' <summary>
    ''' Swallows any exception from recording the error, so calling it inside a Catch block can
    ''' never throw a second time.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            Me.LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try
    End Sub

    Friend _ParentController As UltraPortHL7Controller

    ''' <summary>
    ''' Indices are 1-based and inclusive: a start of 0 or less becomes 1, and an end of 0 or less
    ''' becomes FileMessageCount. For example, with 40 messages, (1, 0) covers 1..40 and (30, 10)
    ''' records error 710098 and returns an empty list. Cancelling returns the matches found so far,
    ''' but a failed message read discards them all and returns an empty list.
    ''' </summary>
    Public Function GetMatchingHL7Messages(oMatchingEngine As HL7MatchingEngine, Optional nStartingIndex As Integer = 1, Optional nEndingIndex As Integer = 0) As List(Of HL7Message)
        Try
            Dim nStart As Integer = nStartingIndex
            Dim nEnd As Integer = nEndingIndex
            Dim nTotalMsgCount As Integer = Me.FileMessageCount
            Dim lstRtn As New List(Of HL7Message)
            Me.ClearErrors()
            If nTotalMsgCount = 0 Then Return lstRtn
            If nStart <= 0 Then nStart = 1
            If (nEnd <= 0) Then nEnd = nTotalMsgCount
            If nStart > nEnd Then
                Me.SetException("Invalid HL7 Message Index Range", "GetMatchingHL7Messages()", 710098)
                Return lstRtn
            End If
            ' Starting at 25 fires the progress event on the first message and then once every 25.
            ' For the range 1..60 it fires at i = 1, 26 and 51 with 2, 43 and 85 percent. The
            ' percent is i over nEnd, not over the range length, so a range of 51..60 first
            ' reports 85.
            Dim nProg As Integer = 25
            For i = nStart To nEnd
                If nProg >= 25 Then
                    'raise event
                    Dim sPercent As Integer = MakePercent(i, nEnd)
                    Dim bCancel As Boolean = False
                    RaiseEvent LoadingHL7Messages(bCancel, sPercent)
                    If bCancel Then Return lstRtn
                    nProg = 0
                End If
                nProg += 1
                Dim oNextMsg As HL7Message = Me.GetHL7Message(i)
                ' GetHL7Message returns Nothing only after an exception has been recorded, so this
                ' check keeps Matches from being called on Nothing.
                If Me.LastException.IsException Then Return New List(Of HL7Message)
                If oNextMsg.Matches(oMatchingEngine) Then lstRtn.Add(oNextMsg)
            Next
            Return lstRtn
        Catch ex As Exception
            Me.SetException(ex.Message, "GetMatchingHL7Messages()", 545455)
            Return New List(Of HL7Message)
        End Try
    End Function

    ''' <summary>
    ''' Same range rules, progress events, cancel and error handling as GetMatchingHL7Messages, but
    ''' every message in the range is kept.
    ''' </summary>
    Public Function GetHL7Messages(Optional nStartingIndex As Integer = 1, Optional nEndingIndex As Integer = 0) As List(Of HL7Message)
        Try
            Dim nStart As Integer = nStartingIndex
            Dim nEnd As Integer = nEndingIndex
            Dim nTotalMsgCount As Integer = Me.FileMessageCount
            Dim lstRtn As New List(Of HL7Message)
            Me.ClearErrors()
            If nTotalMsgCount = 0 Then Return lstRtn
            If nStart <= 0 Then nStart = 1
            If (nEnd <= 0) Then nEnd = nTotalMsgCount
            If nStart > nEnd Then
                Me.SetException("Invalid HL7 Message Index Range", "GetHL7Messages()", 710098)
                Return lstRtn
            End If
            Dim nProg As Integer = 25
            For i = nStart To nEnd
                If nProg >= 25 Then
                    'raise event
                    Dim sPercent As Integer = MakePercent(i, nEnd)
                    Dim bCancel As Boolean = False
                    RaiseEvent LoadingHL7Messages(bCancel, sPercent)
                    If bCancel Then Return lstRtn
                    nProg = 0
                End If
                nProg += 1
                Dim oNextMsg As HL7Message = Me.GetHL7Message(i)
                If Me.LastException.IsException Then Return New List(Of HL7Message)
                lstRtn.Add(oNextMsg)
            Next
            Return lstRtn
        Catch ex As Exception
            Me.SetException(ex.Message, "GetHL7Messages()", 545455)
            Return New List(Of HL7Message)
        End Try
    End Function

    ''' <summary>
    ''' The default start of 0 is raised to 1 by the range rules, so it behaves the same as the
    ''' default of 1 in the other two methods. Only raw strings are returned, and no HL7Message
    ''' objects are built.
    ''' </summary>
    Public Function GetHL7MessageStrings(Optional nStartingIndex As Integer = 0, Optional nEndingIndex As Integer = 0) As List(Of String)
        Try
            Dim nStart As Integer = nStartingIndex
            Dim nEnd As Integer = nEndingIndex
            Dim nTotalMsgCount As Integer = Me.FileMessageCount
            Dim lstRtn As New List(Of String)
            Me.ClearErrors()
            If nTotalMsgCount = 0 Then Return lstRtn
            If nStart <= 0 Then nStart = 1
            If (nEnd <= 0) Then nEnd = nTotalMsgCount
            If nStart > nEnd Then
                Me.SetException("Invalid HL7 Message Index Range", "GetHL7MessageStrings()", 710098)
                Return lstRtn
            End If
            Dim nProg As Integer = 25
            For i = nStart To nEnd
                If nProg >= 25 Then
                    'raise event
                    Dim sPercent As Integer = MakePercent(i, nEnd)
                    Dim bCancel As Boolean = False
                    RaiseEvent LoadingHL7Messages(bCancel, sPercent)
                    If bCancel Then Return lstRtn
                    nProg = 0
                End If
                nProg += 1
                Dim oNextMsg As String = Me.GetHL7MessageString(i)
                If Me.LastException.IsException Then Return New List(Of String)
                lstRtn.Add(oNextMsg)
            Next
            Return lstRtn
        Catch ex As Exception
            Me.SetException(ex.Message, "GetHL7MessageStrings()", 866542)
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' An empty string counts as a failure. If the mapper reported no error of its own, the generic
    ''' error 442651 is recorded so callers can still see IsException. On success the message is
    ''' stamped with the source file name and index so it can be traced back to the file.
    ''' </summary>
    Public Function GetHL7Message(nIndex As Integer) As HL7Message
        Try
            Dim sTemp As String = Me.GetHL7MessageString(nIndex)
            If Len(sTemp) = 0 Then
                If Not Me.LastException.IsException Then
                    Me.SetException("Error creating HL7 object!", "GetHL7MessageObject()", 442651)
                End If
                Return Nothing
            Else
                Dim oRtn As HL7Message = Me._ParentController.NewHL7Message
                oRtn.Value = sTemp
                oRtn.SourceFileName = Me.MyManager.MyFileName
                oRtn.SourceFileIndex = nIndex
                Return oRtn
            End If
        Catch ex As Exception
            Me.SetException(ex.Message, "GetHL7MessageObject()", 998754)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The mapper's exception is copied only when the string comes back empty and the mapper flags
    ''' an error; a non-empty string is returned without checking the mapper's state. oErr and
    ''' MyManager refer to the same object.
    ''' </summary>
    Public Function GetHL7MessageString(nIndex As Integer) As String
        Try
            Dim oErr As clsHL7Mapper = MyManager
            Dim sTemp As String = MyManager.GetHL7MessageString(nIndex)
            If Len(sTemp) = 0 Then
                If MyManager.LastException.IsException Then
                    Me.SetException(oErr.LastException.ExceptionMessage, oErr.LastException.ExceptionMethod, oErr.LastException.ExceptionNumber)
                End If
            End If
            Return sTemp
        Catch ex As Exception
            SetException(ex.Message, "GetHL7MessageString()", 887651)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Keeps everything up to and including the last backslash, so "C:\data\a.hl7" gives
    ''' "C:\data\". A path with no backslash is returned whole. Forward slashes are not treated as
    ''' separators.
    ''' </summary>
    Private Function local_GetFileFolder(strPathName As String) As String
        Try
            'Only works on local drive
            Dim lngInstr As Long
            lngInstr = InStrRev(strPathName, "\")
            If lngInstr = 0 Then
                local_GetFileFolder = strPathName
                Exit Function
            End If
            local_GetFileFolder = Mid(strPathName, 1, CInt(lngInstr))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the last dot without the dot, so "a.hl7" gives "hl7"; if there is no
    ''' dot it returns "".
    ''' </summary>
    Private Function Local_GetFileExtension(strPathName As String) As String
        Try
            'Only works on local drive
            Dim lngInstr As Long
            lngInstr = InStrRev(strPathName, ".")
            If lngInstr = 0 Then
                Local_GetFileExtension = ""
                Exit Function
            End If
            Local_GetFileExtension = Mid(strPathName, CInt(lngInstr + 1))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, so "C:\data\a.hl7" gives "a.hl7"; a path with no
    ''' backslash is returned whole.
    ''' </summary>
    Private Function Local_GetFileTitle(strPathName As String) As String
        Try
            'Only works on local drive
            Dim lngInstr As Long
            lngInstr = InStrRev(strPathName, "\")
            If lngInstr = 0 Then
                Local_GetFileTitle = strPathName
                Exit Function
            End If
            Local_GetFileTitle = Mid(strPathName, CInt(lngInstr + 1))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Dim _FileFolder As String = ""
    Public ReadOnly Property SourceFileFolder As String
        Get
            Return Me._FileFolder
        End Get
    End Property

    ''' <summary>
    ''' Returns EHFA_NoError on success. Otherwise it returns the mapper's error type, or
    ''' EHFA_SystemError if an exception is thrown here. The busy check comes before Clear because
    ''' Clear itself resets blnInProcess.
    ''' </summary>
    Public Function AnalyzeHL7File(strHL7FileName As String) As EHFA_ErrorType
        Try
            If Me.blnInProcess Then Return EHFA_ErrorType.EHFA_InvalidObjectState
            Me.Clear()
            Dim sFile As String = ""
            Me.ClearErrors()
            sFile = strHL7FileName
            Me.MyManager.Clear()
            Me.MyManager.MyFileName = sFile
            Me._FileName = sFile
            Me._FileExtension = Me.Local_GetFileExtension(Me._FileName)
            Me._FileTitle = Me.Local_GetFileTitle(Me._FileName)
            Me._FileFolder = Me.local_GetFileFolder(Me._FileName)
            Me.blnInProcess = True
            With Me.MyManager
                .Clear()
                .MyFileName = Me._FileName
                .MaxLoad = Me.MaximumNumberOfMessagesToLoad
                ' A result of 0 from the mapper means failure: its message and error type go
                ' through SetError, which raises GeneralErrorEvent, and the same type is stored
                ' and returned.
                If .AnalyzeHL7File = 0 Then
                    Me.SetError(.LastException.ExceptionMessage, .enError, "AnalyzeHl7File()", 228712)
                    Me.blnInProcess = False
                    enLastErrorType = .enError
                    Return enLastErrorType
                Else
                    Me.blnInProcess = False
                    Me.enLastErrorType = EHFA_ErrorType.EHFA_NoError
                End If
            End With

            Return Me.enLastErrorType
        Catch ex As Exception
            Me.SetError(ex.Message, EHFA_ErrorType.EHFA_SystemError, "FileAnalyzer()", 99988)
            Me.blnInProcess = False
            Return Me.LastErrorType
        End Try
    End Function

    ''' <summary>
    ''' The retrieval methods use this as the upper bound when the end index is left at 0, and they
    ''' return nothing when it is 0.
    ''' </summary>
    Public ReadOnly Property FileMessageCount As Integer
        Get
            Return Me.MyManager.FileMessageCount
        End Get
    End Property

    ''' <summary>
    ''' Uses floating-point division and rounds to the nearest integer. A divisor of 0 gives
    ''' Infinity or NaN, which CInt rejects with an exception, so 0 is returned; the callers always
    ''' pass an end of at least 1.
    ''' </summary>
    Private Function MakePercent(nFunc1 As Integer, nFunc2 As Integer) As Integer
        Try
            Return CInt((nFunc1 / nFunc2) * 100)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return Me.blnInProcess
        End Get
    End Property

    Dim _FileName As String = ""
    Public ReadOnly Property SourceFileName As String
        Get
            Return Me._FileName
        End Get
    End Property

    Dim _FileTitle As String = ""
    Public ReadOnly Property SourceFileTitle As String
        Get
            Return Me._FileTitle
        End Get
    End Property

    Dim _FileExtension As String = ""
    Public ReadOnly Property SourceFileExtension As String
        Get
            Return Me._FileExtension
        End Get
    End Property

    ''' <summary>
    ''' Resets the path parts, the errors, the busy flag, the error type and the mapper. It returns
    ''' False only if one of these throws, in which case the message is recorded with "1" as the
    ''' method.
    ''' </summary>
    Public Function Clear() As Boolean
        Try
            Me._FileName = ""
            Me._FileTitle = ""
            Me._FileExtension = ""
            Me._FileFolder = ""
            Me.ClearErrors()
            blnInProcess = False
            Me.MyManager.Clear()
            Me.enLastErrorType = EHFA_ErrorType.EHFA_NoError
            Return True
        Catch ex As Exception
            Me.SetException(ex.Message, CStr(1))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the message and sets the error type; GeneralErrorEvent is raised only if
    ''' LastException reports an exception afterwards. The type defaults to EHFA_NoError when not
    ''' given.
    ''' </summary>
    Friend Sub SetError(sError As String, Optional enErrorType As EHFA_ErrorType = EHFA_ErrorType.EHFA_NoError, Optional strMethod As String = "FileAnalyzer()", Optional nErrorNumber As Integer = 99988)
        Me.SetException(sError, strMethod, nErrorNumber)
        Me.enLastErrorType = enErrorType
        If Me.LastException.IsException Then
            RaiseEvent GeneralErrorEvent()
        End If
    End Sub

    ''' <summary>
    ''' The file name is captured before Clear, so the analyzer is reset even when deletion fails.
    ''' Deletion is tried up to twice with 5 ms pauses, then checked once more after another pause.
    ''' A file still present records error 235199 and returns False; no name or a missing file
    ''' returns True.
    ''' </summary>
    Public Function KillHL7File() As Boolean
        Try
            Dim sFile As String = Me._FileName
            Me.Clear()
            If Len(sFile) = 0 Then Return True
            If File.Exists(sFile) Then
                Try
                    File.Delete(sFile)
                Catch ex As Exception
                    Thread.Sleep(5)
                    Try
                        If File.Exists(sFile) Then File.Delete(sFile)
                    Catch ex2 As Exception
                        Thread.Sleep(5)
                    End Try
                End Try
                Thread.Sleep(5)
                If File.Exists(sFile) Then
                    Me.SetException("Error deleting [" & sFile & "]", "KillHL7File()", 235199)
                    Return False
                End If
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            Me.SetException(ex.Message, "KillHL7File()", 235200)
            Return False
        End Try
    End Function

    Public ReadOnly Property LastErrorType As EHFA_ErrorType
        Get
            Return Me.enLastErrorType
        End Get
    End Property

    ''' <summary>
    ''' Left at 0 unless set, and read only by AnalyzeHL7File, which passes it to the mapper as
    ''' MaxLoad.
    ''' </summary>
    Dim _MaximumNumberOfMessagesToLoad As Integer
    Public Property MaximumNumberOfMessagesToLoad As Integer
        Get
            Return Me._MaximumNumberOfMessagesToLoad
        End Get
        Set(value As Integer)
            Try
                Me._MaximumNumberOfMessagesToLoad = value
            Catch ex As Exception
                Me.SetError(ex.Message, EHFA_ErrorType.EHFA_SystemError, "Property.Set:MaxMessages", 235324)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Sleep(0) gives up the rest of the current time slice to other ready threads.
    ''' </summary>
    Private Function Yield() As Boolean
        Try
            Thread.Sleep(0)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "TYPEs, ENUMs"

    ''' <summary>
    ''' EHFA_InvalidObjectState is what AnalyzeHL7File returns when it is called while already busy;
    ''' EHFA_SystemError comes from its Catch block.
    ''' </summary>
    Public Enum EHFA_ErrorType As Integer
        EHFA_NoError = 0
        EHFA_SystemError = 1
        EHFA_FileIsBlank = 2
        EHFA_FileHasNoMessages = 3
        EHFA_FileDoesNotExist = 4
        EHFA_InvalidPropertyValues = 5
        EHFA_NoFileIsOpen = 6
        EHFA_MessageNotFound = 7
        EHFA_FileAccessError = 8
        EHFA_AnalysisCancelled = 99
        EHFA_InvalidObjectState = 100
    End Enum

#End Region

#Region "Initialize/Terminate"

    ''' <summary>
    ''' The controller is kept for NewHL7Message and also handed to the mapper, so both work against
    ''' the same controller.
    ''' </summary>
    Friend Sub New(oParentDefinition As UltraPortHL7Controller)
        MyBase.New
        Me._ParentController = oParentDefinition
        Me.MyManager = New clsHL7Mapper(oParentDefinition)
    End Sub

#End Region

#Region "clsHL7Mapper Events"

    ''' <summary>
    ''' bCancel is passed through ByRef, so a handler that sets it on AnalyzingFile reaches the
    ''' mapper; exceptions thrown by handlers are swallowed here.
    ''' </summary>
    Private Sub MyManager_Working(sFileName As String, ByRef bCancel As Boolean, intPercent As Integer) Handles MyManager.Working
        Try
            RaiseEvent AnalyzingFile(bCancel, intPercent)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Arguments are swapped into the order of this class's event; the cancel flag still travels
    ''' ByRef back to the mapper.
    ''' </summary>
    Private Sub MyManager_HL7MessageDetected(nIndex As Integer, ByRef bCancel As Boolean) Handles MyManager.HL7MessageDetected
        Try
            RaiseEvent HL7MessageDetected(bCancel, nIndex)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the two forwarders above, this one has no Try, so an exception thrown by a handler
    ''' goes back to the mapper's raise.
    ''' </summary>
    Private Sub MyManager_AnalysisCompleted(eCompletionType As EHFA_ErrorType) Handles MyManager.AnalysisCompleted
        RaiseEvent AnalysisCompleted(eCompletionType)
    End Sub

#End Region


End Class
