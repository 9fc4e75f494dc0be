''' <summary>
''' Algorithm for this class
'''    Open Connection to the file
'''    Verify that the length of the file is at least 20.  If not, get the hell out
'''    read a block (generally a big chunk) of data
'''    look for the MSH header 
'''    record the MSH header and file position
'''    keep reading blocls until the position of the next BOM can not be located
'''    when the next BOM is found, record the end of the message from the last MSH marker to the location of the BOM header
'''    return from the function the count of the number of messages found
''' </summary>
''' <remarks></remarks>
Partial Friend Class clsHL7Mapper

    ''' <summary>
    ''' The delimiters are copied once here, so later changes on the controller do not reach this
    ''' mapper. SOM takes the controller's segment delimiter.
    ''' </summary>
    Public Sub New(oController As UltraPortHL7Controller)
        MyHL7Controller = oController
        With MyHL7Controller
            Me.BOM = .BOM
            Me.EOM = .EOM
            Me.SOM = .SegmentDelimiter
        End With
    End Sub
    ''' <summary>
    ''' gets a specific HL7 message based on the file index
    ''' </summary>
    ''' <param name="index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHL7MessageString(index As Integer) As String
        Try

            ' The index is 1-based, so the metric at index - 1 is read.
            Dim nIndex As Integer = index - 1
            Dim objmetric As clsMapMetric

            With MyMetrics
                If index < 1 Or index > .Count Then
                    SetException("Message Index " & index.ToString & " not found", "GetHL7MessageString()", 632462)
                    Return ""
                End If
                objmetric = .Item(nIndex)
            End With

            If IsNothing(myFileHandler) Then
                SetException("No file is open", "GetHL7MessageString()", 632462)
                Return ""
            End If
            With myFileHandler
                If Not .IsOpen Then
                    SetException("No file is open", "GetHL7MessageString()", 632462)
                    Return ""
                End If
                ' A metric must span at least one character. One still holding the default -1/-1
                ' positions is rejected here.
                If objmetric.EndingPosition <= objmetric.StartingPosition Then
                    SetException("Invalid file map metric for Index#" & index.ToString, "GetHL7MessageString()", 32235)
                    Return ""
                End If
                Dim str As String = .GetMsgString(objmetric)
                If Len(str) = 0 Then
                    SetException("Error retriving HL7 message for Index#" & index.ToString, "GetHL7MessageString()", 235672)
                    Return str
                End If

                'to remove the end of message and start of message marks
                str = Replace(Replace(str, EOM, ""), BOM, "")
                ' Segment separators are normalised to SOM. With vbCr, each CRLF pair collapses to
                ' CR. With vbCrLf, bare CRs are widened only when no CRLF is present at all, so
                ' text that already holds any CRLF is left as it is.
                If SOM = vbCr Then
                    If InStr(str, vbCrLf) > 0 Then str = Replace(str, vbCrLf, vbCr)
                ElseIf SOM = vbCrLf Then
                    If InStr(str, vbCrLf) = 0 Then
                        If InStr(str, vbCr) > 0 Then str = Replace(str, vbCr, SOM)
                    End If
                End If
                ' The message always ends with one SOM. For example, "MSH|..." & vbCr & "PID|..."
                ' with SOM = vbCr becomes "MSH|..." & vbCr & "PID|..." & vbCr.
                If Right(str, Len(SOM)) <> SOM Then str = str & SOM
                Return str
            End With
        Catch ex As Exception
            SetException(ex.Message, "GetHL7MessageString()", 632462)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Finds HL7 messages withing a file
    ''' </summary>
    ''' <returns>returns the total number of messages found</returns>
    ''' <remarks>
    ''' assumes that myFileName has been set and is a valid HL7 message file 
    ''' if the file can not be opened, takes the error code of the file handler;
    ''' if file is to small to contain a valid message, will set error code EHFA_ErrorType.EHFA_FileHasNoMessages;
    ''' if file has no MSH header in the first block, returns -1;
    ''' if the MSH marker is invalid, will set error code EHFA_ErrorType.EHFA_MessageNotFound;
    ''' </remarks>
    Public Function AnalyzeHL7File() As Integer
        ' The handler is created once and reused on later calls, so its events stay hooked.
        If IsNothing(myFileHandler) Then
            myFileHandler = New clsTextFileHandler
        End If
        Try
            ' State is reset before opening, so a failed analysis leaves no metrics from an
            ' earlier file.
            ClearErrors()
            myFileHandler.MyFileName = MyFileName
            MyBuffer = ""
            MSHMarker = ""
            MyMetrics.Clear()

            With myFileHandler
                If Not .OpenTheFile Then
                    enError = .enError
                    SetException(.LastException.ExceptionMessage, .LastException.ExceptionMethod, .LastException.ExceptionNumber)
                    Return 0
                End If
                ' Files shorter than 20 bytes are rejected as holding no messages.
                If .MyFileSize < 20 Then
                    .Clear()
                    SetException("Invalid HL7 Message File", "AnalyzeHL7File()", 64555)
                    Me.enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_FileHasNoMessages
                    Return 0
                End If
                ' Only the first 4096 characters are searched for the header. A return of -1 (no
                ' MSH) is kept apart from 0, which means an error.
                Dim str As String = .ReadBlock(4096)
                Dim I As Integer = InStr(str, "MSH")
                If I = 0 Then
                    .Clear()
                    Return -1
                End If
                ' The marker is "MSH", then the field separator, four encoding characters and the
                ' separator again. For "MSH|^~\&|", characters 4 and 9 are both "|".
                MSHMarker = Mid$(str, I, 9)
                Dim chr1 As String = Mid$(MSHMarker, 4, 1)
                Dim chr2 As String = Right(MSHMarker, 1)
                If chr1 <> chr2 Then
                    SetException("Invalid HL7 Message File. Invalid MSH Marker [" & MSHMarker & "]", "AnalyzeHL7File()", 64552)
                    enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_MessageNotFound
                    .Clear()
                    Return 0
                End If

                ' MaxLoad must be handed over before FindMarkers runs.
                .MyMaxLoad = Me.MaxLoad

                ' FindMarkers replaces the whole metrics list rather than filling it.
                MyMetrics = .FindMarkers(MSHMarker)
                Me.enError = .enError
                ' AnalysisCompleted is raised before the exception check, so listeners hear of it
                ' even when the handler failed. Any metrics found are still counted.
                RaiseEvent AnalysisCompleted(enError)
                If .LastException.IsException Then
                    SetException(.LastException.ExceptionMessage, .LastException.ExceptionMethod, .LastException.ExceptionNumber)
                    Return MyMetrics.Count
                End If
            End With
            Return MyMetrics.Count


        Catch ex As Exception
            SetException(ex.Message, "AnalyzeHL7File()", 400124)
            myFileHandler.Clear()
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Clears all the buffers and resets all the parameters
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        Try
            With Me
                ' MaxLoad drops to 0 here and is passed to the handler on the next analysis.
                .MaxLoad = 0
                .MyMetrics.Clear()
                If Not IsNothing(myFileHandler) Then
                    myFileHandler.Clear()
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

#Region "Threaded Events"
    Public Event Working(sFileName As String, ByRef bCancel As Boolean, intPercent As Integer)
    Public Event HL7MessageDetected(nIndex As Integer, ByRef bCancel As Boolean)
    Public Event AnalysisCompleted(eCompletionType As HL7FileAnalyzer.EHFA_ErrorType)

    Private Sub myFileHandler_Working(ByRef blnCancel As Boolean) Handles myFileHandler.Working
        Try
            ' The listener's cancel is copied back only when it is True, so it never clears a
            ' cancel the handler already set.
            Dim bCancel As Boolean = False
            With myFileHandler
                Dim nPercent As Integer = MakePercent(CInt(.MyFilePosition), CInt(.MyFileSize))
                RaiseEvent Working(Me.MyFileName, bCancel, nPercent)
                If bCancel Then blnCancel = True
            End With
        Catch ex As Exception

        End Try
    End Sub
    Private Function MakePercent(nFunc1 As Integer, nFunc2 As Integer) As Integer
        Try
            ' For example, position 2048 of size 8192 gives 25. A zero size yields NaN or
            ' Infinity, which fails the Integer conversion, so 0 is returned.
            Return CType((nFunc1 / nFunc2) * 100, Integer)
        Catch
            Return 0
        End Try
    End Function
    Private Sub myFileHandler_MarkerDetected(intIndex As Integer, ByRef blnCancel As Boolean) Handles myFileHandler.MarkerDetected
        Try
            ' The ByRef flag is passed straight through, so a listener's cancel reaches the file
            ' handler.
            RaiseEvent HL7MessageDetected(intIndex, blnCancel)
        Catch

        End Try
    End Sub
#End Region
End Class
''' <summary>
''' contains the starting and ending position of an HL7 message
''' </summary>
Friend Class clsMapMetric
    ''' <summary>
    ''' -1 marks a position that has not been set.
    ''' </summary>
    Public Property StartingPosition As Long = -1

    Public Property EndingPosition As Long = -1
    Public ReadOnly Property ItemSize As Long
        Get
            ' For example, start 100 and end 350 give a size of 250.
            Return EndingPosition - StartingPosition
        End Get
    End Property
End Class
