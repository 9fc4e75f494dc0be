Option Explicit On
Imports System.IO
''' <summary>
''' Reads a file in blocks to find message markers, and pulls out single messages by offset. It
''' holds one FileStream, opened with FileShare.None, so other openers are locked out of the file
''' until Clear runs. Failures are reported through LastException and enError, not thrown.
''' </summary>
Friend Class clsTextFileHandler
    Private _LastException As New HL7Exception
    Public ReadOnly Property LastException As HL7Exception
        Get
            ' Every read of this property resets enError to NoError, including the reads inside
            ' ClearErrors and SetException. An error type therefore only survives when it is
            ' assigned after SetException.
            enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError
            Return _LastException
        End Get
    End Property
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any failure from the exception holder is swallowed, so reporting an error never throws out
    ''' of a catch block.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
        End Try
    End Sub
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Public Property enError As HL7FileAnalyzer.EHFA_ErrorType = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError
    Public Property MyFileName As String
    Public Property MyFileSize As Long
    Private MyFs As FileStream = Nothing
    Public Property MyMaxLoad As Integer
    'ZERO = READ ALL MESAGES
    Public Event Working(ByRef blnCancel As Boolean)
    ''' <summary>
    ''' intIndex is the 1-based count of markers found so far. Setting blnCancel aborts the whole
    ''' scan.
    ''' </summary>
    Public Event MarkerDetected(intIndex As Integer, ByRef blnCancel As Boolean)
    Public Property IsOpen As Boolean
    '
    Private MyHL7Controller As UltraPortHL7Controller

    '
    '============================================
    '       PUBLIC  METHODS
    '============================================
    '
    Public Function GetMsgString(oMet As clsMapMetric) As String
        ' Reads the ItemSize bytes that start at StartingPosition and decodes them with the system
        ' default code page. An empty string comes back both on failure and for a zero-length
        ' item, so check enError to tell them apart.
        Try
            ClearErrors()
            'Set our rread position relative to the beginning of the file
            If SetFilePosition(oMet.StartingPosition) = False Then Return ""
            '
            'Read our buffer size, return a string
            Dim temp As Byte() = New Byte(oMet.ItemSize - 1) {}
            '
            'Read the next length bytes into the array
            Dim intRead As Integer = ReadFull(temp, temp.Length)
            Return System.Text.Encoding.Default.GetString(temp, 0, intRead)
        Catch ex As Exception
            SetException(ex.Message, "GetMsgString()", 443311)
            enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError
            Return ""
        End Try
    End Function
    '
    Public Function FindMarkers(sMarker As String) As List(Of clsMapMetric)
        ' Scans the whole file in 512 KB blocks and returns one metric per marker, in file order.
        ' An empty list can mean the file did not open, the scan was cancelled, no marker was
        ' found, or an exception occurred; enError tells which.
        Try
            '
            ClearErrors()
            '
            Dim intCount As Integer = 0
            '
            Dim lngBlockSize As Long = 1024 * 512 '512k bytes
            Dim sThisBuffer As String
            '
            'Define our working index
            Dim intThisIndex As Integer = 0
            '
            Dim oMetricArray As New List(Of clsMapMetric)
            '
            If IsOpen = False Then
                If OpenTheFile() = False Then
                    Return oMetricArray
                End If
            End If
            '
            'Reset our file position to the beginning
            If SetFilePosition(0) = False Then
                Return oMetricArray
            End If
            '
            'Initialize our work items
            Dim lngThisPosition As Long = 0
            Dim blnCancel As Boolean = False
            '
            Do
                intCount = intCount + 1
                ' Working fires once every 50 blocks, about every 25 MB at 512 KB per block, so
                ' the caller can cancel a long scan.
                If intCount >= 50 Then
                    '     
                    'You have an option to cancel
                    RaiseEvent Working(blnCancel)
                    If blnCancel Then
                        SetException("Cancelled", "FindMarkers()", 88767)
                        enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_AnalysisCancelled
                        Return New List(Of clsMapMetric)
                    End If
                    '
                    intCount = 0
                    '
                End If
                'Keep track of where we are

                lngThisPosition = MyFilePosition
                '
                'Read in the next buffer
                sThisBuffer = ReadBlock(lngBlockSize)

                'Find out if the marker occurs in this buffer
                intThisIndex = sThisBuffer.IndexOf(sMarker, 0)
                '
                'Did we find one?  If not, is there any more to search?
                If (intThisIndex < 0) Then
                    ' When this block holds no marker but bytes remain, the next read starts the
                    ' marker's length back from the block end. A marker split across the boundary
                    ' is then read whole.
                    If BytesRemaining = 0 Then
                        '
                        'We're out of bytes, so we are done
                        Exit Do
                    Else
                        'Can't find marker in this buffer, but
                        'there are more bytes in file...
                        'Set the file position back a few bytes in case the 
                        'marker spans two buffers...
                        SetFilePosition(lngThisPosition + (sThisBuffer.Length - Len(sMarker)))
                    End If
                Else
                    '
                    Dim intLastIndex As Integer = intThisIndex
                    ' Absolute offset just past the last marker found in this block. The next
                    ' block is read from here, so a marker cut off at the block end is found again
                    ' in full.
                    Dim lngLastPosition As Long = 0
                    Do Until intThisIndex < 0
                        '
                        'We found one
                        Dim oMetricItem As New clsMapMetric
                        '
                        'Raise an event to the caller
                        Dim blnEventCancel As Boolean = False
                        ' Raised before the metric is recorded; cancelling here discards every
                        ' marker found so far.
                        RaiseEvent MarkerDetected(oMetricArray.Count + 1, blnEventCancel)
                        If blnEventCancel Then
                            oMetricArray.Clear()
                            SetException("Cancelled", "FindMarkers()", 88767)
                            enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_AnalysisCancelled
                            Return New List(Of clsMapMetric)
                        End If
                        '
                        oMetricItem.StartingPosition = lngThisPosition + intThisIndex
                        '
                        'Set the previous message's ending position
                        If oMetricArray.Count > 0 Then
                            ' A message starting at 0 followed by one at 1200 ends at 1199, so a
                            ' start and its end are both inclusive offsets.
                            oMetricArray(oMetricArray.Count - 1).EndingPosition = oMetricItem.StartingPosition - 1
                        End If
                        '
                        oMetricArray.Add(oMetricItem)
                        '
                        'Save last position
                        lngLastPosition = oMetricItem.StartingPosition + Len(sMarker)
                        '
                        'Look for the next marker - allow for MSH| with following | and start of next message
                        intLastIndex = intThisIndex
                        ' Searching from 3 characters past the previous hit steps over that hit,
                        ' so the same marker is not counted twice.
                        intThisIndex = sThisBuffer.IndexOf(sMarker, intLastIndex + 3)
                    Loop
                    'Reset pointer
                    If lngLastPosition < MyFileSize Then SetFilePosition(lngLastPosition)
                    ' Nothing left after repositioning means the last block ran to end of file.
                    If BytesRemaining = 0 Then Exit Do
                End If
            Loop
            ' A file with no marker is reported as FileHasNoMessages, not as a system error.
            If oMetricArray.Count = 0 Then
                If enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError Then Return oMetricArray
                SetException("File contains no HL7 messages.", "FindMarkers()", 9001231)
                enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_FileHasNoMessages
                Return oMetricArray
            End If
            '
            'Terminate the last message
            If oMetricArray.Count = 1 Then
                ' The last message runs to MyFileSize, the length captured when the file was
                ' opened.
                oMetricArray(0).EndingPosition = MyFileSize
            Else
                '
                'Set the beginning position of each message to terminate all of the earlier messages
                For i As Integer = 1 To oMetricArray.Count - 1
                    ' Recomputes every end from the following start, the same rule applied during
                    ' the scan.
                    oMetricArray(i - 1).EndingPosition = oMetricArray(i).StartingPosition - 1
                Next
                '
                'Terminate the last message
                oMetricArray(oMetricArray.Count - 1).EndingPosition = MyFileSize
                '
            End If
            '
            'Eliminate unused metrics
            If MyMaxLoad > 0 Then
                If oMetricArray.Count > MyMaxLoad Then
                    Dim intItemsToRemove As Integer = oMetricArray.Count - MyMaxLoad
                    oMetricArray.RemoveRange(MyMaxLoad, intItemsToRemove)
                End If
            End If
            '
            Return oMetricArray
            '
        Catch ex As Exception
            SetException(ex.Message, "FindMarkers()", 751234)
            enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError
            Return New List(Of clsMapMetric)
        End Try
    End Function
    ''' <summary>
    ''' Seeks to an absolute offset. An offset equal to MyFileSize is accepted as end of file. A
    ''' larger one is rejected as FileAccessError, and a negative one makes Seek throw, which is
    ''' reported as SystemError.
    ''' </summary>
    Public Function SetFilePosition(lngPosition As Long) As Boolean
        '
        Try
            ClearErrors()
            '
            If IsOpen = False Then
                SetException("File is not open!", "SetFilePosition()", 998514)
                enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoFileIsOpen
                Return False
            End If
            '
            If lngPosition > MyFileSize Then
                SetException("Invalid seek pointer!", "SetFilePosition()", 993144)
                enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_FileAccessError
                Return False
            End If
            '
            'Set the pointer
            MyFs.Seek(lngPosition, SeekOrigin.Begin)
            Return True
            '
        Catch ex As Exception
            SetException(ex.Message, "SetFilePosition()", 208471)
            enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError
            Return False
        End Try
        '
    End Function
    '
    Public ReadOnly Property MyFilePosition As Long
        Get
            Try
                ' Yields 0 instead of throwing when no stream exists.
                Return MyFs.Position
            Catch ex As Exception
                Return 0
            End Try
        End Get
        '
    End Property

    Public ReadOnly Property BytesRemaining As Long
        Get
            If IsOpen = False Then Return 0
            ' Uses the size captured at open, so bytes appended to the file later are never read.
            Return MyFileSize - MyFilePosition
        End Get
    End Property
    ''' <summary>
    ''' Calls Read until intLength bytes are in the buffer or the file ends, and returns the bytes read.
    ''' </summary>
    Private Function ReadFull(buffer As Byte(), intLength As Integer) As Integer
        Dim intRead As Integer = 0
        Dim intCount As Integer = 1
        Do While intRead < intLength AndAlso intCount > 0
            intCount = MyFs.Read(buffer, intRead, intLength - intRead)
            intRead += intCount
        Loop
        Return intRead
    End Function

    ''' <summary>
    ''' Reads up to lngBlockSize bytes from the current position and advances it. Returns an empty
    ''' string when the file is closed or at its end. A read failure also closes the file.
    ''' </summary>
    Public Function ReadBlock(lngBlockSize As Long) As String
        Try
            '
            ClearErrors()
            '
            If IsOpen = False Then Return ""
            '
            'Determine the size of the next buffer we can read
            Dim lngNextBuffSize As Long = BytesRemaining
            '
            If lngNextBuffSize = 0 Then Return ""
            If lngNextBuffSize > lngBlockSize Then lngNextBuffSize = lngBlockSize
            '
            'Read the block into the array
            Dim Temp As Byte() = New Byte(lngNextBuffSize - 1) {}
            '
            'Read the next length bytes into the array
            Dim intRead As Integer = ReadFull(Temp, lngNextBuffSize)
            '
            'Return the bytes read as a string value, one character per byte (ISO-8859-1), so an
            'index in it is a byte offset in the file; the marker searched for is ASCII
            Return System.Text.Encoding.GetEncoding(28591).GetString(Temp, 0, intRead)
            '
        Catch ex As Exception
            SetException(ex.Message, "ReadBlock()", 100765)
            Clear()
            enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError
            Return ""
        End Try
    End Function

    Public Sub New()
        '
        MyFileName = ""
        MyFileSize = 0
        ' Zero means FindMarkers keeps every message it finds.
        MyMaxLoad = 0
        IsOpen = False
    End Sub

    Public Function OpenTheFile() As Boolean
        Try
            ' Closes any stream left from an earlier open before MyFileName is opened.
            Clear()
            ClearErrors()
            IsOpen = False
            'Open for read
            Try
                ' Fails here and returns False when another process already has the file open.
                MyFs = New FileStream(MyFileName,
                                  FileMode.Open, FileAccess.Read, FileShare.None)
            Catch ex As Exception
                Clear()
                SetException("File Access Error", "OpenHL7File()", 33212)
                enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_FileAccessError
                Return False
            End Try
            '
            IsOpen = True
            ' MyFileSize is fixed at this point and bounds every later seek and read.
            MyFileSize = MyFs.Length
            Return True
            '
        Catch ex As Exception
            SetException(ex.Message, "OpenHL7File()", 1004324)
            Clear()
            enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_SystemError
            Return False
        End Try
    End Function
    '
    Public Function Clear() As Boolean
        '
        Try
            '
            IsOpen = False
            MyFileSize = 0
            '
            If IsNothing(MyFs) = False Then
                ' Each step has its own Try, so a failing Close still lets Dispose run and the
                ' field be released.
                Try
                    MyFs.Close()
                Catch ex As Exception
                End Try
                '
                Try
                    MyFs.Dispose()
                Catch ex As Exception
                End Try
                '
                Try
                    MyFs = Nothing
                Catch ex As Exception
                End Try
            End If
            '

            Return True
        Catch ex As Exception
            MyFs = Nothing
            Return False
        End Try
    End Function
End Class
