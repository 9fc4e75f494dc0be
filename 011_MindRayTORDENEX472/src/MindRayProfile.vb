' Loads, edits, validates and saves the interface settings kept in an XML file inside the
' controller's interface folder. These are the device address and port, the listener port, the
' polling interval, interim-file options, an API key file path, a set of MSH10 values and a set of
' measurements. The constructor stores the controller and loads at once, so the folder must
' already be set. LoadData and XMLValue read and write the same layout, which SaveConfiguration
' writes back. Errors go into LastException rather than being thrown, and ObjectIsEnabled gates
' every load, validate and save.
Option Explicit On
Option Strict On
Option Infer Off
Imports UltraPortCalviRex472

Imports System
Imports System.Text
Imports System.Xml
Imports System.IO
Public Class MindRayProfile
    Public Property LastException As New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Wraps the exception object so that a failure while recording an error never escapes into the
    ''' caller's own error handling.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String,
                             Optional strErrorMethod As String = "",
                             Optional nErrorNumber As Integer = 0)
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
    Public ReadOnly Property HasError As Boolean
        Get
            Return LastException.IsException
        End Get
    End Property
    Private MyTORDENEXController As TORDENEXMindRayController
    ''' <summary>
    ''' The controller must be stored before LoadData runs, because the folder check inside it reads
    ''' the controller. If the controller is not runnable, its error replaces whatever LoadData
    ''' recorded.
    ''' </summary>
    Public Sub New(ByVal oTORDENEXController As TORDENEXMindRayController)
        MyTORDENEXController = oTORDENEXController
        Call Me.LoadData()
        If Not oTORDENEXController.InterfaceIsRunnable Then
            LastException.SetException(oTORDENEXController.LastException)
        End If
    End Sub
    ''' <summary>
    ''' Reading this has a side effect: an empty or nonexistent folder records error 32001. Any
    ''' caller that checks it right after ClearErrors therefore ends up with that error set.
    ''' </summary>
    Public ReadOnly Property ObjectIsEnabled As Boolean
        Get
            Dim blnEnabled As Boolean = False
            If MyTORDENEXController.MindRayFolder.Length = 0 Then
                Call Me.SetException("Missing MindRay interface folder", "ObjectIsEnabled", 32001)
                Return blnEnabled
            End If
            blnEnabled = System.IO.Directory.Exists(MyTORDENEXController.MindRayFolder)
            If Not blnEnabled Then
                Call Me.SetException("Invalid MindRay interface folder", "ObjectIsEnabled", 32001)
            End If
            Return blnEnabled
        End Get
    End Property
    ''' <summary>
    ''' Keys are the upper-cased measurement names, so two names that differ only in case keep just
    ''' the first. Being a SortedList, it enumerates in key order.
    ''' </summary>
    Friend Property ListOfMeasurements As New SortedList(Of String, MindRayMeasurement)
    ''' <summary>
    ''' Returns copies, so changing the returned items leaves the profile untouched. They come back
    ''' in upper-cased key order; the defaults, for example, come back as awRR, Dia, EtCO2, HR,
    ''' Mean, PR, SpO2, Sys, T1, T2.
    ''' </summary>
    Public Function GetMeasurementsList() As List(Of MindRayMeasurement)
        Dim oListOfMeasurements As List(Of MindRayMeasurement) = New List(Of MindRayMeasurement)
        Dim slMeasurements As SortedList(Of String, MindRayMeasurement) = Me.ListOfMeasurements
        Dim sKey As String
        For nIndex As Integer = 0 To slMeasurements.Count - 1
            sKey = slMeasurements.Keys(nIndex)
            oListOfMeasurements.Add(slMeasurements(sKey).Copy())
        Next
        slMeasurements = Nothing
        Return oListOfMeasurements
    End Function
    ''' <summary>
    ''' The file name is appended with no separator, so the controller's folder value must end with
    ''' one for the file to sit inside it. An empty string comes back when the folder check fails,
    ''' which also records 32001.
    ''' </summary>
    Public ReadOnly Property MyConfigFile As String
        Get
            If Me.ObjectIsEnabled Then
                Return MyTORDENEXController.MindRayFolder & "MindRayConfig.xml"
            End If
            Return ""
        End Get
    End Property
    Private Property MyUtilities As New UltraPortCalviRex472.UltraPortHL7Controller.HL7Utilities
    Public Property CreateRawOutputTxtFile As Boolean = False
    Public Property CreateInterimHL7Files As Boolean = False
    Public Property InterimFilesFolder As String = ""
    Public Property IPAddress As String = ""
    ''' <summary>
    ''' These initial values match LoadDefaultData. When a file exists but lacks them, LoadData's
    ''' defaults for the PORT, LISTENERPORT and INTERVAL attributes are 0, 0 and 11 instead.
    ''' </summary>
    Public Property PortNumber As Integer = 4601
    Public Property PollingInterval As Integer = 10
    Public Property SQLAPIKeyFile As String = ""
    Public Property MSH10Values As New List(Of String)
    Public Property ListenerPort As Integer = 62801
    ''' <summary>
    ''' Replaces the whole set with copies of the given items and skips names that are blank after
    ''' trimming. The key is the untrimmed name upper-cased, and a later duplicate such as "hr"
    ''' after "HR" is dropped.
    ''' </summary>
    Public Sub SetListOfMeasurements(oListOfMeasurements As List(Of MindRayMeasurement))
        ListOfMeasurements.Clear()
        With oListOfMeasurements
            For nIndex As Integer = 0 To .Count() - 1
                With .Item(nIndex)
                    If (.MeasurementName.Trim.Length > 0) Then
                        Dim oMeasurement As MindRayMeasurement = .Copy
                        With Me.ListOfMeasurements
                            If Not .IndexOfKey(oMeasurement.MeasurementName.ToUpper) >= 0 Then
                                .Add(oMeasurement.MeasurementName.ToUpper, oMeasurement)
                            End If
                        End With

                    End If
                End With
            Next

        End With
    End Sub
    ''' <summary>
    ''' Reads the MEASUREMENT and ISENABLED columns through the table's DefaultView, so any row
    ''' filter or sort on that view applies. Unlike the public overload it does not skip blank
    ''' names, and a DBNull in either column makes the conversion throw.
    ''' </summary>
    Private Sub SetListOfMeasurements(ByVal dt As DataTable)
        ListOfMeasurements.Clear()
        With dt.DefaultView
            For nIndex As Integer = 0 To .Count - 1
                With .Item(nIndex)
                    Dim sMeasurement As String = CStr(.Item("MEASUREMENT"))
                    Dim blnRequired As Boolean = CBool(.Item("ISENABLED"))
                    Dim oMeasurement As New MindRayMeasurement(sMeasurement, blnRequired)
                    With Me.ListOfMeasurements
                        If Not .IndexOfKey(sMeasurement.ToUpper) >= 0 Then
                            .Add(sMeasurement.ToUpper, oMeasurement)
                        End If
                    End With

                End With
            Next
        End With
    End Sub
    ''' <summary>
    ''' Splits on commas, trims, upper-cases and drops blanks and duplicates, so " 503, abc ,,503"
    ''' becomes 503 and ABC. An empty string just leaves the list cleared.
    ''' </summary>
    Public Sub SetMSH10Values(sVal As String)
        MSH10Values.Clear()
        If sVal.Length = 0 Then Exit Sub
        Dim values() As String = sVal.Split(CChar(","))
        Dim sMsh10 As String
        For nIndex As Integer = 0 To values.Count - 1
            If values(nIndex).Trim.Length > 0 Then
                sMsh10 = values(nIndex).Trim.ToUpper
                If Not MSH10Values.Contains(sMsh10) Then
                    MSH10Values.Add(sMsh10)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' ClearErrors runs first so errors from an earlier call don't linger, though the folder check
    ''' can record one straight away. With no file on disk the defaults load and code 666611 is
    ''' recorded, so HasError is true even though usable values are in place.
    ''' </summary>
    Public Sub LoadData()
        Try
            Call Me.ClearErrors()
            If Not Me.ObjectIsEnabled Then Exit Sub
            If Not File.Exists(Me.MyConfigFile) Then
                Call LoadDefaultData()
                Call SetException("Default Data Loaded", "LoadData()", 666611)
                Exit Sub
            End If
            Dim nIndex As Integer
            Dim oHTXML As New HTXML
            If Not oHTXML.OpenFromFile(Me.MyConfigFile, True) Then
                LastException.SetException(oHTXML.LastException) : Exit Sub
            End If
            Dim oRoot As XmlElement = oHTXML.GetRootElement()
            'Load Root Attributes
            Me.IPAddress = oHTXML.GetAttribute(oRoot, "IPADDRESS", "")
            ' Root attributes are assigned before the lists are cleared. A non-numeric PORT or a
            ' non-Boolean RAWOUTPUT therefore makes CInt or CBool throw into the catch with 43009,
            ' leaving the measurement and MSH10 lists as they were.
            Me.PortNumber = CInt(oHTXML.GetAttribute(oRoot, "PORT", "0"))
            Me.ListenerPort = CInt(oHTXML.GetAttribute(oRoot, "LISTENERPORT", "0"))
            Me.PollingInterval = CInt(oHTXML.GetAttribute(oRoot, "INTERVAL", "11"))
            Me.CreateRawOutputTxtFile = CBool(oHTXML.GetAttribute(oRoot,
                                             "RAWOUTPUT", "True"))
            Me.CreateInterimHL7Files = CBool(oHTXML.GetAttribute(oRoot,
                                                 "INTERIMFILES", "True"))
            Me.InterimFilesFolder = oHTXML.GetAttribute(oRoot, "INTERIMFOLDER", "")

            ' A file with only root attributes records 31002 and returns with both lists
            ' unchanged.
            If Not oRoot.HasChildNodes Then
                SetException("Invalid XML Value...No Root Children", "LoadProfile()", 31002)
                Exit Sub
            End If
            Dim nMeasurementAttributeValue As MindRayMeasurement
            Dim sChildKey As String
            Dim aryChildNodes As XmlNodeList = oRoot.ChildNodes
            ' Both lists are emptied only here, so a section missing from the file leaves its list
            ' empty rather than keeping earlier values. A missing API child leaves SQLAPIKeyFile
            ' unchanged.
            Me.ListOfMeasurements.Clear()
            MSH10Values.Clear()
            For nIndex = 0 To aryChildNodes.Count - 1
                ' Every child of the root, and every child of MEASUREMENTS, must be an element.
                ' DirectCast of a comment or text node throws, which the catch reports as 43009,
                ' and the rest of the load is skipped.
                Dim oRootChild As XmlElement = DirectCast(aryChildNodes(nIndex), XmlElement)
                sChildKey = oRootChild.Name '"CHILDNODES" node name
                Select Case sChildKey
                    Case "API"
                        SQLAPIKeyFile = oHTXML.GetAttribute(oRootChild, "KEYFILE", "")
                    Case "MSH10"
                        ' Same parsing as SetMSH10Values: comma split, trim, upper-case, and skip
                        ' blanks and duplicates.
                        Dim sVal As String = oHTXML.GetAttribute(oRootChild, "MSHVALUES", "")
                        If sVal.Length > 0 Then
                            Dim values() As String = sVal.Split(CChar(","))
                            Dim sMsh10 As String
                            For nIndex2 As Integer = 0 To values.Count - 1
                                If values(nIndex2).Trim.Length > 0 Then
                                    sMsh10 = values(nIndex2).Trim.ToUpper
                                    If Not MSH10Values.Contains(sMsh10) Then
                                        MSH10Values.Add(sMsh10)
                                    End If
                                End If
                            Next
                        End If
                    Case "MEASUREMENTS"
                        If Not oRootChild.HasChildNodes Then Continue For
                        Dim aryMeasurementNodes As XmlNodeList = oRootChild.ChildNodes
                        For nIndex2 As Integer = 0 To aryMeasurementNodes.Count - 1
                            ' Unlike the public SetListOfMeasurements, an empty VALUE is not
                            ' skipped and adds a measurement keyed by the empty string. REQUIRED
                            ' defaults to True here.
                            sChildKey = oHTXML.GetAttribute(DirectCast(aryMeasurementNodes(nIndex2), XmlElement),
                                                               "VALUE", "")
                            Dim blnRequired As Boolean = CBool(oHTXML.GetAttribute(
                                                    DirectCast(aryMeasurementNodes(nIndex2), XmlElement),
                                                    "REQUIRED", "True"))
                            nMeasurementAttributeValue = New MindRayMeasurement("", False)
                            With Me.ListOfMeasurements
                                If Not .IndexOfKey(sChildKey.ToUpper) >= 0 Then
                                    .Add(sChildKey.ToUpper, New MindRayMeasurement(sChildKey, blnRequired))
                                End If
                            End With
                        Next
                End Select
            Next
            oHTXML = Nothing
        Catch ex1 As Exception
            Call SetException(ex1.Message, "LoadProfile()", 43009)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the layout LoadData reads. The root carries the scalar settings as attribute text,
    ''' followed by API, MSH10 and MEASUREMENTS children, the last holding one ITEM per measurement
    ''' in key order. Booleans are written as True or False, which CBool reads back; a disabled
    ''' profile yields an empty string.
    ''' </summary>
    Public ReadOnly Property XMLValue As String
        Get
            If Me.ObjectIsEnabled = False Then Return ""
            Dim oHTXML As New HTXML
            Dim sXML As String = "<UltraPortCalviRex></UltraPortCalviRex>"
            Dim nIndex As Integer
            With oHTXML
                .OpenFromString(sXML)
                Dim oRoot As XmlElement = .GetRootElement
                .SetAttribute(oRoot, "IPADDRESS", IPAddress)
                .SetAttribute(oRoot, "PORT", PortNumber.ToString)
                .SetAttribute(oRoot, "LISTENERPORT", ListenerPort.ToString)
                .SetAttribute(oRoot, "INTERVAL", PollingInterval.ToString)
                .SetAttribute(oRoot, "RAWOUTPUT", CreateRawOutputTxtFile.ToString)
                .SetAttribute(oRoot, "INTERIMFILES", CreateInterimHL7Files.ToString)
                .SetAttribute(oRoot, "INTERIMFOLDER", InterimFilesFolder)

                sXML = "<API></API>"
                Dim oAPI As XmlElement = .XMLAddChildNode(oRoot, sXML, -1)
                .SetAttribute(oAPI, "KEYFILE", SQLAPIKeyFile)

                sXML = "<MSH10></MSH10>"
                Dim oMsh10 As XmlElement = .XMLAddChildNode(oRoot, sXML, -1)
                ' MSH10ValueString joins the list with commas, so reloading through LoadData gives
                ' back the same values.
                .SetAttribute(oMsh10, "MSHVALUES", Me.MSH10ValueString)

                sXML = "<MEASUREMENTS></MEASUREMENTS>"
                Dim oMeasurements As XmlElement = .XMLAddChildNode(oRoot, sXML, -1)
                For nIndex = 0 To Me.ListOfMeasurements.Count - 1
                    Dim oMeasurement As MindRayMeasurement = Me.ListOfMeasurements(Me.ListOfMeasurements.Keys(nIndex))
                    sXML = "<ITEM></ITEM>"
                    Dim oMeasNode As XmlElement = .XMLAddChildNode(oMeasurements, sXML, -1)
                    .SetAttribute(oMeasNode, "VALUE", oMeasurement.MeasurementName)
                    .SetAttribute(oMeasNode, "REQUIRED", oMeasurement.IsRequired.ToString)
                Next

            End With
            Return oHTXML.XML
        End Get
    End Property
    ''' <summary>
    ''' Runs in two stages. Checks on the stored settings gather every message and record 34001 if
    ''' any fail. Only when all pass and doExtendedValidation is set does it try a connection on the
    ''' listener port and ping the address, recording 34007 on failure. Any exception records 54009.
    ''' </summary>
    Public Function Validate(Optional doExtendedValidation As Boolean = True) As Boolean
        Try
            If Not Me.ObjectIsEnabled Then Return False
            Dim sbErrors As New StringBuilder("")
            If Me.SQLAPIKeyFile.Length = 0 Then
                sbErrors.AppendLine( _
                    "The SQL Schema Engine API Key file is required")
            End If
            If Me.IPAddress.Length = 0 Then
                sbErrors.AppendLine( _
                    "The IP address for the MindRay monitor is required.")
            ElseIf Not Me.MyUtilities.ValidTCPIPAddress(Me.IPAddress) Then
                sbErrors.AppendLine( _
                     "Invalid TCP/IP address format.")
            End If
            If Not Me.MyUtilities.ValidPortNumber(ListenerPort) Then
                sbErrors.AppendLine( _
                    "Invalid SQL Engine Listener port #")
            End If
            If Not MyUtilities.ValidPortNumber(PortNumber) Then
                sbErrors.AppendLine( _
                    "Invalid MindRay Monitor port #")
            End If
            ' Equal ports are rejected even when each is valid on its own, for example 4601 and
            ' 4601.
            If ListenerPort = PortNumber Then
                sbErrors.AppendLine( _
                    "The MindRay Monitor port # cannot be the same as the SQL Engine Listener port #")
            End If
            If Me.CreateInterimHL7Files Then
                If Me.InterimFilesFolder.Length = 0 Then
                    sbErrors.AppendLine("The Interim HL7 messages folder is required")
                ElseIf Not Directory.Exists(Me.InterimFilesFolder) Then
                    sbErrors.AppendLine("Invalid Interim HL7 messages folder")
                End If
            End If
            ' Both lists must be non-empty. LoadDefaultData marks every measurement as not
            ' required, so the defaults fail the REQUIRED check until one is switched on.
            If Me.MeasurementCount = 0 Then
                sbErrors.AppendLine("At least 1 measurement is required to produce HL7 messages.")
            ElseIf Me.RequiredMeasurementCount = 0 Then
                sbErrors.AppendLine("At least 1 REQUIRED measurement is required to produce HL7 messages.")
            End If
            If Me.MSH10Values.Count.Equals(0) Then
                sbErrors.AppendLine("You must have at least ONE MSH10 value.")
            End If
            Dim sError As String = sbErrors.ToString
            If sError.Length = 0 Then
                If doExtendedValidation Then
                    Dim oConnector As SimpleSender = _
                        MyTORDENEXController.MyController.NewSimpleSender(Me.ListenerPort)
                    If Not oConnector.Connect(True) Then
                        sbErrors.AppendLine(oConnector.LastException.ExceptionMessage)
                        oConnector.Disconnect()
                    Else
                        oConnector.Disconnect()
                    End If
                    oConnector = Nothing

                    If Not Me.MyUtilities.PingIPAddressOrDeviceOrWebsite(
                            Me.IPAddress, 1000) Then
                        sbErrors.AppendLine("Unable to PING IP Address: " & Me.IPAddress)
                    End If

                    ' The builder is read again because the extended checks may have appended
                    ' messages after sError was first taken.
                    sError = sbErrors.ToString
                    If sError.Length > 0 Then
                        Call Me.SetException(sError, "Validate()", 34007)
                        Return False
                    End If
                End If
                Return True
            Else
                Call SetException(sError, "Validate()", 34001)
                Return False
            End If
        Catch ex As Exception
            Call Me.SetException(ex.Message, "Validate()", 54009)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Clears errors before checking, so each call wipes any earlier error. File.Exists returns
    ''' False for an empty or malformed path rather than throwing.
    ''' </summary>
    Private Function VerifyAPIKey() As Boolean
        Try
            Call Me.ClearErrors()
            Return File.Exists(Me.SQLAPIKeyFile)
        Catch ex As Exception
            Call Me.SetException(ex.Message, "VerifyAPIKey", 34343)
            Return False
        End Try
    End Function
    Public ReadOnly Property MeasurementCount As Integer
        Get
            Return Me.ListOfMeasurements.Count
        End Get
    End Property
    ''' <summary>
    ''' Counts entries whose IsRequired flag is set; an empty list and the default set both give 0.
    ''' </summary>
    Public ReadOnly Property RequiredMeasurementCount As Integer
        Get
            If Me.MeasurementCount = 0 Then Return 0
            Dim nMeasurements As Integer = 0
            With Me.ListOfMeasurements
                For nIndex As Integer = 0 To .Count - 1
                    If .Values(nIndex).IsRequired Then
                        nMeasurements += 1
                    End If
                Next nIndex
            End With
            Return nMeasurements
        End Get
    End Property
    ''' <summary>
    ''' The enabled check comes before ClearErrors, so a folder error stays recorded when this
    ''' returns False. Validation is off by default, letting incomplete settings be saved. XMLValue
    ''' is parsed through HTXML before being saved to MyConfigFile, and any failure returns False
    ''' with the helper's exception copied in.
    ''' </summary>
    Public Function SaveConfiguration(Optional blnValidate As Boolean = False) As Boolean
        Try
            If Not Me.ObjectIsEnabled Then Return False
            Call Me.ClearErrors()
            If blnValidate Then
                If Not Validate() Then Return False
            End If
            Dim oHTXML As New HTXML
            If Not oHTXML.OpenFromString(Me.XMLValue) Then
                LastException.SetException(oHTXML.LastException) : Return False
            End If
            If Not oHTXML.Save(Me.MyConfigFile, True) Then
                LastException.SetException(oHTXML.LastException) : Return False
            End If
            oHTXML = Nothing
            Return True
        Catch ex As Exception
            Call Me.SetException(ex.Message, "SaveConfig()", 401239)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resets to a starting set: two MSH10 values, and the ten names from DefaultItemsICareAbout
    ''' keyed by upper-cased name, none of them required. It also turns both file options off and
    ''' restores the ports and interval to the property initial values. InterimFilesFolder is left
    ''' as it was.
    ''' </summary>
    Private Sub LoadDefaultData()
        Me.ListOfMeasurements.Clear()
        MSH10Values.Clear()
        Dim sItemsICareAbout As List(Of String) = Me.DefaultItemsICareAbout
        Dim nIndex As Integer
        MSH10Values.Add("503") : MSH10Values.Add("204")
        For nIndex = 0 To sItemsICareAbout.Count - 1
            Me.ListOfMeasurements.Add(sItemsICareAbout(nIndex).ToUpper, _
                                      New MindRayMeasurement(sItemsICareAbout(nIndex), False))
        Next
        CreateRawOutputTxtFile = False
        CreateInterimHL7Files = False
        IPAddress = ""
        PortNumber = 4601
        ListenerPort = 62801
        PollingInterval = 10
        SQLAPIKeyFile = ""
    End Sub
    ''' <summary>
    ''' Trims each value and joins the non-empty ones with single commas, so 503 and 204 give
    ''' "503,204" and an empty list gives an empty string.
    ''' </summary>
    Public ReadOnly Property MSH10ValueString As String
        Get
            Dim sbValue As New StringBuilder("")
            Dim nIndex As Integer
            Dim blnHaveOne As Boolean = False
            Dim sVal As String
            For nIndex = 0 To MSH10Values.Count - 1
                sVal = MSH10Values(nIndex).Trim
                If sVal.Length > 0 Then
                    If blnHaveOne Then
                        sbValue.Append(",")
                        sbValue.Append(sVal)
                    Else
                        blnHaveOne = True
                        sbValue.Append(sVal)
                    End If
                End If
            Next
            Return sbValue.ToString
        End Get
    End Property
    ''' <summary>
    ''' Returns a new list on each call, so the caller may change it freely.
    ''' </summary>
    Private Function DefaultItemsICareAbout() As List(Of String)
        Return New List(Of String) From {"HR", "SpO2", "PR", "Sys", _
                                         "Mean", "Dia", "EtCO2", "awRR", "T1", "T2"}
    End Function
End Class
