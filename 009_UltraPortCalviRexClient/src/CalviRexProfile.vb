' Holds the client's connection, output and measurement settings, and reads them from and writes
' them to an XML config file in the installation folder. The constructor sets the file path and
' calls LoadData, which falls back to LoadDefaultData when the file is absent. XMLValue builds the
' same attribute layout that LoadData reads, and SaveConfiguration writes it to disk, optionally
' after Validate. Methods catch their own exceptions and record them in LastException, so callers
' check the Boolean result and read LastError. Measurements are keyed by upper-cased name, so
' duplicate checks ignore case.
Imports UltraPortCalviRex472

Class CalviRexProfile


    ''' <summary>
    ''' All methods share this one error holder. LoadData, VerifyAPIKey and SaveConfiguration call
    ''' ClearErrors first, but Validate does not.
    ''' </summary>
    Public Property LastException As HL7Exception = New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any failure while recording the error is swallowed, so reporting an error from inside a
    ''' catch block cannot itself throw.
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


    Public Sub New()
        ' The path is built by plain concatenation, so InstallationFolder must already end with a
        ' path separator.
        MyConfigFile = MyUtilities.InstallationFolder & "MindRayConfig.xml"
        LoadData()
    End Sub

    ''' <summary>
    ''' SortedList keeps entries ordered by key, so XMLValue writes measurements in alphabetical
    ''' order of their upper-cased names, whatever order they were loaded in.
    ''' </summary>
    Public Property ListOfMeasurements As New SortedList(Of String, MindRayMeasurement)

    Public Property MyConfigFile As String
    Public Property MyUtilities As New UltraPortHL7Controller.HL7Utilities
    Public Property CreateRawOutputTxtFile As Boolean = False
    Public Property CreateInterimHL7Files As Boolean = False
    Public Property InterimFilesFolder As String = ""
    Public Property IPAddress As String = ""
    Public Property PortNumber As Integer = 0
    Public Property PollingInterval As Integer = 10
    Public Property SQLAPIKeyFile As String = ""
    Public Property MSH10Values As New List(Of String)
    Public Property ListenerPort As Integer = 62801
    ''' <summary>
    ''' Rebuilds the list from the table's default view, so any sort or row filter on that view
    ''' applies. The MEASUREMENT and ISENABLED columns must exist and convert to String and Boolean.
    ''' A later row whose name differs only in case from an earlier one is skipped, so the first row
    ''' wins.
    ''' </summary>
    Public Sub SetListOfMeasurements(ByVal dt As DataTable)
        ListOfMeasurements.Clear()
        With dt.DefaultView
            For x As Integer = 0 To .Count - 1
                Dim Meas As String = .Item(x).Item("MEASUREMENT")
                Dim IsReq As Boolean = .Item(x).Item("ISENABLED")
                Dim MM As New MindRayMeasurement(Meas, IsReq)
                With ListOfMeasurements
                    If .IndexOfKey(Meas.ToUpper) < 0 Then .Add(Meas.ToUpper, MM)
                End With
            Next
        End With
    End Sub
    ''' <summary>
    ''' For example, " 503, 204,,503 " gives 503 then 204. Entries are trimmed and upper-cased,
    ''' blanks are dropped, and duplicates are kept once in first-seen order. An empty string leaves
    ''' the list empty.
    ''' </summary>
    Public Sub SetMSH10Values(ByVal sVal As String)
        MSH10Values.Clear()
        If sVal.Length > 0 Then
            Dim arr() As String = sVal.Split(",")
            For x As Integer = 0 To arr.Count - 1
                If arr(x).Trim.Length > 0 Then
                    sVal = arr(x).Trim.ToUpper
                    If Not MSH10Values.Contains(sVal) Then MSH10Values.Add(sVal)
                End If
            Next
        End If
    End Sub
    Public Sub LoadData()
        Try
            ClearErrors()

            ' When the file is missing, the defaults are loaded but an error is still recorded, so
            ' LastError is not empty even though the settings are usable.
            If Not IO.File.Exists(MyConfigFile) Then
                LoadDefaultData()
                Call SetException("Default Data Loaded", "LoadData()", 666611)
                Exit Sub
            End If

            Dim strValue As String
            Dim xh As New HTXML
            Dim blnOK As Boolean = xh.OpenFromFile(MyConfigFile, True)

            ' If the file cannot be opened, every property keeps the value it had before this
            ' call.
            If Not blnOK Then
                Me.LastException.SetException(xh.LastException)
                Exit Sub
            End If
            Dim ndeX As Xml.XmlElement
            ndeX = xh.GetRootElement
            Me.IPAddress = xh.GetAttribute(ndeX, "IPADDRESS", "")
            ' The attribute text is converted implicitly to Integer or Boolean. Text that does not
            ' convert raises an exception, which is caught below, and properties read after that
            ' point keep their earlier values.
            Me.PortNumber = xh.GetAttribute(ndeX, "PORT", "0")
            Me.ListenerPort = xh.GetAttribute(ndeX, "LISTENERPORT", "0")
            Me.PollingInterval = xh.GetAttribute(ndeX, "INTERVAL", "11")
            Me.CreateRawOutputTxtFile = xh.GetAttribute(ndeX, "RAWOUTPUT", "True")
            Me.CreateInterimHL7Files = xh.GetAttribute(ndeX, "INTERIMFILES", "True")
            Me.InterimFilesFolder = xh.GetAttribute(ndeX, "INTERIMFOLDER", "")

            ' The root attributes are applied before this check. A root with no children therefore
            ' still sets the connection settings but loads no key file, MSH10 values or
            ' measurements.
            If Not ndeX.HasChildNodes Then
                Call SetException("Invalid XML Value...No Root Children", "LoadProfile()", 31002)
                Exit Sub
            End If

            Dim colNodes As Xml.XmlNodeList = ndeX.ChildNodes

            For x As Integer = 0 To colNodes.Count - 1
                ' Every child of the root must be an element. Any other node type fails this cast
                ' and ends the load in the catch block.
                Dim xn As Xml.XmlElement = CType(colNodes(x), Xml.XmlElement)
                ' Names match case-sensitively, and children with other names are ignored.
                Select Case xn.Name
                    Case "API"
                        Me.SQLAPIKeyFile = xh.GetAttribute(xn, "KEYFILE", "")
                    Case "MSH10"
                        ' The parsing matches SetMSH10Values, but values are appended to the
                        ' existing list without clearing it first.
                        strValue = xh.GetAttribute(xn, "MSHVALUES", "")
                        If strValue.Length > 0 Then
                            Dim arr() As String = strValue.Split(",")
                            For y As Integer = 0 To arr.Count - 1
                                If arr(y).Trim.Length > 0 Then
                                    strValue = arr(y).Trim.ToUpper
                                    If Not Me.MSH10Values.Contains(strValue) Then Me.MSH10Values.Add(strValue)
                                End If
                            Next

                        End If

                    Case "MEASUREMENTS"
                        If xn.HasChildNodes Then
                            Dim colNodesItems As Xml.XmlNodeList = xn.ChildNodes
                            For y As Integer = 0 To colNodesItems.Count - 1
                                ' Every child of MEASUREMENTS is read whatever its element name. A
                                ' missing REQUIRED attribute means True, whereas LoadDefaultData
                                ' marks its defaults as not required.
                                strValue = xh.GetAttribute(colNodesItems(y), "VALUE", "")
                                Dim blnRequired As Boolean = xh.GetAttribute(colNodesItems(y), "REQUIRED", "True")

                                With Me.ListOfMeasurements
                                    ' Only the key is upper-cased. The measurement keeps its
                                    ' original spelling, and that spelling is what XMLValue writes
                                    ' back.
                                    If .IndexOfKey(strValue.ToUpper) < 0 Then
                                        ListOfMeasurements.Add(strValue.ToUpper, New MindRayMeasurement(strValue, blnRequired))
                                    End If

                                End With
                            Next
                        End If
                End Select
            Next
            xh = Nothing

        Catch ex As Exception
            Call SetException(ex.Message, "LoadProfile()", 43009)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the XML from the current properties on every read. The root carries the connection
    ''' and output attributes, followed by API, MSH10 and MEASUREMENTS children with one ITEM per
    ''' measurement, matching what LoadData parses.
    ''' </summary>
    Public ReadOnly Property XMLValue As String
        Get
            Dim xh As HTXML = New HTXML
            Dim strX As String = "<UltraPortCalviRex></UltraPortCalviRex>"
            With xh
                .OpenFromString(strX)
                Dim ndeX As Xml.XmlElement = .GetRootElement
                .SetAttribute(ndeX, "IPADDRESS", IPAddress)

                .SetAttribute(ndeX, "PORT", PortNumber.ToString)
                .SetAttribute(ndeX, "LISTENERPORT", ListenerPort.ToString)
                .SetAttribute(ndeX, "INTERVAL", PollingInterval.ToString)

                ' Booleans are written as "True" or "False", which LoadData converts back on the
                ' next load.
                .SetAttribute(ndeX, "RAWOUTPUT", CreateRawOutputTxtFile.ToString)
                .SetAttribute(ndeX, "INTERIMFILES", CreateInterimHL7Files.ToString)
                .SetAttribute(ndeX, "INTERIMFOLDER", InterimFilesFolder)

                strX = "<API></API>"
                Dim ndeY As Xml.XmlElement = .XMLAddChildNode(ndeX, strX, -1)
                .SetAttribute(ndeY, "KEYFILE", SQLAPIKeyFile)

                strX = "<MSH10></MSH10>"
                ndeY = .XMLAddChildNode(ndeX, strX, -1)
                ' The values are joined with commas, matching the split in LoadData.
                .SetAttribute(ndeY, "MSHVALUES", MSH10ValueString)

                strX = "<MEASUREMENTS></MEASUREMENTS>"
                ndeY = .XMLAddChildNode(ndeX, strX, -1)
                For x As Integer = 0 To ListOfMeasurements.Count - 1
                    Dim MM As MindRayMeasurement = ListOfMeasurements(ListOfMeasurements.Keys(x))
                    strX = "<ITEM></ITEM>"
                    Dim ndeZ As Xml.XmlElement = .XMLAddChildNode(ndeY, strX, -1)
                    .SetAttribute(ndeZ, "VALUE", MM.MeasurementName)
                    .SetAttribute(ndeZ, "REQUIRED", MM.IsRequired.ToString)
                Next

            End With
            Return xh.XML
        End Get
    End Property

    ''' <summary>
    ''' Collects every problem rather than stopping at the first, so the one recorded message lists
    ''' them all, one per line. Returns True only when none were found.
    ''' </summary>
    Public Function Validate() As Boolean
        Try
            Dim sb As New System.Text.StringBuilder("")
            If Not Me.SQLAPIKeyFile.Length > 0 Then
                sb.AppendLine("The SQL Schema Engine API Key file is required")
            End If

            If Not Me.IPAddress.Length > 0 Then

                sb.AppendLine("The IP address for the MindRay monitor is required.")
            Else
                If Not MyUtilities.ValidTCPIPAddress(Me.IPAddress) Then
                    sb.AppendLine("Invalid TCP/IP address format.")
                End If
            End If


            If Not MyUtilities.ValidPortNumber(ListenerPort) Then
                sb.AppendLine("Invalid SQL Engine Listener port #")
            End If
            If Not MyUtilities.ValidPortNumber(Me.PortNumber) Then
                sb.AppendLine("Invalid MindRay Monitor port #")
            End If
            ' This comparison runs even when a port failed the checks above, so one bad value can
            ' produce more than one message.
            If Me.ListenerPort = Me.PortNumber Then
                sb.AppendLine("The MindRay Monitor port # cannot be the same as the SQL Engine Listener port #")

            End If

            ' The folder is only checked when interim files are enabled; otherwise its value is
            ' not examined.
            If CreateInterimHL7Files Then
                If Me.InterimFilesFolder.Length = 0 Then
                    sb.AppendLine("The Interim HL7 messages folder is required")
                Else
                    If Not IO.Directory.Exists(Me.InterimFilesFolder) Then
                        sb.AppendLine("Invalid Interim HL7 messages folder")
                    End If

                End If
            End If


            ' The required count is checked only for a non-empty list, so an empty list yields one
            ' message, not two.
            If MeasurementCount = 0 Then
                sb.AppendLine("At least 1 measurement is required to produce HL7 messages.")
            Else
                If RequiredMeasurementCount = 0 Then
                    sb.AppendLine("At least 1 REQUIRED measurement is required to produce HL7 messages.")
                End If
            End If

            If MSH10Values.Count = 0 Then
                sb.AppendLine("You must have at least ONE MSH10 value.")
            End If
            Dim strX As String = sb.ToString
            If strX.Length = 0 Then
                Return True
            Else
                Call SetException(strX, "Validate()", 34001)
                Return False
            End If

        Catch ex As Exception
            Call SetException(ex.Message, "Validate()", 54009)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Opens the key file through the schema engine's key reader. It returns True only when the
    ''' file is readable and the reader reports no error; otherwise the reader's own message is
    ''' recorded.
    ''' </summary>
    Public Function VerifyAPIKey() As Boolean
        Try
            Call ClearErrors()
            Dim aKey As New SchemaEngineAPI.APIKeyReader(SQLAPIKeyFile, New UltraPortCalviRex472.UltraPortHL7Controller(ACTIVATIONHANDLE))
            If Not aKey.IsReadable Then
                Call SetException(aKey.LastError, "VerifyAPIKeyFile()", 100324)
                Return False
            End If
            If aKey.IsError Then
                Call SetException(aKey.LastError, "VerifyAPIKeyFile()", 100433)
                Return False
            End If
            aKey = Nothing
            Return True
        Catch ex As Exception
            Call SetException(ex.Message, "VerifyAPIKey", 34343)
            Return False
        End Try
    End Function
    Public ReadOnly Property MeasurementCount As Integer
        Get
            Return ListOfMeasurements.Count
        End Get
    End Property
    ''' <summary>
    ''' Counts the entries flagged as required. The default list gives 0, so Validate fails until at
    ''' least one measurement is marked required.
    ''' </summary>
    Public ReadOnly Property RequiredMeasurementCount As Integer
        Get
            If MeasurementCount = 0 Then
                Return 0
            Else
                Dim nCountReq As Integer = 0
                Dim x As Integer = 0
                With ListOfMeasurements
                    For x = 0 To .Count - 1
                        If .Values(x).IsRequired Then nCountReq += 1
                    Next
                End With
                Return nCountReq
            End If
        End Get
    End Property

        ''' <summary>
        ''' With blnValidate set, invalid settings stop the save before anything is written; without
        ''' it, whatever is currently held is saved. The XMLValue text is parsed into a new HTXML
        ''' object so that object can write the file.
        ''' </summary>
        Public Function SaveConfiguration(Optional blnValidate As Boolean = False) As Boolean
            Try
                Call ClearErrors()

                If blnValidate Then
                    If Not Validate() Then Return False
                End If

                Dim xh As HTXML = New HTXML
                If Not xh.OpenFromString(XMLValue) Then
                    LastException.SetException(xh.LastException)
                    Return False
                End If


                If Not xh.Save(MyConfigFile, True) Then
                    LastException.SetException(xh.LastException)
                    Return False
                End If

                xh = Nothing
                Return True
            Catch ex As Exception
                Call SetException(ex.Message, "SaveConfig()", 401239)

                Return False
            End Try
    End Function

    ''' <summary>
    ''' Resets the lists to the eight default measurements, all not required, and the two MSH10
    ''' values. InterimFilesFolder keeps its current value. These defaults fail Validate until an IP
    ''' address, a key file and a required measurement are set.
    ''' </summary>
    Private Sub LoadDefaultData()
        ListOfMeasurements.Clear()
        MSH10Values.Clear()

        Dim x As Integer

        Dim aList As List(Of String) = DefaultItemsICareAbout()
        MSH10Values.Add("503")
        MSH10Values.Add("204")
        For x = 0 To aList.Count - 1
            ListOfMeasurements.Add(aList(x).ToUpper, New MindRayMeasurement(aList(x), False))
        Next

        CreateRawOutputTxtFile = False
        CreateInterimHL7Files = False
        Me.IPAddress = ""
        Me.PortNumber = 4601
        Me.ListenerPort = 62801
        Me.PollingInterval = 10
        Me.SQLAPIKeyFile = ""

    End Sub
    ''' <summary>
    ''' Joins the trimmed, non-empty values, putting a comma before each value after the first. For
    ''' example, 503, a blank and 204 give "503,204".
    ''' </summary>
    Public ReadOnly Property MSH10ValueString As String
        Get
            Dim sb As New System.Text.StringBuilder("")
            Dim nCt As Integer
            Dim blnHasVal As Boolean = False
            For nCt = 0 To Me.MSH10Values.Count - 1
                Dim s As String = Me.MSH10Values(nCt).Trim
                If s.Length > 0 Then
                    If blnHasVal Then
                        sb.Append(",")
                        sb.Append(s)
                    Else
                        blnHasVal = True
                        sb.Append(s)
                    End If
                End If
            Next
            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Names are stored as written here and keyed in upper case by LoadDefaultData.
    ''' </summary>
    Private Function DefaultItemsICareAbout() As List(Of String)
        Dim aList As New List(Of String)
        aList.Add("HR")
        aList.Add("SpO2")
        aList.Add("PR")
        aList.Add("Sys")
        aList.Add("Mean")
        aList.Add("Dia")
        aList.Add("EtCO2")
        aList.Add("awRR")

        Return aList

    End Function
End Class
