' Holds the interface settings (monitor address and port, listener port, polling interval, API key
' file and the measurements to map) and moves them between properties and an XML file in the
' installation folder. EdanProfile's constructor sets defaults and then calls LoadData; XMLValue
' writes the same element and attribute names that LoadData reads, so SaveConfiguration followed
' by LoadData restores the settings. The main operations do not throw; they record a message and
' numeric code in LastException and return False or exit. Alongside it sit a file-change snapshot,
' the measurement record the list stores, and a running-process check.
Imports System.Xml
Imports System.IO

Imports UltraPortCalviRex472
Imports UltraPortCalviRex472.UltraPortHL7Controller
Imports SchemaEngineAPI
Imports System.Linq
Imports System.Text

Friend Class EdanProfile
    ''' <summary>
    ''' Holds the latest error. LoadData, VerifyAPIKey and SaveConfiguration clear it first, so
    ''' after one of them it holds only that call's failure, read through LastError.
    ''' </summary>
    Public Property LastException As New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any failure while recording is swallowed, so error reporting can never itself throw out of a
    ''' caller's Catch block.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
        End Try
    End Sub
    ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    Private _MeasureMentsFileName As String = ""
    ReadOnly Property MeasurementsFileName As String
        Get
            ' Built once from the installation folder on first read and then cached.
            If _MeasureMentsFileName.Length = 0 Then
                _MeasureMentsFileName = MyUtilities.InstallationFolder & "Data\Measurements.txt"
            End If
            Return _MeasureMentsFileName
        End Get
    End Property

    Property HL7FileTitle As String = "LastHL7Message.hl7"
    Private _HL7FileName As String = ""
    ''' <summary>
    ''' Computed from HL7FileTitle on first read and then cached, so changing HL7FileTitle after
    ''' that first read does not change this path.
    ''' </summary>
    Property HL7FileName As String
        Get
            If _HL7FileName.Length = 0 Then
                _HL7FileName = GetHL7FileName()
            End If

            Return _HL7FileName
        End Get
        Private Set(value As String)
            _HL7FileName = value
        End Set
    End Property
    Function GetHL7FileName() As String
        Return MyUtilities.InstallationFolder & "Data\" & HL7FileTitle
    End Function

    Property XMLDataFileTitle As String = "LastXMLMessage.xml"
    Private _XMLDataFileName As String = ""
    ''' <summary>
    ''' Cached the same way as HL7FileName, from XMLDataFileTitle through GetXMLDataFilename.
    ''' </summary>
    Property XMLDataFilename As String
        Get
            If _XMLDataFileName.Length = 0 Then
                _XMLDataFileName = GetXMLDataFilename()
            End If
            Return _XMLDataFileName
        End Get
        Private Set(value As String)
            _XMLDataFileName = value
        End Set
    End Property

    Property ClientErrorLogTitle As String = "ClientErrorLog.txt"
    Property ServerErrorLogTitle As String = "ServerErrorLog.txt"

    Private _ClientErrorLogFileName As String = ""
    ''' <summary>
    ''' Both log paths are cached on first read; a new ClientErrorLogTitle or ServerErrorLogTitle
    ''' only takes effect if set before that read.
    ''' </summary>
    ReadOnly Property ClientErrorLogFileName As String
        Get
            If _ClientErrorLogFileName.Length = 0 Then
                _ClientErrorLogFileName = MyUtilities.InstallationFolder & "Data\" & ClientErrorLogTitle
            End If

            Return _ClientErrorLogFileName
        End Get
    End Property

    Private _ServerErrorLogFileName As String = ""
    ReadOnly Property ServerErrorLogFileName As String
        Get
            If _ServerErrorLogFileName.Length = 0 Then
                _ServerErrorLogFileName = MyUtilities.InstallationFolder & "Data\" & ServerErrorLogTitle
            End If

            Return _ServerErrorLogFileName

        End Get
    End Property
    Function GetXMLDataFilename() As String
        Return MyUtilities.InstallationFolder & "Data\" & XMLDataFileTitle
    End Function
    ''' <summary>
    ''' MyUtilities must exist before MyConfigFile is built from its installation folder, and
    ''' LoadData runs last so file values override these defaults; a missing file instead brings in
    ''' LoadDefaultData's values, which set ListenerPort to 0.
    ''' </summary>
    Public Sub New()
        ScrubHL7Measurements = False
        ListOfMeasurements = New SortedList(Of String, InterfaceMeasurement)
        MyUtilities = New HL7Utilities
        IPAddress = ""
        PortNumber = 0
        PollingInterval = 10
        SQLAPIKeyFile = ""
        ListenerPort = 62801

        MyConfigFile = MyUtilities.InstallationFolder & "EdanConfig.xml"
        LoadData()
    End Sub

    Property ScrubHL7Measurements As Boolean
    Property ListOfMeasurements As SortedList(Of String, InterfaceMeasurement)

    ''' <summary>
    ''' Rebuilds the list from a table shaped like BlankMeasurementsTable, walking its DefaultView
    ''' so any sort or filter on the view applies. Keys are upper-cased names and the first row
    ''' wins: rows "hr" then "HR" leave one entry, built from "hr". A blank DISPLAYVALUE falls back
    ''' to the name.
    ''' </summary>
    Public Sub SetListOfMeasurements(dt As DataTable)
        ListOfMeasurements.Clear()
        With dt.DefaultView
            For i = 0 To .Count - 1
                Dim MEAS As String = .Item(i)("MEASUREMENT")
                ' Appending an empty string turns a DBNull cell into an empty string instead of
                ' failing the conversion.
                Dim DISP As String = .Item(i)("DISPLAYVALUE") & ""
                Dim ISENAB As Boolean = .Item(i)("ISENABLED")
                If DISP.Length = 0 Then DISP = MEAS
                Dim imeas As New InterfaceMeasurement(MEAS, DISP, ISENAB)
                With ListOfMeasurements
                    If .IndexOfKey(MEAS.ToUpper) < 0 Then .Add(MEAS.ToUpper, imeas)
                End With
            Next

        End With
    End Sub
    Property MyConfigFile As String

    ''' <summary>
    ''' A missing file loads defaults but still records a notice with code 666611, so LastError is
    ''' non-empty afterwards. Entries already in the list are kept, and file items whose upper-cased
    ''' name is already a key are skipped.
    ''' </summary>
    Public Sub LoadData()
        Try
            ClearErrors()

            If Not File.Exists(MyConfigFile) Then
                LoadDefaultData()
                SetException("Default Data Loaded", "LoadData()", 666611)
                Exit Sub
            End If

            Dim txml As New HTXML
            If Not txml.OpenFromFile(MyConfigFile, True) Then
                LastException.SetException(txml.LastException)
                Exit Sub
            End If

            Dim rootNode As XmlElement = txml.GetRootElement

            ' Missing attributes fall back to the given text, converted implicitly: no INTERVAL
            ' gives 11, no PORT or LISTENERPORT gives 0, no SCRUBHL7 gives False.
            IPAddress = txml.GetAttribute(rootNode, "IPADDRESS", "")
            PortNumber = txml.GetAttribute(rootNode, "PORT", "0")
            ListenerPort = txml.GetAttribute(rootNode, "LISTENERPORT", "0")
            PollingInterval = txml.GetAttribute(rootNode, "INTERVAL", "11")
            ScrubHL7Measurements = txml.GetAttribute(rootNode, "SCRUBHL7", "False")

            ' Stopping here leaves the root attributes already applied while the measurement list
            ' stays as it was.
            If Not rootNode.HasChildNodes Then
                SetException("Invalid XML Value...No Root Children", "LoadProfile()", 31002)
                Exit Sub
            End If


            Dim measName As String = ""
            Dim kids As XmlNodeList = rootNode.ChildNodes
            For i = 0 To kids.Count - 1
                Dim kid As XmlElement = kids(i)

                ' Element names match case-sensitively; any other child element is ignored.
                Select Case kid.Name
                    Case "API" : SQLAPIKeyFile = txml.GetAttribute(kid, "KEYFILE", "")

                    Case "MEASUREMENTS"
                        If Not kid.HasChildNodes Then Continue For
                        Dim grkids As XmlNodeList = kid.ChildNodes
                        ' Every child of MEASUREMENTS is read as an item whatever its tag. For an
                        ' item with VALUE "hr" only, the key is "HR", the display value falls back
                        ' to "hr", and REQUIRED defaults to True, unlike the False of the built-in
                        ' defaults.
                        For j = 0 To grkids.Count - 1
                            measName = txml.GetAttribute(grkids(j), "VALUE", "")
                            Dim isreq As Boolean = txml.GetAttribute(grkids(j), "REQUIRED", "True")
                            Dim disp As String = txml.GetAttribute(grkids(j), "DISPLAYVALUE", "")
                            If disp.Length = 0 Then disp = measName
                            If ListOfMeasurements.IndexOfKey(measName.ToUpper) < 0 Then
                                ListOfMeasurements.Add(measName.ToUpper, New InterfaceMeasurement(measName, disp, isreq))
                            End If
                        Next
                End Select
            Next
            txml = Nothing

        Catch ex As Exception
            SetException(ex.Message, "LoadProfile()", 43009)
        End Try

    End Sub
    Private _IPAddress As String
    Public Property IPAddress As String
        Get
            Return _IPAddress
        End Get
        Set(value As String)
            _IPAddress = value
        End Set
    End Property

    Private _PortNumber As Integer
    Public Property PortNumber As Integer
        Get
            Return _PortNumber
        End Get
        Set(value As Integer)
            _PortNumber = value
        End Set
    End Property
    Private _PollingInterval As Integer
    Public Property PollingInterval As Integer
        Get
            Return _PollingInterval
        End Get
        Set(value As Integer)
            _PollingInterval = value
        End Set
    End Property
    Private _SQLAPIKeyFile As String
    Public Property SQLAPIKeyFile As String
        Get
            Return _SQLAPIKeyFile
        End Get
        Set(value As String)
            _SQLAPIKeyFile = value
        End Set
    End Property
    Private _ListenerPort As Integer
    Public Property ListenerPort As Integer
        Get
            Return _ListenerPort
        End Get
        Set(value As Integer)
            _ListenerPort = value
        End Set
    End Property

    ''' <summary>
    ''' Serialises the current settings to XML text; booleans are written as True or False, and
    ''' measurements in the sorted list's key order.
    ''' </summary>
    ReadOnly Property XMLValue As String
        Get
            Dim txml As New HTXML
            Dim sval As String = "<UltraPortEdan></UltraPortEdan>"
            With txml
                .OpenFromString(sval)
                Dim root As XmlElement = .GetRootElement
                .SetAttribute(root, "IPADDRESS", IPAddress)
                .SetAttribute(root, "PORT", PortNumber.ToString)
                .SetAttribute(root, "LISTENERPORT", ListenerPort.ToString)
                .SetAttribute(root, "INTERVAL", PollingInterval.ToString)
                .SetAttribute(root, "SCRUBHL7", ScrubHL7Measurements.ToString)
                Dim kid As XmlElement

                sval = "<API></API>"
                kid = .XMLAddChildNode(root, sval, -1)
                .SetAttribute(kid, "KEYFILE", SQLAPIKeyFile)

                sval = "<MEASUREMENTS></MEASUREMENTS>"
                kid = .XMLAddChildNode(root, sval, -1)

                For i = 0 To ListOfMeasurements.Count - 1
                    Dim item As InterfaceMeasurement = ListOfMeasurements.Item(ListOfMeasurements.Keys(i))
                    sval = "<ITEM></ITEM>"
                    Dim gkid As XmlElement = .XMLAddChildNode(kid, sval, -1)
                    .SetAttribute(gkid, "VALUE", item.MeasurementName)
                    .SetAttribute(gkid, "DISPLAYVALUE", item.DisplayValue)
                    .SetAttribute(gkid, "REQUIRED", item.IsRequired.ToString)
                Next

            End With
            Return txml.XML
        End Get
    End Property
    ''' <summary>
    ''' Collects every problem into one multi-line message rather than stopping at the first, then
    ''' records it with code 34001. It does not clear earlier errors itself; SaveConfiguration
    ''' clears before calling it.
    ''' </summary>
    Function Validate() As Boolean
        Try
            Dim sb As New StringBuilder("")
            If SQLAPIKeyFile.Length = 0 Then
                sb.AppendLine("The SQL Schema Engine API Key file is required")
            End If

            If IPAddress.Length = 0 Then
                sb.AppendLine("The IP address for the MindRay monitor is required.")
            ElseIf Not MyUtilities.ValidTCPIPAddress(IPAddress) Then
                sb.AppendLine("Invalid TCP/IP address format.")
            End If

            If Not MyUtilities.ValidPortNumber(ListenerPort) Then
                sb.AppendLine("Invalid SQL Engine Listener port #")
            End If

            If Not MyUtilities.ValidPortNumber(PortNumber) Then
                sb.AppendLine("Invalid MindRay Monitor port #")
            End If

            ' Each port can pass ValidPortNumber and still fail here: ListenerPort 62801 with
            ' PortNumber 62801 adds this line.
            If ListenerPort = PortNumber Then
                sb.AppendLine("The MindRay Monitor port # cannot be the same as the SQL Engine Listener port #")
            End If

            ' With two measurements that are both not required, the first check passes and the
            ' required-count check fails.
            If MeasurementCount = 0 Then
                sb.AppendLine("At least 1 measurement is required to produce HL7 messages.")
            ElseIf RequiredMeasurementCount = 0 Then
                sb.AppendLine("At least 1 REQUIRED measurement is required to produce HL7 messages.")
            End If

            Dim sMsg As String = sb.ToString
            If sMsg.Length = 0 Then Return True
            SetException(sMsg, "Validate()", 34001)
            Return False

        Catch ex As Exception
            SetException(ex.Message, "Validate()", 54009)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Succeeds only if the key file is readable and the reader reports no error; the reader's
    ''' message goes into LastException with a code that tells which check failed.
    ''' </summary>
    Public Function VerifyAPIKey() As Boolean
        Try
            ClearErrors()
            Dim apireader As APIKeyReader = New APIKeyReader(SQLAPIKeyFile, New UltraPortHL7Controller(ACTIVATIONHANDLE))
            If Not apireader.IsReadable Then
                SetException(apireader.LastError, "VerifyAPIKeyFile()", 100324)
                Return False
            End If
            If apireader.IsError Then
                SetException(apireader.LastError, "VerifyAPIKeyFile()", 100433)
                Return False
            End If
            apireader = Nothing

            Return True

        Catch ex As Exception
            SetException(ex.Message, "VerifyAPIKey", 34343)
            Return False
        End Try
    End Function
    Property MyUtilities As HL7Utilities
    Function MeasurementExists(sMeasurement As String) As Boolean
        Return ListOfMeasurements.IndexOfKey(sMeasurement.ToUpper) >= 0
    End Function
    Function MeasurementIsRequired(sMeasurement As String) As Boolean
        ' AndAlso keeps the indexer from running for an unknown name, which would throw.
        Return MeasurementExists(sMeasurement) AndAlso ListOfMeasurements(sMeasurement.ToUpper).IsRequired
    End Function
    ''' <summary>
    ''' A name not in the list gets a measurement whose display value is the name itself.
    ''' </summary>
    Function GetMeasurement(sMeasurement As String) As InterfaceMeasurement
        If MeasurementExists(sMeasurement) Then Return ListOfMeasurements(sMeasurement.ToUpper)
        Return New InterfaceMeasurement(sMeasurement)
    End Function
    ReadOnly Property RequiredMeasurements As List(Of InterfaceMeasurement)
        Get
            Return ListOfMeasurements.Values.Where(Function(m) m.IsRequired).ToList
        End Get
    End Property
    ReadOnly Property MeasurementCount As Integer
        Get
            Return ListOfMeasurements.Count
        End Get
    End Property
    ''' <summary>
    ''' Gives the same number as RequiredMeasurements.Count, counted by walking the values without
    ''' building a list.
    ''' </summary>
    ReadOnly Property RequiredMeasurementCount As Integer
        Get
            If MeasurementCount = 0 Then Return 0
            Dim i As Integer = 0
            Dim rCnt As Integer = 0
            With ListOfMeasurements
                For i = 0 To .Count - 1
                    If .Values(i).IsRequired Then rCnt += 1
                Next
            End With
            Return rCnt
        End Get
    End Property
    ''' <summary>
    ''' Without blnValidate any values are written. The XML is parsed again from XMLValue so HTXML
    ''' does the file write, and a parse or write failure is copied into LastException.
    ''' </summary>
    Public Function SaveConfiguration(Optional blnValidate As Boolean = False) As Boolean
        Try
            ClearErrors()
            If blnValidate AndAlso Not Validate() Then Return False

            Dim txml As New HTXML
            If Not txml.OpenFromString(XMLValue) Then
                LastException.SetException(txml.LastException)
                Return False
            End If
            If Not txml.Save(MyConfigFile, True) Then
                LastException.SetException(txml.LastException)
                Return False
            End If
            txml = Nothing
            Return True
        Catch ex As Exception
            SetException(ex.Message, "SaveConfig()", 401239)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each default goes in as a copy, so editing list entries never changes the template objects.
    ''' </summary>
    Private Sub LoadDefaultData()
        ListOfMeasurements.Clear()
        Dim il As List(Of InterfaceMeasurement) = DefaultItemsICareAbout()
        For i = 0 To il.Count - 1
            ListOfMeasurements.Add(il(i).MeasurementName.ToUpper, il(i).Copy)
        Next

        ScrubHL7Measurements = False
        IPAddress = ""
        PortNumber = 0
        ListenerPort = 0
        PollingInterval = 10
        SQLAPIKeyFile = ""

    End Sub


    ''' <summary>
    ''' None of these is required, so a profile holding only the defaults fails Validate on the
    ''' required-measurement rule until one is marked required.
    ''' </summary>
    Private Function DefaultItemsICareAbout() As List(Of InterfaceMeasurement)
        Return New List(Of InterfaceMeasurement) From {New InterfaceMeasurement("CO2_AwRR", "awRR", False),
                New InterfaceMeasurement("CO2_EtCO2", "EtCO2", False),
                New InterfaceMeasurement("CO2_INSCO2", False),
                New InterfaceMeasurement("HEIGHT", False),
                New InterfaceMeasurement("WEIGHT", False),
                New InterfaceMeasurement("HR", False),
                New InterfaceMeasurement("NIBP_DIA", "Dia", False),
                New InterfaceMeasurement("NIBP_MAP", "Mean", False),
                New InterfaceMeasurement("NIBP_PR", "PR", False),
                New InterfaceMeasurement("NIBP_SYS", "Sys", False),
                New InterfaceMeasurement("PI", False),
                New InterfaceMeasurement("PR", False),
                New InterfaceMeasurement("RR", False),
                New InterfaceMeasurement("SPO2", False),
                New InterfaceMeasurement("T1", False),
                New InterfaceMeasurement("T2", False)}
    End Function
End Class

''' <summary>
''' Snapshot of one file's existence, last write time and size, used to tell whether the file
''' changed after the snapshot was taken.
''' </summary>
Friend Class EdanFileInfo
    Property Exists As Boolean = False
    Property LastModified As Date
    Property SizeOfFile As Long = 0
    Property FileName As String = ""
    Sub ClearValues()
        Exists = False
        LastModified = Nothing
        SizeOfFile = 0
    End Sub

    ''' <summary>
    ''' If the stored snapshot saw no file, Refresh re-reads it, making the result the new baseline,
    ''' and True is reported once the file appears. Otherwise a fresh snapshot is compared and the
    ''' stored one is left alone, so a changed file keeps reporting True until the caller calls
    ''' Refresh. An empty file, or any exception, reports False.
    ''' </summary>
    Public Function IsDirty() As Boolean
        Try
            If Not Exists Then
                Refresh(FileName)
                If Not Exists Then Return False
                Return True
            End If

            Dim efi As New EdanFileInfo(FileName)
            If Not efi.Exists Then Return False
            If efi.SizeOfFile = 0 Then Return False
            ' A newer write time or a different size each counts as a change.
            If efi.LastModified > LastModified Then Return True
            If efi.SizeOfFile <> SizeOfFile Then Return True

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clearing first means a blank name, missing file or failure leaves Exists False with zero
    ''' size, while FileName still keeps the requested path.
    ''' </summary>
    Sub Refresh(sFileName As String)
        ClearValues()
        FileName = sFileName
        Try
            If String.IsNullOrEmpty(FileName) Then Exit Sub
            If Not File.Exists(FileName) Then Exit Sub
            Exists = True
            LastModified = File.GetLastWriteTime(FileName)
            SizeOfFile = FileLen(FileName)

        Catch ex As Exception
            ClearValues()
        End Try
    End Sub
    Public Sub New(sFileName As String)
        Try
            Refresh(sFileName)
        Catch ex As Exception
            Exists = False
            LastModified = Nothing
            SizeOfFile = 0
        End Try

    End Sub
End Class

''' <summary>
''' One measurement's name, display label and required flag; the one-name constructor uses the name
''' as its label.
''' </summary>
Public Class InterfaceMeasurement
    Property MeasurementName As String = ""
    Property IsRequired As Boolean = False
    Property DisplayValue As String = ""
    Public Sub New(Optional sMeasurement As String = "", Optional blnRequired As Boolean = False)
        MeasurementName = sMeasurement
        DisplayValue = sMeasurement
        IsRequired = blnRequired
    End Sub
    Public Sub New(sMeasurement As String, sDisplayValue As String, Optional blnRequired As Boolean = False)
        MeasurementName = sMeasurement
        DisplayValue = sDisplayValue
        IsRequired = blnRequired
    End Sub

    Public Function Copy() As InterfaceMeasurement
        Return New InterfaceMeasurement(MeasurementName, DisplayValue, IsRequired)
    End Function
End Class

''' <summary>
''' Looks for the process in the process list with a case-insensitive name match, then falls back to
''' HL7Utilities.FindProgramProcess; any exception is reported as not running.
''' </summary>
Public Class clsApplicationIsRunning
    Public Function IsApplicationRunning(ApplicationName As String) As Boolean
        Try


            Dim myProcesses() As System.Diagnostics.Process
            Dim tempProcess As System.Diagnostics.Process

            ' GetProcessesByName matches the process name without its .exe extension.
            myProcesses = System.Diagnostics.Process.GetProcessesByName(ApplicationName)

            If Not myProcesses Is Nothing Then
                For Each tempProcess In myProcesses
                    If tempProcess.ProcessName.ToUpper = ApplicationName.ToUpper Then
                        Return True
                    End If
                Next
            End If
            If UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ApplicationName) IsNot Nothing Then Return True

            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
