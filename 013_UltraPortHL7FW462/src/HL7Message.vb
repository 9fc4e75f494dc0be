' Models one HL7 message as HL7Segment objects kept in a SortedList keyed by 1-based position,
' along with the delimiters, routing details and acknowledgement state that go with it. Text comes
' in through Value or LoadHL7MessageString, which trim the input to the MSH segment, split it on
' SegmentDelimiter and build segments. Text goes out through Value, which joins the segments
' again, or through SaveToFile. AddEmptySegment and the insert methods keep MSH first and unique
' and keep the keys contiguous from 1, and Value, SegmentCount and the insert methods read
' segments back by key in that layout. Failures are recorded in LastException instead of being
' thrown, and some calls, such as the MSH_ setters, swallow them without reporting.
Imports System.IO
Imports System.Text

Public Class HL7Message
    ''' <summary>
    ''' SendToPortNumber, SendToIPAddress, ReceivedOnPortNumber and the SourceFile values are reset
    ''' by Clear, which LoadHL7MessageString calls first, so set them after loading text, not
    ''' before.
    ''' </summary>
    Public Property SendToPortNumber As Integer = 0
    Public Property SendToIPAddress As String = ""
    ''' <summary>
    ''' Clear does not touch this flag, so it keeps its value across reloads.
    ''' </summary>
    Public Property MessageWasDelivered As Boolean = False
    Public Property AcknowledgementWasReceived As Boolean = False
    ''' <summary>
    ''' Only code in the same assembly can set the acknowledgement text and type; Clear resets the
    ''' text and AcknowledgementWasReceived but leaves AcknowledgementReceivedType as it was.
    ''' </summary>
    Private _AcknowledgementReceivedString As String = ""
    Public Property AcknowledgementReceivedString As String
        Get
            Return _AcknowledgementReceivedString
        End Get
        Friend Set(value As String)
            _AcknowledgementReceivedString = value
        End Set
    End Property

    Private _AcknowledgementReceivedType As String = ""
    Public Property AcknowledgementReceivedType As String
        Get
            Return _AcknowledgementReceivedType
        End Get
        Friend Set(value As String)
            _AcknowledgementReceivedType = value
        End Set
    End Property

    Public Property ReceivedOnPortNumber As Integer = 0
    Public Property SourceFileName As String = ""
    Public Property SourceFileIndex As Integer = 0
    ''' <summary>
    ''' The field is never reassigned, so LastException always returns the same object and callers
    ''' read its state after each call.
    ''' </summary>
    Private _LastException As New HL7Exception
    Public ReadOnly Property LastException As HL7Exception
        Get
            Return _LastException
        End Get
    End Property
#Region "DEBUG MOD 5/28/2020"
    ''' <summary>
    ''' Matches, the insert methods, AddEmptySegment, GetParentSegment and GetChildSegments call
    ''' this first, so afterwards LastException describes only that call; other methods add to
    ''' whatever is already there.
    ''' </summary>
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    ''' <summary>
    ''' Any exception raised while recording is swallowed, so reporting an error from inside a Catch
    ''' block cannot raise a second one.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 000000)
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

    ''' <summary>
    ''' Error number recorded when SaveToFile or the file writer fails with an exception.
    ''' </summary>
    Friend Property localFileAccessErrorNumber As Integer = 300891
#End Region


    ''' <summary>
    ''' The engine does the whole test on this message; an exception from it is recorded and
    ''' reported as no match, so check LastException to tell a failed evaluation from a real
    ''' mismatch.
    ''' </summary>
    Public Function Matches(oMatchingEngine As HL7MatchingEngine) As Boolean
        Try
            Me.ClearErrors()
            Return oMatchingEngine.EvaluateHL7Message(Me)
        Catch ex As Exception
            SetException(ex.Message, "Matches()", 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Appends by default, so repeated calls collect several messages in one file; pass False to
    ''' overwrite instead.
    ''' </summary>
    Public Function SaveToFile(strFileName As String, Optional blnIncludeBOMEOM As Boolean = False, Optional blnAppendToFile As Boolean = True) As Boolean
        Try
            ' Me("") is the default SegmentCount property with an empty name, meaning the total
            ' segment count, so an empty message is refused before any file is opened.
            If Me("") = 0 Then
                SetException("The HL7 Message contains no data.", "SaveToDisk()", 655873)
                Return False
            End If
            Dim strBuffer As String = ""
            ' With framing the buffer is BOM, then Value, then EOM; Value already puts
            ' SegmentDelimiter after every segment, so appended messages need no extra separator.
            If blnIncludeBOMEOM Then
                strBuffer = Me.BOM & Me.Value & Me.EOM
            Else
                strBuffer = Me.Value
            End If

            Return Local_WriteAnyStringToFile(strFileName, strBuffer, blnAppendToFile)

        Catch ex As Exception
            SetException(ex.Message, "SaveToDisk()", localFileAccessErrorNumber)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Append opens or creates the file and writes at its end, Create truncates an existing file;
    ''' FileShare.Read lets other readers open the file during the write. Returns True on success,
    ''' or False after recording the error.
    ''' </summary>
    Friend Function Local_WriteAnyStringToFile(strFileName As String, strBuffer As String, Optional blnAppendToFile As Boolean = False) As Boolean
        Dim oFileStream As FileStream = Nothing
        Dim oBinaryWriter As BinaryWriter = Nothing
        Try
            If blnAppendToFile Then
                oFileStream = New FileStream(strFileName, FileMode.Append, FileAccess.Write, FileShare.Read)
                oBinaryWriter = New BinaryWriter(oFileStream)
            Else
                oFileStream = New FileStream(strFileName, FileMode.Create, FileAccess.Write, FileShare.Read)
                oBinaryWriter = New BinaryWriter(oFileStream)
            End If

            ' The bytes come from Encoding.Default, so the file's encoding follows the platform
            ' default instead of being fixed here; writing a byte array through BinaryWriter adds
            ' no length prefix.
            oBinaryWriter.Write(Encoding.Default.GetBytes(strBuffer))

            ' Closing the writer flushes it and also closes the underlying stream, so the second
            ' Close has nothing left to do.
            oBinaryWriter.Close()
            oFileStream.Close()
            oBinaryWriter = Nothing
            oFileStream = Nothing
            Return True
        Catch ex As Exception
            SetException(ex.Message, "SaveToDisk()", localFileAccessErrorNumber)
            ' After a failure each opened handle is closed in its own Try, so a failing Close
            ' cannot stop the other handle from being closed or replace the error already
            ' recorded.
            If Not IsNothing(oBinaryWriter) Then
                Try
                    oBinaryWriter.Close()
                Catch ex2 As Exception

                End Try
            End If
            If Not IsNothing(oFileStream) Then
                Try
                    oFileStream.Close()
                Catch ex2 As Exception

                End Try
            End If


            oBinaryWriter = Nothing
            oFileStream = Nothing
            Return False
        End Try
    End Function
    Friend Property InternalMessageHandle As String

    ''' <summary>
    ''' The constructor overwrites these defaults with the controller's values; SegmentDelimiter
    ''' drives both Value and LoadHL7MessageString.
    ''' </summary>
    Public Property BOM As String = ""
    Public Property EOM As String = ""
    Public Property SegmentDelimiter As String = ""
    Public Property FieldDelimiter As String = ""
    Public Property ComponentDelimiter As String = ""
    Public Property SubComponentDelimiter As String = ""
    Public Property EscapeDelimiter As String = ""
    Public Property RepeatDelimiter As String = ""

    Private _ParentController As UltraPortHL7Controller
    Public ReadOnly Property ParentHL7Controller As UltraPortHL7Controller
        Get
            Return Me._ParentController
        End Get
    End Property

    ''' <summary>
    ''' The new segment goes in after the segment one position earlier, so all renumbering happens
    ''' in InserSegmentAfter; InternalMessageHandle is compared to confirm that the reference
    ''' segment belongs to this message.
    ''' </summary>
    Public Function InserSegmentBefore(ReferenceSegment As HL7Segment, strSegmentValue As String) As HL7Segment
        Try
            Me.ClearErrors()
            If ReferenceSegment.ParentMessage.InternalMessageHandle <> InternalMessageHandle Then
                SetException("ReferenceSegment Parameter must be an HL7Segment Object withing the same parent message", "InsertSegmentBefore()", 1215001)
                Return Nothing
            End If
            ' An MSH reference is refused so that MSH stays at position 1 with nothing in front of
            ' it.
            If ReferenceSegment.SegmentName = "MSH" Then
                SetException("The MSH Segment MUST be the first HL7 segment And there can be only ONE", "InsertSegmentBefore()", 653439)
                Return Nothing
            End If
            ' Example: to insert before the segment at key 4, the segment at key 3 is fetched and
            ' the new one is inserted after it, landing at 4. A missing key makes Item throw, and
            ' the Catch below records it.
            Dim nReferenceIndex As Integer = ReferenceSegment.Index - 1
            Dim oSegPrev As HL7Segment = Me._Segments.Item(nReferenceIndex)
            Return InserSegmentAfter(oSegPrev, strSegmentValue)

        Catch ex As Exception
            SetException(ex.Message, " ThenInsertSegmentBefore()", 301237)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a segment from strSegmentValue, places it directly after ReferenceSegment and moves
    ''' every later segment up by one; returns the new segment, or Nothing with LastException set.
    ''' </summary>
    Public Function InserSegmentAfter(ReferenceSegment As HL7Segment, strSegmentValue As String) As HL7Segment
        Try
            Me.ClearErrors()
            If ReferenceSegment.ParentMessage.InternalMessageHandle <> InternalMessageHandle Then
                SetException("ReferenceSegment Parameter must be an HL7Segment Object withing the same parent message", "InsertSegmentAfter()", 1215001)
                Return Nothing
            End If
            Dim nReferenceIndex As Integer = ReferenceSegment.Index
            Dim nNewIndex As Integer = nReferenceIndex + 1
            ' The new segment is parsed first; if it fails, its error is copied into this
            ' message's LastException and nothing is inserted.
            Dim oNewSegment As New HL7Segment(Me, strSegmentValue)
            If oNewSegment.LastException.IsException Then
                LastException.SetException(oNewSegment.LastException)
                Return Nothing
            End If
            ' A new MSH is refused because MSH may exist only once, at position 1.
            If oNewSegment.SegmentName = "MSH" Then
                SetException("The MSH Segment MUST be the first HL7 segment And there can be only ONE", "InsertSegmentAfter()", 653437)
                Return Nothing
            End If
            oNewSegment.Index = nNewIndex
            'fix Index numbers of all segments after the current index
            Dim i As Integer = 0
            ' The list is rebuilt in a temporary SortedList: segments up to the reference keep key
            ' i, later ones move up by one, and the new segment fills the gap. Example: MSH(1),
            ' PID(2), OBR(3), inserting after PID gives new(3) and OBR(4), so the keys run 1 to 4
            ' again. This depends on the existing keys being exactly 1 to Count.
            Dim tmpList As New SortedList(Of Integer, HL7Segment)
            tmpList.Add(oNewSegment.Index, oNewSegment)
            Dim nSegCount As Integer = _Segments.Count
            For i = 1 To nSegCount
                ' _Segments(i) looks up by key, not by position, so a gap in the keys throws here
                ' and is recorded by the Catch.
                Dim oSeg As HL7Segment = _Segments(i)
                If i <= nReferenceIndex Then
                    oSeg.Index = i
                Else
                    ' Later segments are shifted from their own stored Index, which must match
                    ' their key for the new keys to stay unique; a duplicate key makes tmpList.Add
                    ' throw.
                    oSeg.Index += 1
                End If
                tmpList.Add(oSeg.Index, oSeg)
            Next
            ' _Segments is emptied and refilled rather than replaced, so a list reference taken
            ' earlier from AllSegments sees the new order.
            _Segments.Clear()
            nSegCount = tmpList.Count
            For i = 1 To nSegCount
                ' tmpList(i) is also a key lookup; after the shift the keys are contiguous, so
                ' every i from 1 to Count exists.
                Dim oSeg As HL7Segment = tmpList(i)
                _Segments.Add(oSeg.Index, oSeg)
            Next
            tmpList.Clear()
            Return oNewSegment

        Catch ex As Exception
            SetException(ex.Message, "InsertSegmentAfter", 301227)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Each MSH_ property maps to one MSH field, using component 1 unless noted. Getters return an
    ''' empty string when there are no segments or the field cannot be read. Setters first create an
    ''' MSH segment if the message is empty, then pad to the field number and write the value, and
    ''' any error is ignored.
    ''' </summary>
    Public Property MSH_HL7Version As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(12).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            ' If the message has segments but none named MSH, GetSegment returns Nothing, the Try
            ' below fails and the value is dropped; only GetSegment's not-found error is left in
            ' LastException.
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(12)
                oSeg(12).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_ApplicationAcknowledgementType As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(16).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(16)
                oSeg(16).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_AcceptAcknowledgementType As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(15).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(15)
                oSeg(15).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_TestProdFlag As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(11).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(11)
                oSeg(11).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_MessageControlID As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(10).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(10)
                oSeg(10).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Shares field 9 with MSH_MessageType: the event is component 2 and the type is component 1,
    ''' so setting both fills the field as type and event, e.g. ADT^A01 when ComponentDelimiter is
    ''' ^.
    ''' </summary>
    Public Property MSH_MessageEvent As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(9).ComponentValue(2)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(9)
                oSeg(9).ComponentValue(2) = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property MSH_MessageType As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(9).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(9)
                oSeg(9).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_MessageDate As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(7).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(7)
                oSeg(7).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_Security As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(8).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(8)
                oSeg(8).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_ReceivingFacility As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(6).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(6)
                oSeg(6).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_ReceivingApplication As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(5).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(5)
                oSeg(5).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property MSH_SendingFacility As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(4).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(4)
                oSeg(4).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property MSH_SendingApplication As String
        Get
            If Me._Segments.Count = 0 Then Return ""
            Dim oSeg As HL7Segment = GetSegment("MSH")
            Try
                Return oSeg(3).ComponentValue(1)
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Dim oSeg As HL7Segment = Nothing
            If Me._Segments.Count = 0 Then
                oSeg = AddEmptySegment("MSH")
            Else
                oSeg = GetSegment("MSH")
            End If
            Try
                oSeg.PadFieldsTo(3)
                oSeg(3).ComponentValue(1) = value
            Catch ex As Exception

            End Try
        End Set
    End Property
    ''' <summary>
    ''' Appends a segment built from strSegmentValue at key Count+1. The first segment of an empty
    ''' message must be MSH and any later MSH is refused, which keeps MSH at key 1 and unique. The
    ''' MSH_ setters call this with "MSH" to start an empty message.
    ''' </summary>
    Public Function AddEmptySegment(strSegmentValue As String) As HL7Segment
        Try
            Me.ClearErrors()
            Dim oNewSegment As New HL7Segment(Me, strSegmentValue)
            If oNewSegment.LastException.IsException Then
                LastException.SetException(oNewSegment.LastException)
                Return Nothing
            End If
            If Me._Segments.Count > 0 Then
                If oNewSegment.SegmentName = "MSH" Then
                    SetException("The MSH Segment MUST be the first HL7 segment And there can be only ONE", "AddEmptySegment()", 653434)
                    Return Nothing
                End If
            Else
                If oNewSegment.SegmentName <> "MSH" Then
                    SetException("The MSH Segment MUST be the first HL7 segment In every message", "AddEmptySegment()", 653436)
                    Return Nothing
                End If
            End If
            Dim nNewIndex As Integer = _Segments.Count + 1
            oNewSegment.Index = nNewIndex
            Me._Segments.Add(nNewIndex, oNewSegment)
            Return oNewSegment

        Catch ex As Exception
            SetException(ex.Message, "AddEmptySegment()", 44455)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only code in the same assembly can create a message. A fresh GUID string becomes
    ''' InternalMessageHandle, which the segment methods compare to reject segments from other
    ''' messages. The delimiter strings are read from the controller once here, so later changes on
    ''' the controller do not reach messages that already exist.
    ''' </summary>
    Friend Sub New(oParentController As UltraPortHL7Controller)
        InternalMessageHandle = System.Guid.NewGuid.ToString
        _ParentController = oParentController
        With oParentController
            MyUtilities = .Utilities

            Me.BOM = .BOM
            Me.EOM = .EOM
            Me.SegmentDelimiter = .SegmentDelimiter
            Me.FieldDelimiter = .FieldDelimiter
            Me.ComponentDelimiter = .ComponentDelimiter
            Me.SubComponentDelimiter = .SubComponentDelimiter
            Me.EscapeDelimiter = .EscapeDelimiter
            Me.RepeatDelimiter = .RepeatDelimiter
        End With
    End Sub
    ''' <summary>
    ''' Appends each segment's Value followed by SegmentDelimiter in key order 1 to Count, so a
    ''' non-empty result ends with a delimiter; e.g. with CR, segments MSH|a and PID|b give "MSH|a"
    ''' CR "PID|b" CR. BOM and EOM are not added here.
    ''' </summary>
    Public Property Value As String
        Get
            If Me("") = 0 Then Return ""
            Dim sb As New StringBuilder
            For i As Integer = 0 To Me._Segments.Count - 1
                Dim strSegment As String = Me._Segments(i + 1).Value & Me.SegmentDelimiter
                sb.Append(strSegment)
            Next
            Return sb.ToString
        End Get
        Set(HL7TextString As String)
            ' Assigning an empty string clears the message; any other text is parsed, and a parse
            ' failure leaves no segments and the error in LastException.
            If Len(HL7TextString) = 0 Then
                Clear()
            Else
                LoadHL7MessageString(HL7TextString)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Reads RandomData from the parent controller; any exception while reading it yields Nothing.
    ''' </summary>
    Public ReadOnly Property RandomData As RandomDataClass
        Get
            Try
                Return Me._ParentController.RandomData
            Catch ex As Exception
                Return Nothing
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Holds the text last passed to LoadHL7MessageString, before trimming or normalising; Clear
    ''' empties it.
    ''' </summary>
    Private _RawLoadedHL7MessageString As String = ""
    Public ReadOnly Property RawLoadedHL7String As String
        Get
            Return _RawLoadedHL7MessageString
        End Get
    End Property

    Friend MyUtilities As UltraPortHL7Controller.HL7Utilities
    ''' <summary>
    ''' Parses strHL7Message into segments. It clears the message, keeps the raw text, drops
    ''' anything before the first MSH and cuts at the last EOM. It then folds CRLF into the
    ''' configured delimiter, splits on SegmentDelimiter and keeps only pieces with a valid
    ''' three-character name. Empty input returns True and leaves an empty message.
    ''' </summary>
    Public Function LoadHL7MessageString(strHL7Message As String) As Boolean
        ' Clear runs before anything else, so every failure path below leaves no segments.
        Clear()
        Try
            _RawLoadedHL7MessageString = strHL7Message
            If Len(strHL7Message) = 0 Then Return True
            ' InStr is 1-based and returns 0 when the text is not found; Mid from n then drops any
            ' leading characters, e.g. "xxMSH|..." gives n = 3 and a buffer that starts at MSH.
            Dim n As Integer = InStr(strHL7Message, "MSH")
            Dim strWorkingBuffer As String = ""
            If n = 0 Then
                SetException("Invalid HL7 Message. There Is no MSH segment", "LoadHL7MessageString()", 544336)
                Clear()
                Return False
            End If
            strWorkingBuffer = Mid(strHL7Message, n)
            ' Everything from the last occurrence of EOM onward is discarded; if EOM is not found
            ' the buffer is kept whole.
            n = InStrRev(strWorkingBuffer, EOM)
            If n > 0 Then
                strWorkingBuffer = Left(strWorkingBuffer, n - 1)
            End If
            ' Buffers shorter than 8 characters are rejected; this path does not call Clear again,
            ' so RawLoadedHL7String still holds the input even though there are no segments.
            If Len(strWorkingBuffer) < 8 Then
                SetException("Invalid HL7 Message. Insufficient HL7 data To form message Structure", "LoadHL7MessageString()", 544337)
                Return False
            End If
            ' When the segment delimiter is a lone CR or LF, CRLF pairs are folded into it so text
            ' with Windows line endings splits cleanly; e.g. "MSH|a" CRLF "PID|b" becomes "MSH|a"
            ' CR "PID|b" for a CR delimiter.
            If Me.SegmentDelimiter = vbCr Then
                n = InStr(strWorkingBuffer, vbCrLf)
                If n > 0 Then
                    strWorkingBuffer = Replace(strWorkingBuffer, vbCrLf, vbCr)
                End If
            ElseIf Me.SegmentDelimiter = vbLf Then
                n = InStr(strWorkingBuffer, vbCrLf)
                If n > 0 Then
                    strWorkingBuffer = Replace(strWorkingBuffer, vbCrLf, vbLf)
                End If
            End If
            Dim arrSegments() As String = Split(strWorkingBuffer, Me.SegmentDelimiter)
            For n = 0 To UBound(arrSegments)
                ' Pieces shorter than three characters are skipped, which drops the empty piece
                ' after a trailing delimiter and any blank lines.
                If Len(arrSegments(n)) < 3 Then
                    'Do Nothing. Invalid Segment
                Else
                    ' Names are checked in upper case; the trimming above means the first piece
                    ' starts with MSH, so this check only rejects a later piece named MSH in any
                    ' case.
                    Dim SegName As String = Mid(arrSegments(n), 1, 3).ToUpper
                    Dim SegNameChar As String = Mid(SegName, 1, 1)
                    Dim blnValidSegment As Boolean = True
                    If SegName = "MSH" Then
                        If _Segments.Count > 0 Then
                            SetException("Invalid HL7 Message. There can only be one MSH segment And it must be In the first position", "LoadHL7MessageString()", 544337)
                            Clear()
                            Return False
                        End If
                    End If


                    ' A name must start with a letter and be alphanumeric throughout, as
                    ' MyUtilities judges; pieces that fail are skipped without failing the load.
                    If MyUtilities.IsAlpha(SegNameChar) = False Then
                        blnValidSegment = False
                    End If
                    If MyUtilities.IsAlphaNumeric(SegName) = False Then
                        blnValidSegment = False
                    End If
                    If blnValidSegment Then
                        ' Loaded segments get keys 1, 2, 3 and so on in text order, which is the
                        ' contiguous layout the insert methods and Value depend on.
                        Dim oSeg As New HL7Segment(Me, arrSegments(n))
                        oSeg.Index = _Segments.Count + 1
                        _Segments.Add(oSeg.Index, oSeg)
                    End If
                End If
            Next


            Return True
        Catch ex As Exception
            SetException(ex.Message, "LoadHL7MessageString()", 887641)
        End Try
        ' Reached only after an exception; the partly built message is cleared.
        Clear()
        Return False

    End Function
    ''' <summary>
    ''' Free-form values for the caller; Clear leaves them unchanged.
    ''' </summary>
    Public Property Tag As String = ""
    Public Property IntegerTag As Integer = 0
    ''' <summary>
    ''' Resets the content, raw text, acknowledgement text and flag, and the routing and source
    ''' details. It does not reset the delimiters, Tag values, MessageWasDelivered,
    ''' AcknowledgementReceivedType or LastException. The old list is emptied and then replaced, so
    ''' a reference taken earlier from AllSegments stays empty and no longer follows the message.
    ''' </summary>
    Public Function Clear() As Boolean
        _RawLoadedHL7MessageString = ""
        Me.AcknowledgementReceivedString = ""
        Me.AcknowledgementWasReceived = False
        SendToIPAddress = ""
        SendToPortNumber = 0
        ReceivedOnPortNumber = 0
        SourceFileIndex = 0
        SourceFileName = ""
        _Segments.Clear()
        _Segments = New SortedList(Of Integer, HL7Segment)
        Return True
    End Function
    ''' <summary>
    ''' As the default property, msg("") returns the total segment count and a name returns how many
    ''' segments have that name. The argument is upper-cased but stored names are compared as they
    ''' are, so msg("pid") counts segments named PID.
    ''' </summary>
    Default Public ReadOnly Property SegmentCount(strSegmentName As String) As Integer
        Get
            If Len(strSegmentName) = 0 Then
                Return _Segments.Count
            End If
            Dim n As Integer = 0
            For i = 1 To _Segments.Count
                If _Segments(i).SegmentName = strSegmentName.ToUpper Then
                    n += 1
                End If
            Next
            Return n
        End Get
    End Property
    ''' <summary>
    ''' Returns the live internal list, not a copy; adding or removing entries through it skips the
    ''' MSH and key-numbering rules that the other methods keep.
    ''' </summary>
    Public ReadOnly Property AllSegments As SortedList(Of Integer, HL7Segment)
        Get
            Return _Segments
        End Get
    End Property
    Private _Segments As New SortedList(Of Integer, HL7Segment)
    ''' <summary>
    ''' Returns segments whose name matches strSegmentName ignoring case, in message order; no match
    ''' gives an empty list, and an exception also gives an empty list, never Nothing. GetSegments
    ''' below behaves the same.
    ''' </summary>
    Public Function GetAllSegments(strSegmentName As String) As List(Of HL7Segment)
        Try
            Dim tmpList As New List(Of HL7Segment)
            For n = 1 To _Segments.Count
                Dim oSegment As HL7Segment = GetSegment(n)
                If Not IsNothing(oSegment) Then
                    If oSegment.SegmentName.ToUpper = strSegmentName.ToUpper Then
                        tmpList.Add(oSegment)
                    End If
                End If
            Next
            Return tmpList
        Catch ex As Exception
            SetException(ex.Message, "GetSegments()", 101332)
            Return New List(Of HL7Segment)
        End Try
    End Function
    Public Function GetSegments(strSegmentName As String) As List(Of HL7Segment)
        Try
            Dim tmpList As New List(Of HL7Segment)
            For n = 1 To _Segments.Count
                Dim oSegment As HL7Segment = GetSegment(n)
                If Not IsNothing(oSegment) Then
                    If oSegment.SegmentName.ToUpper = strSegmentName.ToUpper Then
                        tmpList.Add(oSegment)
                    End If
                End If
            Next
            Return tmpList
        Catch ex As Exception
            SetException(ex.Message, "GetSegments()", 101332)
            Return New List(Of HL7Segment)
        End Try
    End Function
    ''' <summary>
    ''' Returns False when GetParentSegment finds nothing, and LastException then keeps the
    ''' not-found error.
    ''' </summary>
    Public Function HasParentSegment(oChildSegment As HL7Segment, strParentSegmentName As String) As Boolean
        Dim oSeg As HL7Segment = GetParentSegment(oChildSegment, strParentSegmentName)
        If IsNothing(oSeg) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Walks backwards from the segment just before oChildSegment and returns the nearest earlier
    ''' segment with the given name, ignoring case. Example: in MSH(1), PID(2), OBR(3), OBX(4), the
    ''' PID parent of OBX is found at 2 after OBR is passed over. A request with MSH as the parent
    ''' name is refused.
    ''' </summary>
    Public Function GetParentSegment(oChildSegment As HL7Segment, strParentSegmentName As String) As HL7Segment
        Try
            Me.ClearErrors()
            If oChildSegment._ParentMessage.InternalMessageHandle <> InternalMessageHandle Then
                SetException("oChildSegment is not a member of this HL7Message.", "GetParentSegments()", 700126)
                Return Nothing
            End If
            If strParentSegmentName.ToUpper = "MSH" Then
                SetException("The MSH segment cannot have a parent segment.", "GetParentSegment()", 209442)
                Return Nothing
            End If
            Dim nStartIndex As Integer = oChildSegment.Index - 1
            With _Segments
                For n = nStartIndex To 1 Step -1
                    Dim oSegment As HL7Segment = GetSegment(n)
                    If Not IsNothing(oSegment) Then
                        If oSegment.SegmentName.ToUpper = strParentSegmentName.ToUpper Then
                            Return oSegment
                        End If
                    End If
                Next
            End With
            ' The loop ended without a match, e.g. when the child is at key 1 and the loop never
            ' runs.
            SetException("No parent segment named [" + strParentSegmentName.ToUpper + "] found.", "GetParentSegment()", 4221004)
            Return Nothing
        Catch ex As Exception
            SetException(ex.Message, "GetChildSegments()", 100421)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Errors inside GetChildSegments produce an empty list, so they also report False here.
    ''' </summary>
    Public Function HasChildSegments(oParentSegment As HL7Segment, strChildSegmentName As String) As Boolean
        Return GetChildSegments(oParentSegment, strChildSegmentName).Count > 0
    End Function
    ''' <summary>
    ''' Collects segments named strChildSegmentName that follow oParentSegment, stopping at the next
    ''' segment with the parent's name. Example: MSH(1), PID(2), OBR(3), OBX(4), OBX(5), OBR(6),
    ''' OBX(7): the OBX children of OBR at 3 are 4 and 5, and 7 belongs to the next OBR. Segments
    ''' with other names are passed over and do not end the scan.
    ''' </summary>
    Public Function GetChildSegments(oParentSegment As HL7Segment, strChildSegmentName As String) As List(Of HL7Segment)
        Try
            Dim tmpList As New List(Of HL7Segment)
            Me.ClearErrors()
            If oParentSegment._ParentMessage.InternalMessageHandle <> InternalMessageHandle Then
                SetException("oParentSegment is not a member of this HL7Message.", "GetChildSegments()", 700126)
                Return tmpList
            End If
            Dim nStartIndex As Integer = oParentSegment.Index + 1
            Dim strParentSegmentName As String = oParentSegment.SegmentName.ToUpper
            With _Segments
                For n = nStartIndex To .Count
                    Dim oSegment As HL7Segment = GetSegment(n)
                    If Not IsNothing(oSegment) Then
                        If oSegment.SegmentName.ToUpper = strParentSegmentName Then
                            Return tmpList
                        End If
                        If oSegment.SegmentName.ToUpper = strChildSegmentName.ToUpper Then
                            tmpList.Add(oSegment)
                        End If
                    End If
                Next
            End With
            Return tmpList
        Catch ex As Exception
            SetException(ex.Message, "GetChildSegments()", 100421)
            Return New List(Of HL7Segment)
        End Try
    End Function
    ''' <summary>
    ''' Looks up a segment by its 1-based key; a missing key records an error and returns Nothing,
    ''' and earlier errors are not cleared first.
    ''' </summary>
    Public Function GetSegment(Index As Integer) As HL7Segment
        With _Segments
            If Not .ContainsKey(Index) Then
                SetException("Segment #" + Index.ToString + " Not found!", "GetSegmentByIndex()", 489765)
                Return Nothing
            Else
                Return .Item(Index)
            End If
        End With
    End Function
    ''' <summary>
    ''' Walks segments in key order and returns the SegmentInstance-th one named strSegmentName,
    ''' counting from 1; e.g. with two OBX segments, instance 2 returns the later one. Stored names
    ''' are compared with the upper-cased argument. An instance of 0 or less, or higher than the
    ''' number of matches, records an error and returns Nothing.
    ''' </summary>
    Public Function GetSegment(strSegmentName As String, Optional SegmentInstance As Integer = 1) As HL7Segment
        With _Segments
            Dim intSegCount As Integer = .Count - 1
            Dim nCounts As Integer = 0
            For i As Integer = 0 To intSegCount
                Dim oSeg As HL7Segment = .Values(i)
                If oSeg.SegmentName = strSegmentName.ToUpper Then
                    nCounts += 1
                    If nCounts = SegmentInstance Then
                        Return oSeg
                    End If
                End If
            Next
            SetException("There Is no instance#" + SegmentInstance.ToString + " Of segment [" + strSegmentName.ToUpper + "] In the HL7 message", "GetSegmentByName()", 487696)
            Return Nothing
        End With
    End Function

    ''' <summary>
    ''' Joins the four encoding characters in the same order SetEncodingCharacters reads them, so
    ''' the two round-trip; FieldDelimiter is not included.
    ''' </summary>
    Public Function GetEncodingCharacters() As String
        Return ComponentDelimiter & RepeatDelimiter & EscapeDelimiter & SubComponentDelimiter
    End Function
    ''' <summary>
    ''' Assigns the four characters to the component, repeat, escape and subcomponent delimiters in
    ''' that order, leaving the field and segment delimiters as they are; any length other than 4 is
    ''' rejected with nothing changed.
    ''' </summary>
    Public Function SetEncodingCharacters(strEncodingCharacters) As Boolean
        Try
            If Len(strEncodingCharacters) <> 4 Then
                SetException("Invalid encoding characters value. Must be 4 characters", "SetEncodingCharacters()", 765231)
                Return False
            End If
            Me.ComponentDelimiter = Mid(strEncodingCharacters, 1, 1)
            Me.RepeatDelimiter = Mid(strEncodingCharacters, 2, 1)
            Me.EscapeDelimiter = Mid(strEncodingCharacters, 3, 1)
            Me.SubComponentDelimiter = Mid(strEncodingCharacters, 4, 1)
            Return True
            '        0      ^       a Component Separator; see HL7 Chapter 2E

            '          1      ~       a Field-Repetition Separator; see Chapter 2E

            '          2      \       a Delimiter for formatted data

            '3      &       a Subcomponent Separator

        Catch ex As Exception
            SetException(ex.Message, "SetEncodingCharacters()", 765483)
            Return False
        End Try
    End Function


End Class
