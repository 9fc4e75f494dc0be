' Holds one HL7 message taken in by a listener, together with the acknowledgement built for it,
' and moves that state in and out of delimited text. PopulateAcknowledgment reads the message's
' MSH segment into the HL7MSH_* properties and derives the ACKMSH_* and ACKMSA_* properties from
' them. BuildThisAcknowledgement then turns those properties into framed MSH and MSA segments held
' in ThisAcknowledgement. BuildThisCallBack and LoadObjectFromCallBack write and read the whole
' state as a packet framed by control characters, split into sections by CallBackSD and into
' fields by CallBackFD. BuildThisCallBackReply and LoadObjectFromCallBackReply carry only the stop
' flag, the send flag and the acknowledgement text. The methods catch their own exceptions and
' report failure by returning False or an empty string, most of them also recording the message
' for IsError and LastError.
Option Strict Off
Option Explicit On
''' <summary>
''' Option Strict Off allows the implicit conversions this class relies on, such as testing the
''' Integer UseMSH10InAck directly in an If, and passing the one-character string "0" where PadLeft
''' expects a Char.
''' </summary>
Friend Class ListenerMessage
    '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
    '  - ControlID generator
    '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
    Private Function MakeControlID() As String
        ' Builds a control ID from the current local time as 14 digits, year down to seconds,
        ' followed by the sequence number padded with leading zeros to five digits. For example,
        ' sequence 42 gives the timestamp plus 00042, 19 characters in all. PadLeft never
        ' truncates, so a sequence of six or more digits makes the ID longer. Two calls within the
        ' same second differ only through the sequence number.
        Return Now.ToString("yyyyMMddHHmmss") & SequenceNumber.ToString.PadLeft(5, "0")
    End Function

    ''' <summary>
    ''' Takes the next value from MSH10SequenceNumber. If that call throws, a fixed constant is
    ''' returned instead, so MakeControlID still produces an ID.
    ''' </summary>
    Private Function SequenceNumber() As Long
        Try
            Return MSH10SequenceNumber.NextValue
        Catch ex As Exception
            Return (98765)
        End Try
    End Function

    '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
    '  - Error trapping
    '+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+-+
    Private blnConstructionError As Boolean = False
    Private strConstructionError As String = ""
    ''' <summary>
    ''' Records the outcome of the last operation. A non-empty message sets blnIsError through CBool
    ''' of its length, where any nonzero length is True, and an empty message clears it, which is
    ''' how ClearErrors works. A Nothing argument throws on Length, and the catch then leaves both
    ''' fields as they were.
    ''' </summary>
    Private Sub SetError(ByVal strErrorMessage As String)
        Try
            blnIsError = CBool(strErrorMessage.Length)
            strLastError = strErrorMessage
        Catch ex As Exception
            'just absorb it
        End Try
    End Sub
    Public Sub ClearErrors()
        SetError("")
    End Sub
    ''' <summary>
    ''' Tracks errors raised while populating the acknowledgement separately from the general error
    ''' state, using the same length-to-Boolean rule as SetError. Every call also sets
    ''' blnSendThisAck to False, including a call that clears the error with an empty string.
    ''' </summary>
    Friend Sub SetConstructionError(ByVal strErrorMessage As String)
        Try
            blnConstructionError = CBool(strErrorMessage.Length)
            strConstructionError = strErrorMessage
            blnSendThisAck = False
        Catch ex As Exception
            'just absorb it
        End Try
    End Sub

    Private blnThreadToggle As Boolean = False
    Friend Property ThreadToggle() As Boolean
        Get
            Return blnThreadToggle
        End Get
        Set(ByVal Value As Boolean)
            blnThreadToggle = Value
        End Set
    End Property

#Region "Listener response"
    Private blnIsError As Boolean = False
    Private strLastError As String = ""

    Private blnSendThisAck As Boolean = False
    ''' <summary>
    ''' Framing for callback packets, assigned in the constructor: CallBackBOM and CallBackEOM wrap
    ''' a packet, CallBackSD separates its sections, and CallBackFD separates the fields within a
    ''' section. The Load methods assume the message and field values contain neither separator
    ''' character, since any occurrence would shift every later section or field.
    ''' </summary>
    Private CallBackEOM As String = ""
    Private CallBackBOM As String = ""
    Private CallBackSD As String = ""
    Private CallBackFD As String = ""

    ''' <summary>
    ''' When True, PopulateAcknowledgment copies the incoming message event into the ACK.
    ''' BuildThisAcknowledgement then writes MSH-9 as, for example, ACK^R01 instead of plain ACK.
    ''' </summary>
    Private _UseMsgEventInACK As Boolean = False
    Friend Property UseMsgEventInACK() As Boolean
        Get
            Return _UseMsgEventInACK
        End Get
        Set(ByVal value As Boolean)
            _UseMsgEventInACK = value
        End Set
    End Property

    ''' <summary>
    ''' Declared Integer but initialised from False, so it starts at 0. PopulateAcknowledgment tests
    ''' it directly in an If: any nonzero value reuses the incoming MSH-10 control ID, and zero
    ''' generates a new one with MakeControlID.
    ''' </summary>
    Private _UseMSH10InAck As Integer = False
    Friend Property UseMSH10InAck() As Integer
        Get
            Return _UseMSH10InAck
        End Get
        Set(ByVal value As Integer)
            _UseMSH10InAck = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the five delimiters in the order field, component, repeat, escape, subcomponent,
    ''' which is the order they appear at the start of an MSH segment, for example |^~\&amp;. The
    ''' setter requires exactly five characters and throws otherwise. LoadObjectFromCallBack relies
    ''' on this getter and setter pair to carry the delimiters through a callback packet.
    ''' </summary>
    Friend Property ParsingCharacters() As String
        Get
            Return FieldDelimiter & ComponentDelimiter & RepeatDelimiter & EscapeDelimiter & SubComponentDelimiter
        End Get
        Set(ByVal Value As String)
            If Value.Length <> 5 Then Throw New Exception("Invalid Parsing Characters")
            FieldDelimiter = Left(Value, 1)
            SubComponentDelimiter = Right(Value, 1)
            ComponentDelimiter = Mid(Value, 2, 1)
            RepeatDelimiter = Mid(Value, 3, 1)
            EscapeDelimiter = Mid(Value, 4, 1)
        End Set
    End Property

    ''' <summary>
    ''' Parses a reply packet made by BuildThisCallBackReply. The leading CallBackBOM is skipped by
    ''' its length without being checked, and every CallBackEOM occurrence is removed before the
    ''' text is split on CallBackFD. At least three fields are needed; the trailing separator the
    ''' builder writes adds a fourth, empty one. For example, a reply carrying True, False and an
    ''' ack string splits into True, False, the ack and an empty string. Failures show only in the
    ''' return value, because SetError is not called.
    ''' </summary>
    Public Function LoadObjectFromCallBackReply(ByVal strCallBackReply As String) As Boolean
        Dim aCallBack() As String
        Try
            aCallBack = Replace(Mid(strCallBackReply, CallBackBOM.Length + 1), CallBackEOM, "").Split(CChar(CallBackFD))
            If aCallBack.GetUpperBound(0) < 2 Then
                Return False
            End If
            ' ThisCallBackReply is stored before the flags are converted. If CBool then throws on
            ' text other than True or False, the new packet is kept while the flags and the
            ' acknowledgement keep their earlier values.
            ThisCallBackReply = strCallBackReply
            StopListenerFlag = CBool(aCallBack(0))
            SendThisAcknowledgement = CBool(aCallBack(1))
            ThisAcknowledgement = aCallBack(2)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Restores the full object state from a packet made by BuildThisCallBack. Once the framing is
    ''' stripped, splitting on CallBackSD gives, in order, the message, the acknowledgement, the
    ''' listener settings, the incoming MSH fields, the ACK MSH fields and the MSA fields, plus an
    ''' empty trailing part from the builder's last separator. Each section is checked for a minimum
    ''' field count before use. A short section stops the load with Invalid Callback Packet, and
    ''' sections applied before it keep their new values.
    ''' </summary>
    Public Function LoadObjectFromCallBack(ByVal strCallBack As String) As Boolean
        Dim aCallBack() As String
        Dim strWork As String
        Dim aParms() As String
        Dim intUBound As Integer

        Try
            strWork = Replace(Mid(strCallBack, CallBackBOM.Length + 1), CallBackEOM, "")

            ClearErrors()
            aCallBack = strWork.Split(CChar(CallBackSD))
            If aCallBack.GetUpperBound(0) < 5 Then
                SetError("Invalid Callback Packet")
                Return False
            End If

            ThisCallBack = strCallBack
            ' Assigning through ThisHL7Message also refreshes the byte array returned by
            ' ThisHL7MessageArray.
            ThisHL7Message = aCallBack(0)
            ThisAcknowledgement = aCallBack(1)

            aParms = aCallBack(2).Split(CChar(CallBackFD))
            If aParms.GetUpperBound(0) < 6 Then
                SetError("Invalid Callback Packet")
                Return False
            End If

            ' The settings section holds the profile ID, the HL7 framing strings, the segment
            ' delimiter, the five parsing characters and two flags written as True or False. A
            ' parsing-character string that is not exactly five characters long, or flag text that
            ' CBool cannot read, throws and is recorded by the catch below.
            ListenerProfileID = aParms(0)
            BOM = aParms(1)
            EOM = aParms(2)
            SegmentDelimiter = aParms(3)
            ParsingCharacters = aParms(4)
            SendThisAcknowledgement = CBool(aParms(5))
            StopListenerFlag = CBool(aParms(6))

            aParms = aCallBack(3).Split(CChar(CallBackFD))
            If aParms.GetUpperBound(0) < 12 Then
                SetError("Invalid Callback Packet")
                Return False
            End If

            ' Thirteen MSH fields are required. MSH-15 to MSH-18 are read only when present, so a
            ' shorter section leaves those four properties with their previous values.
            ' BuildThisCallBack always writes all seventeen fields plus a trailing empty one.
            intUBound = aParms.GetUpperBound(0)

            HL7MSH_SendingApplication = aParms(0)
            HL7MSH_SendingFacility = aParms(1)
            HL7MSH_ReceivingApplication = aParms(2)
            HL7MSH_ReceivingFacility = aParms(3)
            HL7MSH_MessageDate = aParms(4)
            HL7MSH_Security = aParms(5)
            HL7MSH_MessageType = aParms(6)
            HL7MSH_MessageEvent = aParms(7)
            HL7MSH_ControlID = aParms(8)
            HL7MSH_ProcessingID = aParms(9)
            HL7MSH_HL7Version = aParms(10)
            HL7MSH_SequenceNumber = aParms(11)
            HL7MSH_ContinuationPointer = aParms(12)
            If intUBound > 12 Then HL7MSH_Field15 = aParms(13)
            If intUBound > 13 Then HL7MSH_Field16 = aParms(14)
            If intUBound > 14 Then HL7MSH_Field17 = aParms(15)
            If intUBound > 15 Then HL7MSH_Field18 = aParms(16)

            aParms = aCallBack(4).Split(CChar(CallBackFD))
            If aParms.GetUpperBound(0) < 10 Then
                SetError("Invalid Callback Packet")
                Return False
            End If

            ' Eleven ACK MSH fields are required, read in the same order that BuildThisCallBack
            ' writes them.
            ACKMSH_SendingApplication = aParms(0)
            ACKMSH_SendingFacility = aParms(1)
            ACKMSH_ReceivingApplication = aParms(2)
            ACKMSH_ReceivingFacility = aParms(3)
            ACKMSH_DateTime = aParms(4)
            ACKMSH_Security = aParms(5)
            ACKMSH_MessageType = aParms(6)
            ACKMSH_MessageEvent = aParms(7)
            ACKMSH_ControlID = aParms(8)
            ACKMSH_ProcessingID = aParms(9)
            ACKMSH_HL7Version = aParms(10)

            aParms = aCallBack(5).Split(CChar(CallBackFD))
            If aParms.GetUpperBound(0) < 2 Then
                SetError("Invalid Callback Packet")
                Return False
            End If

            ' The MSA section holds the acknowledgement code, the control ID it answers and the
            ' error text.
            ACKMSA_AcknowledgementCode = aParms(0)
            ACKMSA_ControlID = aParms(1)
            ACKMSA_ErrorMessage = aParms(2)
            Return True

        Catch ex As Exception
            ' Any exception, for example from CBool or the ParsingCharacters setter, is recorded
            ' as the last error. Properties set before the exception keep their new values.
            SetError(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Serializes the current state into ThisCallBack in the layout LoadObjectFromCallBack expects.
    ''' Every field is followed by CallBackFD, including the last field of each section, and every
    ''' section is followed by CallBackSD, including the last section. CallBackBOM comes first and
    ''' CallBackEOM last. ThisCallBack is emptied first, so a failure leaves it empty rather than
    ''' holding an older packet.
    ''' </summary>
    Public Function BuildThisCallBack() As Boolean
        ThisCallBack = ""
        Try
            Dim strSection As String = ""
            Dim strWork As String = ""

            ' The message and acknowledgement texts are embedded whole, as single sections.
            strSection = CallBackBOM & ThisHL7Message & CallBackSD & ThisAcknowledgement & CallBackSD
            ' The flags are written through ToString as True or False, which CBool in
            ' LoadObjectFromCallBack reads back.
            strWork = ListenerProfileID & CallBackFD & BOM & CallBackFD & EOM & _
                CallBackFD & SegmentDelimiter & CallBackFD & ParsingCharacters & _
                CallBackFD & SendThisAcknowledgement.ToString & CallBackFD & StopListenerFlag.ToString & CallBackFD & CallBackSD
            strSection = strSection & strWork

            strWork = HL7MSH_SendingApplication & CallBackFD & HL7MSH_SendingFacility & _
                CallBackFD & HL7MSH_ReceivingApplication & CallBackFD & HL7MSH_ReceivingFacility & _
                CallBackFD & HL7MSH_MessageDate & CallBackFD & HL7MSH_Security & _
                CallBackFD & HL7MSH_MessageType & CallBackFD & HL7MSH_MessageEvent & _
                CallBackFD & HL7MSH_ControlID & CallBackFD & HL7MSH_ProcessingID & _
                CallBackFD & HL7MSH_HL7Version & CallBackFD & HL7MSH_SequenceNumber & CallBackFD & HL7MSH_ContinuationPointer & _
                CallBackFD & HL7MSH_Field15 & CallBackFD & HL7MSH_Field16 & CallBackFD & HL7MSH_Field17 & CallBackFD & HL7MSH_Field18 & CallBackFD & CallBackSD
            strSection = strSection & strWork

            strWork = ACKMSH_SendingApplication & CallBackFD & ACKMSH_SendingFacility & _
                CallBackFD & ACKMSH_ReceivingApplication & CallBackFD & ACKMSH_ReceivingFacility & _
                CallBackFD & ACKMSH_DateTime & CallBackFD & ACKMSH_Security & _
                CallBackFD & ACKMSH_MessageType & CallBackFD & ACKMSH_MessageEvent & _
                CallBackFD & ACKMSH_ControlID & CallBackFD & ACKMSH_ProcessingID & _
                CallBackFD & ACKMSH_HL7Version & CallBackFD
            ' When a country code or character set is set, three empty fields are inserted, which
            ' places the country code at field index 14 and the character set at index 15. With
            ' only a country code, it sits at index 14 and nothing follows it.
            If Len(ACKMSH_CharacterSet) > 0 Or Len(ACKMSH_CountryCode) > 0 Then
                strWork = strWork & CallBackFD & CallBackFD & CallBackFD
                If Len(ACKMSH_CharacterSet) > 0 Then
                    strWork = strWork & ACKMSH_CountryCode & CallBackFD & ACKMSH_CharacterSet & CallBackFD
                Else
                    strWork = strWork & ACKMSH_CountryCode & CallBackFD
                End If
            End If
            strWork = strWork & CallBackSD
            strSection = strSection & strWork

            ' The MSA section closes the packet and is followed by the final section separator and
            ' CallBackEOM.
            strWork = ACKMSA_AcknowledgementCode & CallBackFD & ACKMSA_ControlID & CallBackFD & ACKMSA_ErrorMessage & CallBackFD & CallBackSD & CallBackEOM
            strSection = strSection & strWork

            ThisCallBack = strSection

            Return True
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the short reply packet: CallBackBOM, then the stop flag, the send flag and the
    ''' acknowledgement text each followed by CallBackFD, then CallBackEOM. This order must match
    ''' the indexes LoadObjectFromCallBackReply reads, with the stop flag first.
    ''' </summary>
    Public Function BuildThisCallBackReply() As Boolean
        ThisCallBackReply = ""
        Try
            Dim strSection As String = ""

            ClearErrors()
            strSection = CallBackBOM & StopListenerFlag.ToString & CallBackFD & SendThisAcknowledgement.ToString & CallBackFD & ThisAcknowledgement & CallBackFD & CallBackEOM

            ThisCallBackReply = strSection


            Return True
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts one hexadecimal code to a single character. A 0x prefix is rewritten to the VB
    ''' &amp;H prefix, or &amp;H is added when there is none, so that CLng can parse it; Chr then
    ''' turns the number into a character. For example, 41 becomes &amp;H41, then 65, then A. Only a
    ''' lowercase 0x is recognised: 0X41 becomes &amp;H0X41, fails to parse and yields an empty
    ''' string. Empty input, unparsable text, and codes that Chr rejects all give an empty string.
    ''' </summary>
    Private Function FromHexStr(ByVal pv_sHexCHR As String) As String
        Try
            If pv_sHexCHR.Length = 0 Then Return ""
            Dim strWork As String
            Dim sTempResp As String

            If InStr(pv_sHexCHR, "0x") > 0 Then
                strWork = pv_sHexCHR.Replace("0x", "&H")
            Else
                strWork = "&H" & pv_sHexCHR
            End If
            sTempResp = Chr(CLng(strWork))
            FromHexStr = sTempResp

        Catch ex As Exception
            FromHexStr = ""
        End Try
    End Function
    ''' <summary>
    ''' Builds a string from a comma-separated list of hex codes by converting each trimmed entry
    ''' with FromHexStr and skipping empty entries. For example, both "0x41, 0x42" and "0x41,,0x42"
    ''' give AB. An entry that fails to convert contributes nothing and does not stop the loop.
    ''' </summary>
    Private Function StringFromHexString(ByVal strInput As String) As String
        Dim lngCount As Long
        Dim str2Chr() As String
        Dim strWork As String

        Try
            StringFromHexString = ""
            If strInput = "" Then Exit Function
            str2Chr = Split(strInput, ",")
            strWork = ""
            For lngCount = 0 To UBound(str2Chr)
                If str2Chr(lngCount).Length > 0 Then strWork = strWork & FromHexStr(str2Chr(lngCount).Trim)
            Next
            StringFromHexString = strWork
        Catch ex As Exception
            StringFromHexString = ""
        End Try
    End Function

    ''' <summary>
    ''' Set by PopulateAcknowledgment when the raw message contains TESTMESSAGEHANDLE. Only code in
    ''' the same assembly can change it.
    ''' </summary>
    Private _IsKeepAliveMessage As Boolean = False
    Public Property IsKeepAliveMessage() As Boolean
        Get
            Return _IsKeepAliveMessage
        End Get
        Friend Set(ByVal value As Boolean)
            _IsKeepAliveMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Public backing field of ListenerProfileID, so writing either one changes the same value.
    ''' That value travels as the first settings field of a callback packet.
    ''' </summary>
    Public sListenerUserID As String = ""
    Public Property ListenerProfileID() As String
        Get
            Return sListenerUserID
        End Get
        Set(ByVal value As String)
            sListenerUserID = value
        End Set
    End Property

    ''' <summary>
    ''' Carried in both directions, through callback packets and through replies, as True or False
    ''' text.
    ''' </summary>
    Friend blnStopListener As Boolean = False
    Public Property StopListenerFlag() As Boolean
        Get
            Return blnStopListener
        End Get
        Set(ByVal value As Boolean)
            blnStopListener = value
        End Set
    End Property

    ''' <summary>
    ''' Byte form of ThisHL7Message, refreshed only by the ThisHL7Message setter. It is Nothing
    ''' until that setter first runs, and code that writes sHL7MessageBody directly leaves it out of
    ''' step with the text.
    ''' </summary>
    Friend aHL7MessageBody As Byte()
    Public ReadOnly Property ThisHL7MessageArray() As Byte()
        Get
            Return aHL7MessageBody
        End Get
    End Property
    Friend sHL7MessageBody As String = ""
    Public Property ThisHL7Message() As String
        Get
            Return sHL7MessageBody
        End Get
        Set(ByVal value As String)
            ' Default is a shared member inherited from Encoding, so the bytes use the default
            ' encoding rather than ASCII. The array is computed before the string is stored, so if
            ' GetBytes throws on a Nothing value, neither field changes.
            aHL7MessageBody = System.Text.ASCIIEncoding.Default.GetBytes(value)
            sHL7MessageBody = value
        End Set
    End Property

    Friend strACKMessage As String = ""
    Public Property ThisAcknowledgement() As String
        Get
            Return strACKMessage
        End Get
        Set(ByVal value As String)
            strACKMessage = value
        End Set
    End Property


    ''' <summary>
    ''' Defaults to True. It is carried through callback packets and replies as the send flag.
    ''' </summary>
    Friend blnSendACK As Boolean = True
    Friend blnSendAlternate As Boolean = False
    Public Property SendThisAcknowledgement() As Boolean
        Get
            Return blnSendACK
        End Get
        Set(ByVal value As Boolean)
            blnSendACK = value
        End Set
    End Property

    ''' <summary>
    ''' Hold the last packets produced by BuildThisCallBack and BuildThisCallBackReply or taken in
    ''' by the Load methods. SaveThisCallBack and SaveThisCallBackReply write them to disk.
    ''' </summary>
    Public ThisCallBack As String = ""
    Public ThisCallBackReply As String = ""

    ''' <summary>
    ''' Default start-of-message framing, built from hex notation by FromHexStr when the object is
    ''' created. PopulateAcknowledgment removes its first occurrence from the message,
    ''' BuildThisAcknowledgement writes it first, and a callback packet can replace it.
    ''' </summary>
    Friend strBOM As String = FromHexStr("0x0B")
    Friend Property BOM() As String
        Get
            Return strBOM
        End Get
        Set(ByVal value As String)
            strBOM = value
        End Set
    End Property

    ''' <summary>
    ''' PopulateAcknowledgment overwrites this delimiter and the other four from the incoming MSH
    ''' header, and BuildThisAcknowledgement writes them back into the ACK header.
    ''' </summary>
    Friend strComponentDelimiter As String = "^"
    Friend Property ComponentDelimiter() As String
        Get
            Return strComponentDelimiter
        End Get
        Set(ByVal value As String)
            strComponentDelimiter = value
        End Set
    End Property

    ''' <summary>
    ''' Default end-of-message framing, two characters built by StringFromHexString.
    ''' PopulateAcknowledgment removes every occurrence of it from the message, and
    ''' BuildThisAcknowledgement appends it after the final segment delimiter.
    ''' </summary>
    Friend strEOM As String = StringFromHexString("0x1C,0x0D")
    Friend Property EOM() As String
        Get
            Return strEOM
        End Get
        Set(ByVal value As String)
            strEOM = value
        End Set
    End Property

    Friend strEscapeDelimiter As String = "\"
    Friend Property EscapeDelimiter() As String
        Get
            Return strEscapeDelimiter
        End Get
        Set(ByVal value As String)
            strEscapeDelimiter = value
        End Set
    End Property

    Friend strFieldDelimiter As String = "|"
    Friend Property FieldDelimiter() As String
        Get
            Return strFieldDelimiter
        End Get
        Set(ByVal value As String)
            strFieldDelimiter = value
        End Set
    End Property

    Friend strRepeatDelimiter As String = "~"
    Friend Property RepeatDelimiter() As String
        Get
            Return strRepeatDelimiter
        End Get
        Set(ByVal value As String)
            strRepeatDelimiter = value
        End Set
    End Property

    ''' <summary>
    ''' Default segment delimiter, stored in strSOM. PopulateAcknowledgment splits the message on
    ''' its first character only, through CChar, so a longer delimiter is matched there by that
    ''' single character.
    ''' </summary>
    Friend strSOM As String = FromHexStr("0x0D")
    Friend Property SegmentDelimiter() As String
        Get
            Return strSOM
        End Get
        Set(ByVal value As String)
            strSOM = value
        End Set
    End Property

    Friend strSubComponentDelimiter As String = "&"
    Friend Property SubComponentDelimiter() As String
        Get
            Return strSubComponentDelimiter
        End Get
        Set(ByVal value As String)
            strSubComponentDelimiter = value
        End Set
    End Property

    'Acknowledgement MSH attributes
    Friend sSendingApplication As String = ""
    ''' <summary>
    ''' The ACKMSH_* properties hold the header of the outgoing ACK. PopulateAcknowledgment fills
    ''' them from the incoming message with sender and receiver swapped, and
    ''' BuildThisAcknowledgement writes them in MSH field order.
    ''' </summary>
    Friend Property ACKMSH_SendingApplication() As String
        Get
            Return sSendingApplication
        End Get
        Set(ByVal value As String)
            sSendingApplication = value
        End Set
    End Property

    Friend sSendingFacility As String = ""
    Friend Property ACKMSH_SendingFacility() As String
        Get
            Return sSendingFacility
        End Get
        Set(ByVal value As String)
            sSendingFacility = value
        End Set
    End Property

    Friend sReceivingApplication As String = ""
    Friend Property ACKMSH_ReceivingApplication() As String
        Get
            Return sReceivingApplication
        End Get
        Set(ByVal value As String)
            sReceivingApplication = value
        End Set
    End Property


    Friend sReceivingFacility As String = ""
    Friend Property ACKMSH_ReceivingFacility() As String
        Get
            Return sReceivingFacility
        End Get
        Set(ByVal value As String)
            sReceivingFacility = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as the time the object was created, as 14 digits. PopulateAcknowledgment replaces it
    ''' with the time of population, and ClearAcknowledgement empties it.
    ''' </summary>
    Friend sMessageDate As String = Now.ToString("yyyyMMddHHmmss")
    Friend Property ACKMSH_DateTime() As String
        Get
            Return sMessageDate
        End Get
        Set(ByVal value As String)
            sMessageDate = value
        End Set
    End Property

    Friend sSecurityType As String = ""
    Friend Property ACKMSH_Security() As String
        Get
            Return sSecurityType
        End Get
        Set(ByVal value As String)
            sSecurityType = value
        End Set
    End Property

    Friend sMessageType As String = ""
    Friend Property ACKMSH_MessageType() As String
        Get
            Return sMessageType
        End Get
        Set(ByVal value As String)
            sMessageType = value
        End Set
    End Property


    ''' <summary>
    ''' Country code written as MSH-17 of the ACK and copied by PopulateAcknowledgment from MSH-17
    ''' of the incoming message. If either this value or ACKMSH_CharacterSet is non-empty,
    ''' BuildThisAcknowledgement pads the header out to MSH-17.
    ''' </summary>
    Private sAckCountryCode As String = ""
    Friend Property ACKMSH_CountryCode() As String
        Get
            Return sAckCountryCode
        End Get
        Set(ByVal value As String)
            sAckCountryCode = value
        End Set
    End Property

    ''' <summary>
    ''' Character set written as MSH-18 of the ACK and copied from MSH-18 of the incoming message.
    ''' It is emitted only after the country code, which is then written even when empty.
    ''' </summary>
    Private sAckCharacterSet As String = ""
    Friend Property ACKMSH_CharacterSet() As String
        Get
            Return sAckCharacterSet
        End Get
        Set(ByVal value As String)
            sAckCharacterSet = value
        End Set
    End Property

    ''' <summary>
    ''' Event suffix for MSH-9 of the ACK. When it is empty, BuildThisAcknowledgement writes the
    ''' message type alone, without a component delimiter.
    ''' </summary>
    Friend sMessageEvent As String = ""
    Friend Property ACKMSH_MessageEvent() As String
        Get
            Return sMessageEvent
        End Get
        Set(ByVal value As String)
            sMessageEvent = value
        End Set
    End Property

    ''' <summary>
    ''' MSH-10 of the ACK itself: either the incoming control ID or a new one from MakeControlID,
    ''' depending on UseMSH10InAck.
    ''' </summary>
    Friend sAckControlID As String = ""
    Friend Property ACKMSH_ControlID() As String
        Get
            Return sAckControlID
        End Get
        Set(ByVal value As String)
            sAckControlID = value
        End Set
    End Property

    Friend sProcessingID As String = ""
    Friend Property ACKMSH_ProcessingID() As String
        Get
            Return sProcessingID
        End Get
        Set(ByVal value As String)
            sProcessingID = value
        End Set
    End Property

    Friend sVersionID As String = ""
    Friend Property ACKMSH_HL7Version() As String
        Get
            Return sVersionID
        End Get
        Set(ByVal value As String)
            sVersionID = value
        End Set
    End Property

    'Acknowledgement MSA attributes
    Friend sAck As String = ""
    ''' <summary>
    ''' Acknowledgement code for MSA-1, defaulting to AA. ClearAcknowledgement sets it to an empty
    ''' string, and PopulateAcknowledgment then sets it from its HL7AckType argument.
    ''' </summary>
    Friend sMSAType As String = "AA"
    Public Property ACKMSA_AcknowledgementCode() As String
        Get
            Return sMSAType
        End Get
        Set(ByVal value As String)
            sMSAType = value
        End Set
    End Property


    ''' <summary>
    ''' MSA-2 of the ACK, which holds the incoming message's MSH-10 and so ties the acknowledgement
    ''' to the message it answers.
    ''' </summary>
    Friend sControlID As String = ""
    Friend Property ACKMSA_ControlID() As String
        Get
            Return sControlID
        End Get
        Set(ByVal value As String)
            sControlID = value
        End Set
    End Property

    ''' <summary>
    ''' MSA-3 text, taken from the HL7ErrorText argument of PopulateAcknowledgment.
    ''' </summary>
    Friend sErrorText As String = ""
    Friend Property ACKMSA_ErrorMessage() As String
        Get
            Return sErrorText
        End Get
        Set(ByVal value As String)
            sErrorText = value
        End Set
    End Property

#End Region

    '  ReadOnly Property to confirm if last operation was in error
    Public ReadOnly Property IsError() As Boolean
        Get
            ' Reflects the last SetError call. Operations that begin with ClearErrors reset it, so
            ' after such an operation it describes only that operation.
            Return blnIsError
        End Get
    End Property

    Public ReadOnly Property LastError() As String
        Get
            Return strLastError
        End Get
    End Property

    'MSH attributes
    Friend sHL7MessageMSH15 As String = ""
    ''' <summary>
    ''' The HL7MSH_* properties hold fields of the incoming message's MSH segment, filled from the
    ''' parsed header by PopulateAcknowledgment or from a packet by LoadObjectFromCallBack. MSH-15
    ''' to MSH-18 are kept as plain numbered fields.
    ''' </summary>
    Friend Property HL7MSH_Field15() As String
        Get
            Return sHL7MessageMSH15
        End Get
        Set(ByVal Value As String)
            sHL7MessageMSH15 = Value
        End Set
    End Property

    Friend sHL7MessageMSH16 As String = ""
    Friend Property HL7MSH_Field16() As String
        Get
            Return sHL7MessageMSH16
        End Get
        Set(ByVal Value As String)
            sHL7MessageMSH16 = Value
        End Set
    End Property

    ''' <summary>
    ''' MSH-13 of the incoming message, stored as text.
    ''' </summary>
    Private sHL7SequenceNumber As String = ""
    Friend Property HL7MSH_SequenceNumber() As String
        Get
            Return sHL7SequenceNumber
        End Get
        Set(ByVal Value As String)
            sHL7SequenceNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' MSH-14 of the incoming message.
    ''' </summary>
    Private sHL7ContinuationPointer As String = ""
    Friend Property HL7MSH_ContinuationPointer() As String
        Get
            Return sHL7ContinuationPointer
        End Get
        Set(ByVal Value As String)
            sHL7ContinuationPointer = Value
        End Set
    End Property

    Private sHL7MessageMSH17 As String = ""
    Friend Property HL7MSH_Field17() As String
        Get
            Return sHL7MessageMSH17
        End Get
        Set(ByVal Value As String)
            sHL7MessageMSH17 = Value
        End Set
    End Property

    Private sHL7MessageMSH18 As String = ""
    Friend Property HL7MSH_Field18() As String
        Get
            Return sHL7MessageMSH18
        End Get
        Set(ByVal Value As String)
            sHL7MessageMSH18 = Value
        End Set
    End Property

    ''' <summary>
    ''' MSH-10 of the incoming message. PopulateAcknowledgment copies it into MSA-2 of the ACK, and
    ''' also into the ACK's own MSH-10 when UseMSH10InAck is nonzero.
    ''' </summary>
    Friend sHL7MessageControlID As String = ""
    Friend Property HL7MSH_ControlID() As String
        Get
            Return sHL7MessageControlID
        End Get
        Set(ByVal Value As String)
            sHL7MessageControlID = Value
        End Set
    End Property

    ''' <summary>
    ''' MSH-7, kept as received text without parsing.
    ''' </summary>
    Friend sHL7MessageDate As String = ""
    Friend Property HL7MSH_MessageDate() As String
        Get
            Return sHL7MessageDate
        End Get
        Set(ByVal Value As String)
            sHL7MessageDate = Value
        End Set
    End Property

    Friend sHL7MessageSA As String = ""
    Friend Property HL7MSH_SendingApplication() As String
        Get
            Return sHL7MessageSA
        End Get
        Set(ByVal Value As String)
            sHL7MessageSA = Value
        End Set
    End Property

    Friend sHL7MessageSF As String = ""
    Friend Property HL7MSH_SendingFacility() As String
        Get
            Return sHL7MessageSF
        End Get
        Set(ByVal Value As String)
            sHL7MessageSF = Value
        End Set
    End Property

    Friend sHL7MessageRA As String = ""
    Friend Property HL7MSH_ReceivingApplication() As String
        Get
            Return sHL7MessageRA
        End Get
        Set(ByVal Value As String)
            sHL7MessageRA = Value
        End Set
    End Property

    Friend sHL7MessageRF As String = ""
    Friend Property HL7MSH_ReceivingFacility() As String
        Get
            Return sHL7MessageRF
        End Get
        Set(ByVal Value As String)
            sHL7MessageRF = Value
        End Set
    End Property

    Friend sHL7MessageSecurity As String = ""
    Friend Property HL7MSH_Security() As String
        Get
            Return sHL7MessageSecurity
        End Get
        Set(ByVal Value As String)
            sHL7MessageSecurity = Value
        End Set
    End Property

    Friend sHL7MessageProcessingID As String = ""
    Friend Property HL7MSH_ProcessingID() As String
        Get
            Return sHL7MessageProcessingID
        End Get
        Set(ByVal Value As String)
            sHL7MessageProcessingID = Value
        End Set
    End Property

    Friend sHL7MessageVersion As String = ""
    Friend Property HL7MSH_HL7Version() As String
        Get
            Return sHL7MessageVersion
        End Get
        Set(ByVal Value As String)
            sHL7MessageVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' First component of MSH-9, for example ORU from ORU^R01.
    ''' </summary>
    Friend sHL7MessageType As String = ""
    Friend Property HL7MSH_MessageType() As String
        Get
            Return sHL7MessageType
        End Get
        Set(ByVal Value As String)
            sHL7MessageType = Value
        End Set
    End Property

    ''' <summary>
    ''' Second component of MSH-9, or empty when MSH-9 has no component delimiter.
    ''' </summary>
    Friend sHL7MessageEvent As String = ""
    Friend Property HL7MSH_MessageEvent() As String
        Get
            Return sHL7MessageEvent
        End Get
        Set(ByVal Value As String)
            sHL7MessageEvent = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : SaveThisCallBackReply
    ' DateTime  : 10/28/2011 13:31
    ' Purpose   : Used with "ThisCallBackReply"
    '---------------------------------------------------------------------------------------
    '
    Friend Function SaveThisCallBackReply(ByVal strFileName As String) As Boolean
        ' Writes ThisCallBackReply to the file, replacing any existing file. Both the name and the
        ' content must be non-empty; otherwise the method returns False with an error and touches
        ' no file.
        Try
            ClearErrors()
            If strFileName.Length = 0 Then
                SetError("Invalid file name")
                Return False
            End If
            If ThisCallBackReply.Length = 0 Then
                SetError("ThisCallbackReply contains no data")
                Return False
            End If
            ' An existing file is deleted first. If IsFile still reports the path after the
            ' delete, the method throws, and the catch records the error.
            If IsFile(strFileName) Then
                System.IO.File.Delete(strFileName)
                If IsFile(strFileName) Then Throw New Exception("Error overwriting " & strFileName)
            End If
            Using fsOutFile As New System.IO.FileStream(strFileName, IO.FileMode.Create, IO.FileAccess.Write)
                Using bWriter As New System.IO.BinaryWriter(fsOutFile)
                    ' Writing a Char array through BinaryWriter adds no length prefix and encodes
                    ' the characters with the writer's default UTF-8 encoding. Control characters
                    ' in the packet are therefore stored as single bytes, and any character above
                    ' 127 takes several bytes.
                    bWriter.Write(ThisCallBackReply.ToCharArray)
                    bWriter.Close()
                End Using
                fsOutFile.Close()
            End Using
            Return True

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : SaveThisCallBack
    ' DateTime  : 10/28/2011 13:24
    ' Purpose   : Saves "ThisCallBack" to file
    '---------------------------------------------------------------------------------------
    '
    Friend Function SaveThisCallBack(ByVal strFileName As String) As Boolean
        ' Applies the same checks and the same replace-then-write steps as SaveThisCallBackReply,
        ' but to ThisCallBack.
        Try
            ClearErrors()
            If strFileName.Length = 0 Then
                SetError("Invalid file name")
                Return False
            End If
            If ThisCallBack.Length = 0 Then
                SetError("ThisCallback contains no data")
                Return False
            End If
            If IsFile(strFileName) Then
                System.IO.File.Delete(strFileName)
                If IsFile(strFileName) Then Throw New Exception("Error overwriting " & strFileName)
            End If
            Using fsOutFile As New System.IO.FileStream(strFileName, IO.FileMode.Create, IO.FileAccess.Write)
                Using bWriter As New System.IO.BinaryWriter(fsOutFile)
                    bWriter.Write(ThisCallBack.ToCharArray)
                    bWriter.Close()
                End Using
                fsOutFile.Close()
            End Using
            Return True

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the acknowledgement text, normally after BuildThisAcknowledgement has filled it,
    ''' using the same checks and replace-then-write steps as the callback save methods.
    ''' </summary>
    Public Function SaveThisAcknowledgement(ByVal strFileName As String) As Boolean
        Try
            ClearErrors()
            If strFileName.Length = 0 Then
                SetError("Invalid file name")
                Return False
            End If
            If ThisAcknowledgement.Length = 0 Then
                SetError("ThisAcknowledgement contains no data")
                Return False
            End If
            If IsFile(strFileName) Then
                System.IO.File.Delete(strFileName)
                If IsFile(strFileName) Then Throw New Exception("Error overwriting " & strFileName)
            End If
            Using fsOutFile As New System.IO.FileStream(strFileName, IO.FileMode.Create, IO.FileAccess.Write)
                Using bWriter As New System.IO.BinaryWriter(fsOutFile)
                    bWriter.Write(ThisAcknowledgement.ToCharArray)
                    bWriter.Close()
                End Using
                fsOutFile.Close()
            End Using
            Return True

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes ThisHL7Message as characters rather than as the ThisHL7MessageArray bytes. The file
    ''' therefore holds the writer's UTF-8 encoding of the text, not the bytes produced by the
    ''' default encoding.
    ''' </summary>
    Public Function SaveThisMessage(ByVal strFileName As String) As Boolean
        Try
            ClearErrors()
            If strFileName.Length = 0 Then
                SetError("Invalid file name")
                Return False
            End If
            If ThisHL7Message.Length = 0 Then
                SetError("ThisHL7Message contains no data")
                Return False
            End If
            If IsFile(strFileName) Then
                System.IO.File.Delete(strFileName)
                If IsFile(strFileName) Then Throw New Exception("Error overwriting " & strFileName)
            End If
            Using fsOutFile As New System.IO.FileStream(strFileName, IO.FileMode.Create, IO.FileAccess.Write)
                Using bWriter As New System.IO.BinaryWriter(fsOutFile)
                    bWriter.Write(ThisHL7Message.ToCharArray)
                    bWriter.Close()
                End Using
                fsOutFile.Close()
            End Using
            Return True

        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assembles the ACK from the current properties: start framing, an MSH segment, the segment
    ''' delimiter, an MSA segment, another segment delimiter and the end framing. The result is
    ''' stored in ThisAcknowledgement and returned. Nothing here derives the field values, so call
    ''' PopulateAcknowledgment first or set the ACK properties directly. On an exception it records
    ''' the error and returns an empty string, leaving ThisAcknowledgement unchanged.
    ''' </summary>
    Public Function BuildThisAcknowledgement() As String
        Dim strACKMSG As String
        Dim strFD As String
        Try
            strACKMSG = BOM & "MSH"
            strFD = FieldDelimiter
            ' MSH-1 is the field delimiter itself and MSH-2 is the other four delimiters, so with
            ' | and ^~\& the header begins MSH|^~\&| and continues from MSH-3. MSH-9 is the
            ' message type, with the event appended after a component delimiter only when one is
            ' set, for example ACK^R01 or just ACK.
            strACKMSG = strACKMSG & FieldDelimiter & ComponentDelimiter & RepeatDelimiter & EscapeDelimiter & SubComponentDelimiter & strFD & _
                ACKMSH_SendingApplication & strFD & ACKMSH_SendingFacility & strFD & ACKMSH_ReceivingApplication & strFD & ACKMSH_ReceivingFacility & _
                strFD & ACKMSH_DateTime & strFD & ACKMSH_Security & strFD & ACKMSH_MessageType & IIf(ACKMSH_MessageEvent.Length > 0, (ComponentDelimiter & ACKMSH_MessageEvent), "") & strFD & ACKMSH_ControlID & _
                strFD & ACKMSH_ProcessingID & strFD & ACKMSH_HL7Version
            ' When either optional value is set, five field separators leave MSH-13 to MSH-16
            ' empty, so the country code lands in MSH-17 and the character set, if present, in
            ' MSH-18. With only a country code, the header ends at MSH-17.
            If ACKMSH_CharacterSet.Length > 0 Or ACKMSH_CountryCode.Length > 0 Then
                strACKMSG = strACKMSG & strFD & strFD & strFD & strFD & strFD
                If ACKMSH_CharacterSet.Length > 0 Then
                    strACKMSG = strACKMSG & ACKMSH_CountryCode & strFD & ACKMSH_CharacterSet
                Else
                    strACKMSG = strACKMSG & ACKMSH_CountryCode
                End If
            End If
            ' The MSA segment carries the code, the answered control ID and the error text. It is
            ' also ended by the segment delimiter before EOM is appended.
            strACKMSG = strACKMSG & SegmentDelimiter & "MSA" & strFD & ACKMSA_AcknowledgementCode & strFD & ACKMSA_ControlID & strFD & _
                ACKMSA_ErrorMessage & SegmentDelimiter & EOM
            ThisAcknowledgement = strACKMSG
            Return strACKMSG
        Catch ex As Exception
            SetError(ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Empties every ACK field and every incoming MSH field, as well as the acknowledgement text
    ''' and both error states, and always returns True. The message body, delimiters, framing, flags
    ''' and profile ID are left alone. ACKMSA_AcknowledgementCode becomes empty rather than
    ''' returning to its AA default.
    ''' </summary>
    Public Function ClearAcknowledgement() As Boolean
        ClearErrors()
        SetConstructionError("")

        ThisAcknowledgement = ""
        ACKMSH_ControlID = ""
        ACKMSH_DateTime = ""
        ACKMSH_MessageEvent = ""
        ACKMSH_HL7Version = ""
        ACKMSH_ProcessingID = ""
        ACKMSH_ReceivingApplication = ""
        ACKMSH_ReceivingFacility = ""
        ACKMSH_Security = ""
        ACKMSH_SendingApplication = ""
        ACKMSH_SendingFacility = ""
        ACKMSA_AcknowledgementCode = ""
        ACKMSA_ControlID = ""
        ACKMSA_ErrorMessage = ""
        ACKMSH_MessageType = ""
        ACKMSH_CharacterSet = ""
        ACKMSH_CountryCode = ""

        HL7MSH_ContinuationPointer = ""
        HL7MSH_SequenceNumber = ""
        HL7MSH_Field15 = ""
        HL7MSH_Field16 = ""
        HL7MSH_Field17 = ""
        HL7MSH_Field18 = ""

        HL7MSH_ControlID = ""
        HL7MSH_HL7Version = ""
        HL7MSH_MessageDate = ""
        HL7MSH_ProcessingID = ""
        HL7MSH_ReceivingApplication = ""
        HL7MSH_ReceivingFacility = ""
        HL7MSH_MessageEvent = ""
        HL7MSH_MessageType = ""
        HL7MSH_Security = ""
        HL7MSH_SendingApplication = ""
        HL7MSH_SendingFacility = ""

        Return True
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : PopulateAcknowledgment
    ' DateTime  : 10/4/2011 13:09
    ' Purpose   : Populate the Acknowledgment properties/object from the parsed out message
    '---------------------------------------------------------------------------------------'
    Public Function PopulateAcknowledgment(Optional ByVal HL7MessageString As String = "", Optional ByVal HL7AckType As String = "AA", Optional ByVal HL7ErrorText As String = "") As Boolean
        ' Parses the MSH segment of the given message, or of ThisHL7Message when the argument is
        ' empty, into the HL7MSH_* properties and fills the ACK properties from it, ready for
        ' BuildThisAcknowledgement. A passed string is only read and does not replace
        ' ThisHL7Message. HL7AckType and HL7ErrorText become MSA-1 and MSA-3.
        Dim aHL7Message() As String
        Dim strMessage As String
        Dim aMSHSegment() As String
        Dim aTempMSHSegment() As String
        Dim intMSH As Long
        Dim strWork As String

        Try
            strMessage = ""
            If HL7MessageString.Length = 0 Then
                strMessage = ThisHL7Message
            Else
                strMessage = HL7MessageString
            End If
            ' The keep-alive test runs on the raw text, before any framing is stripped and before
            ' ClearAcknowledgement runs.
            If InStr(strMessage, TESTMESSAGEHANDLE) > 0 Then
                IsKeepAliveMessage = True
            Else
                IsKeepAliveMessage = False
            End If
            ' Every occurrence of the end framing is removed, but only the first occurrence of the
            ' start framing, wherever it sits. vbBinaryCompare makes the match exact and
            ' case-sensitive.
            strMessage = Replace(strMessage, EOM, "", 1, -1, vbBinaryCompare)


            ClearErrors()
            SetConstructionError("")
            ' Wipes the header fields so that nothing from a previous message survives. It leaves
            ' IsKeepAliveMessage untouched, so the value set above stands.
            ClearAcknowledgement()
            strMessage = Replace(strMessage, BOM, "", 1, 1, vbBinaryCompare)
            ' A message that does not start with MSH records an error, but parsing continues, so
            ' the method can still return True while IsError is set.
            If Left(strMessage, 3).ToUpper <> "MSH" Then SetError("MSH Segment must be 1st segment. Invalid HL7 message OR possibly invalid BOM")

            'Get Field and Component delimiter from message
            strWork = Mid(strMessage, 4, 5)
            ' Characters 4 to 8 of the header hold the five delimiters. For MSH|^~\&|LAB|...,
            ' strWork is |^~\& and each delimiter is taken by position. Every later split depends
            ' on these values.
            FieldDelimiter = Left(strWork, 1)
            ComponentDelimiter = Mid(strWork, 2, 1)
            RepeatDelimiter = Mid(strWork, 3, 1)
            EscapeDelimiter = Mid(strWork, 4, 1)
            SubComponentDelimiter = Right(strWork, 1)

            ' Segments are split on the first character of SegmentDelimiter, and only the first
            ' segment, expected to be MSH, is used below.
            aHL7Message = strMessage.Split(CChar(SegmentDelimiter))
            If aHL7Message.GetUpperBound(0) >= 0 Then
                For intMSH = 1 To aHL7Message.GetUpperBound(0)
                    If aHL7Message(intMSH).Length >= 3 AndAlso InStr(1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890", Left(aHL7Message(intMSH).ToUpper(), 1)) = 0 Then
                        Exit For
                    End If
                Next
            End If

            ' Splitting MSH on the field delimiter shifts the numbering by one, because MSH-1 is
            ' the delimiter itself. Index 0 is MSH, index 1 holds the encoding characters, and
            ' index n holds MSH-(n+1), so index 2 is MSH-3 and index 9 is MSH-10.
            aMSHSegment = aHL7Message(0).Split(CChar(FieldDelimiter))
            ReDim aTempMSHSegment(15)
            For intMSH = 0 To 15
                If intMSH <= aMSHSegment.GetUpperBound(0) Then
                    aTempMSHSegment(intMSH) = aMSHSegment(intMSH)
                Else
                    aTempMSHSegment(intMSH) = ""
                End If
            Next
            ' The header is copied into a 19-entry array padded with empty strings, so indexes up
            ' to 18 can be read even for a short MSH. For a header that splits into twelve parts,
            ' indexes 12 to 18 are empty. Parts past index 18 are dropped.
            ReDim aTempMSHSegment(18)
            For intMSH = 0 To 18
                If intMSH <= aMSHSegment.GetUpperBound(0) Then
                    aTempMSHSegment(intMSH) = aMSHSegment(intMSH)
                Else
                    aTempMSHSegment(intMSH) = ""
                End If
            Next
            sSendingApplication = aTempMSHSegment(2)
            sSendingFacility = aTempMSHSegment(3)
            sReceivingApplication = aTempMSHSegment(4)
            sReceivingFacility = aTempMSHSegment(5)
            sControlID = aTempMSHSegment(9)
            sProcessingID = aTempMSHSegment(10)
            sVersionID = aTempMSHSegment(11)

            ' Only the sending application and facility are trimmed; the other fields keep any
            ' surrounding spaces.
            HL7MSH_SendingApplication = aTempMSHSegment(2).Trim
            HL7MSH_SendingFacility = aTempMSHSegment(3).Trim
            HL7MSH_ReceivingApplication = aTempMSHSegment(4)
            HL7MSH_ReceivingFacility = aTempMSHSegment(5)
            HL7MSH_MessageDate = aTempMSHSegment(6)
            HL7MSH_Security = aTempMSHSegment(7)
            HL7MSH_ControlID = aTempMSHSegment(9)
            HL7MSH_ProcessingID = aTempMSHSegment(10)
            HL7MSH_HL7Version = aTempMSHSegment(11)
            HL7MSH_SequenceNumber = aTempMSHSegment(12)
            HL7MSH_ContinuationPointer = aTempMSHSegment(13)
            HL7MSH_Field15 = aTempMSHSegment(14)
            HL7MSH_Field16 = aTempMSHSegment(15)
            HL7MSH_Field17 = aTempMSHSegment(16)
            HL7MSH_Field18 = aTempMSHSegment(17)

            ' MSH-9 is split into type and event on the component delimiter, so ORU^R01 gives ORU
            ' and R01. ADT, with no component, is padded so that the event becomes empty.
            If aTempMSHSegment(8).Length > 0 Then
                aHL7Message = aTempMSHSegment(8).Split(CChar(ComponentDelimiter))
                If UBound(aHL7Message) < 1 Then
                    ReDim Preserve aHL7Message(1)
                    aHL7Message(1) = ""
                End If
                HL7MSH_MessageType = aHL7Message(0)
                HL7MSH_MessageEvent = aHL7Message(1)
            Else
                HL7MSH_MessageType = ""
                HL7MSH_MessageEvent = ""
            End If

            ' The ACK header mirrors the incoming header with sender and receiver swapped, which
            ' addresses the reply to the application and facility that sent the message.
            ACKMSH_HL7Version = HL7MSH_HL7Version
            ACKMSH_ProcessingID = HL7MSH_ProcessingID
            ACKMSH_SendingApplication = HL7MSH_ReceivingApplication
            ACKMSH_SendingFacility = HL7MSH_ReceivingFacility
            ACKMSH_ReceivingApplication = HL7MSH_SendingApplication
            ACKMSH_ReceivingFacility = HL7MSH_SendingFacility
            'include message event from original message for some labs : MSH.9=ORU^R01
            ACKMSH_MessageType = "ACK"
            If UseMsgEventInACK Then
                ACKMSH_MessageEvent = HL7MSH_MessageEvent
            Else
                ACKMSH_MessageEvent = ""
            End If
            ' MSH-17 and MSH-18 of the message become the ACK's country code and character set,
            ' and BuildThisAcknowledgement writes them back to the same positions.
            ACKMSH_CountryCode = HL7MSH_Field17
            ACKMSH_CharacterSet = HL7MSH_Field18
            ' A nonzero UseMSH10InAck reuses the incoming control ID as the ACK's own MSH-10; zero
            ' gets a new ID from MakeControlID.
            If UseMSH10InAck Then
                ACKMSH_ControlID = HL7MSH_ControlID
            Else
                ACKMSH_ControlID = MakeControlID()
            End If
            ACKMSH_DateTime = Now.ToString("yyyyMMddHHmmss")
            ACKMSH_Security = HL7MSH_Security
            ACKMSA_AcknowledgementCode = HL7AckType   'AA - accept;AR - reject;AE - error
            ACKMSA_ErrorMessage = HL7ErrorText        'e.g. "Contract Expired"
            ' MSA-2 always echoes the incoming MSH-10, whichever control ID the ACK header uses.
            ACKMSA_ControlID = HL7MSH_ControlID

            Return True
        Catch ex As Exception
            ' A failure is recorded in both error states, and SetConstructionError also clears
            ' blnSendThisAck. Properties filled before the exception keep their values.
            SetError(ex.Message)
            SetConstructionError(ex.Message)
            Return False
        End Try
    End Function

    Public Sub New()
        ' Sets the callback framing: three-character start and end markers, Chr(1) between
        ' sections and Chr(3) between fields. Every callback build and load method reads these
        ' four fields.
        CallBackBOM = Chr(&HB) & Chr(&HC) & Chr(&HD)
        CallBackEOM = Chr(&H1B) & Chr(&H1C) & Chr(&H1D)
        CallBackSD = Chr(1)
        CallBackFD = Chr(3)
    End Sub

End Class
