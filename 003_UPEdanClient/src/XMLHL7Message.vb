' Converts an ORU_R01 XML document into an HL7 message string in two stages. Load, which the
' constructor runs, checks the root and the leading MSH, and BuildSegment turns each allowed child
' into an XMLHL7Segment holding XMLHL7Component entries addressed by field and component numbers
' taken from element names. BuildHL7 then replays those entries into an HL7Message from the
' controller, fills MSH defaults and stamps OBX observation times. Each stage returns False
' instead of throwing and records the failure in LastException, which IsError and LastError
' expose.
Imports System.Xml
Imports UltraPortCalviRex472
Imports UltraPortCalviRex472.UltraPortHL7Controller

Class XMLHL7Message
    Public Property LastException As New HL7Exception

    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExceptionMessage
        End Get
    End Property

    Public ReadOnly Property IsError As Boolean
        Get
            Return LastException.IsException
        End Get
    End Property

    Public Property IncludeAllMeasurementsFound As Boolean = True
    Friend Property XMLValue As String = ""

    Private MyXML As New HTXML
    ''' <summary>
    ''' Only child elements whose names are keys here become segments; any other child of the root
    ''' is skipped without error.
    ''' </summary>
    Private AllowedSegmentNames As New SortedList(Of String, String)
    Public Property SegmentValues As New List(Of XMLHL7Segment)
    Public Property HL7String As String = ""
    Private MyController As UltraPortHL7Controller
    ''' <summary>
    ''' These defaults are restored by Load before each parse; MSH.1 and MSH.2 in the XML may
    ''' override them, and BuildHL7 copies them into the message.
    ''' </summary>
    Public Property FieldDelimiter As String = "|"
    Public Property EncodingCharacters As String = "^~\&"

    Public Sub New(ByVal strXMLValue As String, ByVal oController As UltraPortHL7Controller)
        MyController = oController
        AllowedSegmentNames.Add("MSH", "MSH")
        AllowedSegmentNames.Add("PV1", "PV1")
        AllowedSegmentNames.Add("PID", "PID")
        AllowedSegmentNames.Add("OBR", "OBR")
        AllowedSegmentNames.Add("OBX", "OBX")
        XMLValue = strXMLValue
        ' Load's result is discarded here; callers check IsError afterwards.
        Load()
    End Sub

    Public Function Load(ByVal strXMLValue As String) As Boolean
        XMLValue = strXMLValue
        Return Load()
    End Function

    Public Function Load() As Boolean
        Try
            Clear()
            ' Reset so that delimiters read from a previous document's MSH.1 and MSH.2 do not
            ' carry over.
            FieldDelimiter = "|"
            EncodingCharacters = "^~\&"
            If XMLValue.Length = 0 Then
                SetException("Empty XML Value", "Load()", 100200)
                Return False
            End If
            With MyXML
                If .OpenFromString(XMLValue) = False Then
                    SetException("Invalid XML Value - " & .LastError, "Load()", 100201)
                    Return False
                End If
                Dim oRoot As XmlElement = .GetRootElement()
                ' The root name is compared case-insensitively, while segment names below are
                ' compared exactly.
                If oRoot.Name.ToUpper <> "ORU_R01" Then
                    SetException("Invalid XML Value - ( Invalid Root Node Name [" & oRoot.Name & "] )", "Load()", 100202)
                    Return False
                End If
                If oRoot.HasChildNodes = False Then
                    SetException("Invalid XML Value - ( No Root Children )", "Load()", 100203)
                    Return False
                End If
                For N As Integer = 0 To oRoot.ChildNodes.Count - 1
                    Dim oND As XmlNode = oRoot.ChildNodes.Item(N)
                    ' The first child must be MSH; a later MSH is accepted as another segment.
                    If N = 0 AndAlso oND.Name <> "MSH" Then
                        SetException("Invalid XML Value - ( First Segment Not MSH )", "Load()", 100204)
                        Return False
                    End If
                    If AllowedSegmentNames.IndexOfKey(oND.Name) >= 0 Then
                        If BuildSegment(oND) = False Then
                            ' One bad segment discards every segment built so far, so a failed
                            ' Load leaves no partial list for BuildHL7.
                            SegmentValues.Clear()
                            Return False
                        End If
                    End If
                Next
            End With
            Return True
        Catch ex As Exception
            Clear()
            SetException(ex.Message, "Load()", 430011)
            Return False
        End Try
    End Function

    Public Function BuildHL7() As Boolean
        Try
            ClearErrors()
            HL7String = ""
            If OKToBuildHL7() = False Then
                Return False
            End If
            ' The message ID is the current time to the millisecond (17 digits), and the fallback
            ' date is the same time to the second (14 digits); sFirstMessageDate starts at that
            ' fallback.
            Dim oHL7M As HL7Message = MyController.NewHL7Message()
            Dim dtNow As Date = Now
            Dim sMSHMessageControlID As String = dtNow.ToString(DateFormatStringMS)
            Dim sDefaultMessageDate = dtNow.ToString(DateFormatStringSS)
            Dim sFirstMessageDate As String = sDefaultMessageDate
            Dim oDC As HL7DateConverter = New HL7DateConverter(sDefaultMessageDate)
            ' Set the EncodingCharacters and Field Delimiter
            oHL7M.FieldDelimiter = FieldDelimiter
            With oHL7M
                .SetEncodingCharacters(EncodingCharacters)
                .MSH_MessageControlID = sMSHMessageControlID
            End With
            For C1 As Integer = 0 To SegmentValues.Count - 1
                Dim oMiniSeg As XMLHL7Segment = SegmentValues.Item(C1)
                Dim oHL7S As HL7Segment
                ' Create/Get target segment
                If oMiniSeg.SegmentName = "MSH" Then
                    ' The MSH is fetched from the new message rather than added, so the XML values
                    ' land in its existing header; other segments are appended in XML order.
                    oHL7S = oHL7M.GetSegment("MSH")
                Else
                    oHL7S = oHL7M.AddEmptySegment(oMiniSeg.SegmentName)
                End If
                Dim X As Integer = 0
                For X = 0 To oMiniSeg.ComponentValues.Count - 1
                    Dim oMiniComp As XMLHL7Component = oMiniSeg.ComponentValues.Item(X)
                    ' Each stored entry writes one component, e.g. an entry with field 5 and
                    ' component 2 sets the second component of field 5.
                    oHL7S.Field(oMiniComp.FieldNumber).ComponentValue(oMiniComp.ComponentNumber) = oMiniComp.Value
                Next
                Select Case oMiniSeg.SegmentName
                    Case "MSH"
                        ' A date given in the MSH becomes the OBX fallback, reformatted to 14
                        ' digits; without one, oDC still holds the build time, so the MSH always
                        ' ends up with a date.
                        If oHL7M.MSH_MessageDate.Length > 0 Then
                            oDC = New HL7DateConverter(oHL7M.MSH_MessageDate)
                            sFirstMessageDate = oDC.Datevalue.ToString(DateFormatStringSS)
                        End If

                        oHL7M.MSH_MessageDate = oDC.HL7LongDateTimeString
                        ' Header fields left empty by the XML receive fixed defaults; values
                        ' present in the XML are kept.
                        If oHL7M.MSH_ReceivingApplication.Length = 0 Then
                            oHL7M.MSH_ReceivingApplication = "UltraPort SQL"
                        End If
                        If oHL7M.MSH_SendingApplication.Length = 0 Then
                            oHL7M.MSH_SendingApplication = "EDAN"
                        End If
                        If oHL7M.MSH_HL7Version.Length = 0 Then
                            oHL7M.MSH_HL7Version = "2.3.1"
                        End If
                        If oHL7M.MSH_MessageEvent.Length = 0 Then
                            oHL7M.MSH_MessageEvent = "R01"
                        End If
                        If oHL7M.MSH_MessageType.Length = 0 Then
                            oHL7M.MSH_MessageType = "ORU"
                        End If
                    Case "OBR"
                        ' OBR.7 replaces the fallback exactly as given, unformatted, so each OBX
                        ' takes the date of the nearest preceding OBR, else the MSH date, else the
                        ' build time.
                        Dim sOBR7 As String = oHL7S.Field(7).ComponentValue(1)
                        ' If the OBR.7 field exists, update the DefaultMessageDate
                        If sOBR7.Length > 0 Then
                            sFirstMessageDate = sOBR7
                        End If
                    Case "OBX"
                        ' Only an empty OBX.14 component 1 is filled; a time supplied in the XML
                        ' is left alone.
                        If oHL7S.Field(14).ComponentValue(1).Length = 0 Then
                            oHL7S.Field(14).ComponentValue(1) = sFirstMessageDate
                        End If
                    Case Else
                End Select
            Next
            HL7String = oHL7M.Value
            Return True
        Catch ex As Exception
            SetException(ex.Message, "BuildHL7()", 403000)
            Return False
        End Try
    End Function

    Friend Function OKToBuildHL7() As Boolean
        Try
            ' At least two segments are needed, so an MSH alone is rejected.
            If SegmentValues.Count < 2 Then
                SetException("No HL7 segments loaded.", "OKToBuildHL7()", 304410)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "OKToBuildHL7()", 403999)
            Return False
        End Try
    End Function

    Private Function BuildSegment(ByVal oND As XmlNode) As Boolean
        Try
            Dim oHL7Segment As XMLHL7Segment
            ' SegmentIDX is the 1-based position the segment takes when it is added.
            oHL7Segment = New XMLHL7Segment(oND.Name, SegmentValues.Count + 1)
            Dim nFieldIDX As Integer
            Dim nComponentIDX As Integer
            Dim blnEmit As Boolean
            Dim blnAddAsComponent As Boolean
            blnAddAsComponent = True
            blnEmit = True
            ' Each child is a field element named like PID.5; a leaf field becomes component 1,
            ' while a field with children yields one entry per child named like PID.5.2.
            For SX As Integer = 0 To oND.ChildNodes.Count - 1
                blnAddAsComponent = True
                Dim oFieldND As XmlNode = oND.ChildNodes.Item(SX)
                ' MSH.1 and MSH.2 hold the delimiters themselves, so they set FieldDelimiter (one
                ' character after trimming) or EncodingCharacters (four characters) and are not
                ' stored as components; values of other lengths keep the defaults.
                If oFieldND.Name = "MSH.1" Then
                    Dim strDelim As String = oFieldND.InnerText
                    If strDelim.Trim.Length = 1 Then
                        FieldDelimiter = strDelim.Trim
                    End If
                    blnAddAsComponent = False
                End If

                If oFieldND.Name = "MSH.2" Then
                    Dim strDelim As String = oFieldND.InnerText
                    If strDelim.Trim.Length = 4 Then
                        EncodingCharacters = strDelim.Trim
                    End If
                    blnAddAsComponent = False
                End If

                If MyXML.GetChildNodes(oFieldND).Count = 0 Then
                    ' No Components
                    If blnAddAsComponent = True Then
                        ' The part after the dot is converted to a number implicitly; a name
                        ' without a numeric part throws, the Catch returns False, and Load then
                        ' discards the segments.
                        nFieldIDX = Split(oFieldND.Name, ".")(1)
                        nComponentIDX = 1
                        Dim oHLCMP As XMLHL7Component = New XMLHL7Component(oHL7Segment, nFieldIDX, nComponentIDX)
                        oHLCMP.Value = oFieldND.InnerText
                        If oFieldND.Name = "PID.7" Then
                            ' A PID.7 value made only of zeros, e.g. 00000000, is treated as
                            ' having no birth date and is stored empty.
                            Dim sY As String = Replace(oHLCMP.Value, "0", "")
                            If sY.Length = 0 Then
                                oHLCMP.Value = ""
                            End If
                        End If

                        oHL7Segment.ComponentValues.Add(oHLCMP)
                    End If
                Else
                    ' Loop Components
                    For CX As Integer = 0 To oFieldND.ChildNodes.Count - 1
                        Dim oCMPND As XmlNode = oFieldND.ChildNodes.Item(CX)
                        Dim sParts() As String = Split(oCMPND.Name, ".")
                        ' Both numbers come from the child's own name, e.g. PID.5.2 gives field 5,
                        ' component 2.
                        nFieldIDX = sParts(1)
                        nComponentIDX = sParts(2)
                        Dim oHLCMP As XMLHL7Component = New XMLHL7Component(oHL7Segment, nFieldIDX, nComponentIDX)
                        oHLCMP.Value = oCMPND.InnerText()
                        oHL7Segment.ComponentValues.Add(oHLCMP)
                    Next
                End If
            Next
            If blnEmit = True Then
                SegmentValues.Add(oHL7Segment)
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "BuildSegment()", 433010)
            Return False
        End Try
    End Function

    Public Sub Clear()
        ' Empties the components of each segment and resets the errors.
        For X As Integer = 0 To SegmentValues.Count - 1
            SegmentValues.Item(X).Clear()
        Next
        ClearErrors()
    End Sub

End Class

''' <summary>
''' Holds one XML segment element: its name, its position, and its component entries in document
''' order.
''' </summary>
Class XMLHL7Segment

    Public Sub New(ByVal strSegName As String, ByVal segIDX As Integer)
        SegmentName = strSegName
        SegmentIDX = segIDX
    End Sub

    Public Property SegmentName As String = ""
    Public Property SegmentIDX As Integer = 0
    Public Property ComponentValues As New List(Of XMLHL7Component)

    Public Sub Clear()
        ComponentValues.Clear()
    End Sub
End Class

''' <summary>
''' Holds one value addressed by 1-based field and component numbers taken from element names, with
''' a link back to its segment.
''' </summary>
Class XMLHL7Component
    Public Property Value As String = ""
    Public Property FieldNumber As Integer = 0
    Public Property ComponentNumber As Integer = 0
    Public Property ParentSegment As XMLHL7Segment = Nothing

    Public Sub New(ByVal oParent As XMLHL7Segment, ByVal nField As Integer, ByVal nComp As Integer)
        ParentSegment = oParent
        FieldNumber = nField
        ComponentNumber = nComp
        Value = ""
    End Sub
End Class
