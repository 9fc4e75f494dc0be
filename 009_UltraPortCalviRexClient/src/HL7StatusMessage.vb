''' <summary>
''' Keeps the latest patient details and numeric observations for one profile, and rebuilds them
''' into an outgoing ORU^R01 HL7 message. The constructor builds uppercase-keyed lookups from the
''' profile's measurements. GetPatientInfo clears all stored state and then captures the patient and
''' PID/PV1 text from an incoming message. SetMessageValues then merges accepted OBX results into
''' OBXValues. Value and StatusMessage assemble the output from that shared state. Because
''' GetPatientInfo clears OBXValues, it must run before SetMessageValues, or the observations
''' already collected are lost. Both update methods raise DataChanged.
''' </summary>
Friend Class HL7StatusMessage
    Private MyController As UltraPortCalviRex472.UltraPortHL7Controller
    ''' <summary>
    ''' The keys are uppercased measurement names kept in sorted order. That order, not arrival
    ''' order, decides the OBX sequence in Value.
    ''' </summary>
    Friend ItemsICareAbout As New SortedList(Of String, MindRayMeasurement)
    ''' <summary>
    ''' The keys are the uppercased MSH-10 entries and each value is the original text. The entry
    ''' "103" is never added.
    ''' </summary>
    Friend MSH10ItemsICareAbout As New SortedList(Of String, String)
    Friend RequiredMeasurements As New SortedList(Of String, String)
    ''' <summary>
    ''' Keyed by uppercased parameter name, so a repeated name in later messages replaces the stored
    ''' entry instead of adding a second one.
    ''' </summary>
    Friend OBXValues As New SortedList(Of String, HL7OBXValue)
    Private MyProfile As CalviRexProfile

    ''' <summary>
    ''' Starts one year before construction, so it is older than any time later stamped by
    ''' GetPatientInfo or SetMessageValues.
    ''' </summary>
    Public Property LastUpdated As Date = Now.AddYears(-1)
    Public Sub New(oController As UltraPortCalviRex472.UltraPortHL7Controller, aProfile As CalviRexProfile)
        MyController = oController
        MyProfile = aProfile
        With MyProfile
            For i = 0 To .ListOfMeasurements.Count - 1
                Dim aMeasurement = .ListOfMeasurements.Values(i)
                ' Names are compared case-insensitively and the first profile entry wins. A later
                ' duplicate, and whether it is required, is ignored.
                If ItemsICareAbout.IndexOfKey(aMeasurement.MeasurementName.ToUpper) < 0 Then
                    ItemsICareAbout.Add(aMeasurement.MeasurementName.ToUpper, aMeasurement)
                    If aMeasurement.IsRequired Then
                        If RequiredMeasurements.IndexOfKey(aMeasurement.MeasurementName.ToUpper) < 0 Then
                            RequiredMeasurements.Add(aMeasurement.MeasurementName.ToUpper, aMeasurement.MeasurementName)
                        End If
                    End If
                End If
            Next
            For i = 0 To .MSH10Values.Count - 1
                Dim sMsh10 = .MSH10Values(i).ToUpper
                If sMsh10 <> "103" AndAlso MSH10ItemsICareAbout.IndexOfKey(sMsh10) < 0 Then MSH10ItemsICareAbout.Add(sMsh10, .MSH10Values(i))
            Next
        End With


    End Sub
    Public Property PatientID As String = ""
    Public Property PatientLastName As String = ""
    Public Property PatientFirstName As String = ""
    Public Property PatientDOB As String = ""
    Public Property PatientGender As String = ""


    Public ReadOnly Property HasRequiredValues As Boolean
    Get
        ' Returns False when no observations are stored. It also returns False when the profile
        ' marks nothing as required, rather than counting an empty requirement as met.
        If Not HasValues Then Return False
        Dim ict = RequiredMeasurements.Count
        If ict = 0 Then Return False
        Dim iFound As Integer = 0
        ' OBXValues keys are unique uppercase names, so each required name is counted at most
        ' once. For example, with HR and SPO2 required and HR, SPO2 and RR stored, iFound is 2 and
        ' the result is True.
        For i = 0 To OBXValues.Count - 1
            Dim aValue = OBXValues.Values(i)
            If RequiredMeasurements.IndexOfKey(aValue.ParameterName.ToUpper) >= 0 Then
                iFound += 1
            End If
            aValue = Nothing
        Next
        If iFound >= ict Then
            Return True
        Else
            Return False
        End If

    End Get
    End Property
    Public ReadOnly Property HasValues As Boolean
        Get
            Return OBXValues.Count <> 0
        End Get
    End Property
    Public Function ICareAboutThisItem(sValName As String) As Boolean
        Try
            ' A Nothing name throws on Trim, and the Catch turns that into False.
            If sValName.Trim.Length = 0 Then Return False
            If ItemsICareAbout.IndexOfKey(sValName.ToUpper) < 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function IsAValidNumber(sValue As String) As Boolean
        Try
            Dim sval = sValue.Trim
            If sval.Length = 0 Then Return False
            ' CDbl parses with the current culture. Text that is not a number throws and yields
            ' False. Negative numbers are rejected: "-1" gives False and "0" gives True.
            If CDbl(sval) >= 0 Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private PIDValue As String = ""
    Private PV1Value As String = ""
    Public ReadOnly Property [Value] As String
        Get
            Try
                ' The message is empty only when there are no observations and neither PID nor PV1
                ' text has been captured.
                If (Not HasValues) AndAlso (PIDValue & PV1Value).Length = 0 Then Return ""
                ' One timestamp serves as both the message date and the control ID.
                Dim sDate = MyController.Utilities.HL7DateTimeStamp
                With MyController.NewHL7Message
                    .MSH_MessageDate = sDate
                    .MSH_MessageControlID = sDate
                    .MSH_SendingApplication = "UltraPort"
                    .MSH_SendingFacility = "MindRay"
                    .MSH_MessageType = "ORU"
                    .MSH_MessageEvent = "R01"
                    .MSH_TestProdFlag = "P"
                    .MSH_HL7Version = "2.3.1"
                    Dim aSeg = .AddEmptySegment("PID")
                    ' Captured PID text replaces the whole segment and PID-1 is then set to 1.
                    ' Without captured text, PID-3 gets the placeholder "Not Set".
                    If PIDValue.Length > 0 Then
                        aSeg.Value = PIDValue
                        aSeg(1).Component(1).Value = 1
                    Else
                        aSeg(3).Component(1).Value = "Not Set"
                    End If
                    If PV1Value.Length > 0 Then .AddEmptySegment("PV1").Value = PV1Value
                    If OBXValues.Count > 0 Then
                        Dim p As Integer = 1
                        ' Each OBX-1 set ID is renumbered from 1 in ItemsICareAbout key order. For
                        ' example, with SPO2 and HR stored, HR becomes 1 and SPO2 becomes 2.
                        For i = 0 To ItemsICareAbout.Count - 1
                            Dim OBXPos = OBXValues.IndexOfKey(ItemsICareAbout.Keys(i))
                            If OBXPos >= 0 Then
                                Dim sKey = OBXValues.Keys(OBXPos)
                                Dim oValue = OBXValues(sKey)
                                Dim aOBX = .AddEmptySegment("OBX")
                                aOBX.Value = oValue.OBXSegmentValue
                                aOBX(1).Component(1).Value = p.ToString
                                p += 1
                            End If
                        Next
                    End If
                    Return .Value
                End With
            Catch ex As Exception
                ' Any failure yields an empty string, which StatusMessage treats as no message.
                Return ""
            End Try

        End Get
    End Property

    Public Function SetMessageValues(oMsg As UltraPortCalviRex472.HL7Message) As Boolean
        Try
            Dim dtNow = Now
            Dim bNewVals As Boolean = False
            ' For each OBX segment, the name is read from OBX-3.2, the time from OBX-14.1 and the
            ' value from OBX-5.1.
            Dim lObx = oMsg.GetAllSegments("OBX")
            For i = 0 To lObx.Count - 1
                Dim sName = lObx(i)(3).Component(2).Value
                Dim sDate = lObx(i)(14).Component(1).Value
                If ICareAboutThisItem(sName) Then
                    Dim sVal = lObx(i)(5).Component(1).Value.Trim
                    ' Values that are not non-negative numbers are skipped, so any earlier stored
                    ' value for that name stays in place.
                    If IsAValidNumber(sVal) Then
                        ' A blank observation time is filled with the current time, both locally
                        ' and in the caller's segment. The raw segment text captured below
                        ' therefore carries the time.
                        If lObx(i)(14).Component(1).Value.Trim.Length = 0 Then
                            sDate = dtNow.ToString("yyyyMMddHHmmssfff")
                            lObx(i)(14).Component(1).Value = dtNow.ToString("yyyyMMddHHmmssfff")
                        End If
                        Dim oValue As HL7OBXValue
                        If OBXValues.IndexOfKey(sName.ToUpper) >= 0 Then
                            oValue = OBXValues(sName.ToUpper)
                            oValue.OBXSegmentValue = lObx(i).Value
                            oValue.OBXNumericValue = CDbl(sVal)
                            oValue.OBXStringValue = sVal
                            oValue.ObservationDate = sDate
                            oValue.ParameterName = sName
                        Else
                            If sDate.Length = 0 Then
                                sDate = Now.ToString("yyyyMMddHHmmssfff")
                                lObx(i)(14).Component(1).Value = dtNow.ToString("yyyyMMddHHmmssfff")
                            End If

                            oValue = New HL7OBXValue(lObx(i).Value, CDbl(sVal), sVal, sName, sDate)
                            OBXValues.Add(sName.ToUpper, oValue)
                        End If
                        ' Set for every accepted value, even one identical to what was already
                        ' stored, so DataChanged fires on any accepted OBX.
                        bNewVals = True
                    End If
                End If
            Next
            If bNewVals Then
                Me.LastUpdated = Now
                RaiseEvent DataChanged()
            End If

            Return bNewVals
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Event DataChanged()
    Public ReadOnly Property StatusMessage As UltraPortCalviRex472.HL7Message
        Get
            ' Value rebuilds the text on every read, and it is then reparsed into a fresh message.
            ' The result is Nothing when there is nothing to send.
            Dim sVal = Value
            If sVal.Length > 0 Then
                Dim aMsg = MyController.NewHL7Message
                aMsg.LoadHL7MessageString(sVal)
                Return aMsg
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Function GetPatientInfo(oMsg As UltraPortCalviRex472.HL7Message) As Boolean
        Try
            ' Everything is reset, including OBXValues, so observations merged before this call
            ' are discarded.
            Me.LastUpdated = Now
            OBXValues.Clear()
            PIDValue = ""
            PV1Value = ""
            PatientID = ""
            PatientLastName = ""
            PatientFirstName = ""
            PatientDOB = ""
            PatientGender = ""
            With oMsg
                Dim lObx = .GetAllSegments("OBX")
                For i = 0 To lObx.Count - 1
                    ' Only the first OBX whose OBX-3 first component is "2301" supplies the
                    ' patient ID, taken from its OBX-5.
                    If lObx(i)(3).ComponentValue(1, 1) = "2301" Then
                        PatientID = lObx(i)(5).ComponentValue(1, 1)
                        Exit For
                    End If
                Next
                Dim aPid = .GetSegment("PID", 1)
                If Not IsNothing(aPid) Then
                    ' The ID is written into PID-4 of the incoming message before the PID text is
                    ' copied, so PIDValue includes it. If no matching OBX was found, PID-4 is set
                    ' to an empty string.
                    aPid(4).Component(1).Value = PatientID
                    Me.PatientLastName = aPid(5).Component(1).Value
                    Me.PatientFirstName = aPid(5).Component(2).Value
                    Me.PatientDOB = aPid(7).Component(1).Value
                    Me.PatientGender = aPid(8).Component(1).Value
                    PIDValue = aPid.Value
                End If
                Dim aPv1 = .GetSegment("PV1", 1)
                If Not IsNothing(aPv1) Then PV1Value = aPv1.Value
            End With
            ' Raised even when the message has no PID or PV1 segment.
            RaiseEvent DataChanged()
            Return True
        Catch ex As Exception
            ' ErrorBox logs the message and shows it before the False result.
            ErrorBox(ex.Message)
            Return False
        End Try

    End Function
End Class
