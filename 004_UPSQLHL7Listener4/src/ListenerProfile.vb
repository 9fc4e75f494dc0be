' Holds one listener profile's settings, its runtime traffic statistics and its last recorded
' error, and can write those settings out as a PROFILE XML element. The statistics come from a
' daily traffic log file whose path is built from TrafficLogFolder, ProfileShortName and the
' current date, so RefreshStatistics only ever looks at today's file. Helper failures are stored
' in LastException instead of being thrown, and callers read them back through LastError. Each
' instance creates its own HL7 controller from ListenerEXMain.ACTIVATIONHANDLE, which supplies
' both the XML document and the API key reader.
Imports System.IO
Imports System.Xml
Imports UltraPortHL7FW462

Class ListenerProfile
    Public Property LastException As New HL7Exception
    Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Records the error in LastException, and swallows any exception raised while recording it, so
    ''' reporting an error never throws back to the caller.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String,
                             Optional ByVal strErrorMethod As String = "",
                             Optional ByVal nErrorNumber As Integer = 0)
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
    'Runtime statistics
    Public Property Stats_TrafficLogLines As Integer = 0
    Public Property Stats_FilesWaiting As Integer = 0
    Public Property Stats_LastTrafficString As String = ""
    ReadOnly Property Stats_LogFileTitle As String
        Get
            ' Produces "Traffic.<short name>.<yyyyMMdd>.txt" from the current date, so the name
            ' changes at midnight and the statistics switch to a new file.
            Return "Traffic." & ProfileShortName & "." & Date.Now.ToString("yyyyMMdd") & ".txt"
        End Get
    End Property
    ReadOnly Property Stats_LogFileName As String
        Get
            ' The folder and file title are joined with no separator, so TrafficLogFolder must
            ' already end with a path separator for the file to land inside that folder.
            Return TrafficLogFolder & Stats_LogFileTitle
        End Get
    End Property
    ''' <summary>
    ''' Starts fifty years in the past, so a new profile reads as never updated until
    ''' ClearStatistics or RefreshStatistics runs.
    ''' </summary>
    Public Property Stats_LastUpdated As Date = Date.Now.AddYears(-50)
    ''' <summary>
    ''' "Unknown" shows that the log file has not been read since the reset, which is different from
    ''' the "No Traffic Today" result of a refresh.
    ''' </summary>
    Sub ClearStatistics()
        Stats_LastUpdated = Date.Now
        Try
            Stats_FilesWaiting = 0
            Stats_LastTrafficString = "Unknown"
            Stats_TrafficLogLines = 0
        Catch ex As Exception

        End Try
    End Sub
    ReadOnly Property Stats_HasTrafficWaiting As Boolean
        Get
            ' Any non-zero count, including a negative one, reports traffic as waiting.
            Return Stats_FilesWaiting <> 0
        End Get
    End Property
    ''' <summary>
    ''' Stats_FilesWaiting is set to 0 here and nothing in this method raises it again, so
    ''' Stats_HasTrafficWaiting is False after every refresh. Exceptions are swallowed, so fields
    ''' set before a failure keep their new values and the rest keep their old ones.
    ''' </summary>
    Sub RefreshStatistics()
        Stats_LastUpdated = Date.Now
        Try
            Dim myUtils As New UltraPortHL7Controller.HL7Utilities
            Stats_FilesWaiting = 0
            'Latest traffic string
            Dim strFileName As String = Stats_LogFileName
            If File.Exists(strFileName) Then
                ' The file's timestamp stands for the time of the latest traffic, because each new
                ' entry updates the file.
                Dim dtFileTimeStamp As DateTime = FileSystem.FileDateTime(strFileName)
                Stats_TrafficLogLines = myUtils.CountLinesInTextFile(strFileName)
                ' The result reads as "<short date> @ <long time> [N entries]", using the current
                ' culture's date and time formats.
                Stats_LastTrafficString = dtFileTimeStamp.ToShortDateString & " @ " & dtFileTimeStamp.ToLongTimeString & " [" & Stats_TrafficLogLines.ToString & " entries]"
            Else
                ' A missing file for today is treated as no traffic, not as an error.
                Stats_LastTrafficString = "No Traffic Today"
                Stats_TrafficLogLines = 0
            End If
            myUtils = Nothing
        Catch ex As Exception

        End Try
    End Sub
    'Profile Launch control
    Public Property ServiceInstance As Integer = 1
    'Misc settings
    Public Property KeepTrafficLog As Boolean = False
    Public Property LogLevel As Integer = 0
    Public Property KeepLogsForDays As Integer = 30
    Public Property IncludeMessageIDInACKS As Boolean = False
    Public Property SystemLogsFolder As String = ""
    Public Property UseMsgEventInNak As Boolean = False
    Public Property UseMSH10InACK As Integer = 0
    Public Property UserNotes As String = ""
    'Message Segmentation settings
    Public Property IsEnabled As Boolean = False
    Public Property BOMString As String = ""
    Public Property EOMString As String = ""
    Public Property SOMString As String = ""
    Public Property APIKeyFile As String = ""
    ''' <summary>
    ''' A new key reader is built on every read. Failures come back as display text instead of being
    ''' thrown, so callers can show the result directly.
    ''' </summary>
    ReadOnly Property SchemaName As String
        Get
            Try
                Dim reader As New SchemaEngineAPI.APIKeyReader(APIKeyFile, MyHL7Controller)
                If reader.IsReadable = False Then Return "API Key File Error..."
                Return "[" & reader.SchemaPrefix & "] " & reader.ProfileName
            Catch ex As Exception
                Return ex.Message
            End Try
        End Get
    End Property
    'HL7 Validation settings
    Public Property MSHValidation As Boolean = False
    Public Property MSHValidationXML As String = ""
    'System Tracking
    Public Property LastModified As DateTime = Date.Now
    ''' <summary>
    ''' Initialised with the instance, so every profile object holds its own controller for XML
    ''' documents and key reading.
    ''' </summary>
    Private MyHL7Controller As New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE)
    'Profile info
    Public Property HL7PortNumber As Integer = 0
    Public Property ProfileName As String = ""
    Public Property RunStoredProcedure As Boolean = False
    Public Property StoredProcedureName As String = ""
    Public Property ProfileShortName As String = ""
    Public Property EnableDebugLogging As Boolean = False
    Public Property ProfileID As String = ""
    Public Property GovernorWait As Integer = 0
    'Acknowledgement settings
    Public Property UseCACEAcks As Boolean = False
    Public Property UseIdleTimeOut As Boolean = False
    Public Property IdleTimeOutMinutes As Integer = 60
    Public Property TrafficLogFolder As String = ""
    Public Property AckType As ListenerEXMain.WaitForAckTypeEnum = ListenerEXMain.WaitForAckTypeEnum.enAutomatic
    'Helpers
    Function XMLValue() As String
        ' Starts from an empty PROFILE element and adds each setting as an attribute. Booleans are
        ' written with ToString, so they appear as "True" or "False".
        Dim MyHTXML As HTXML = MyHL7Controller.NewHTXMLDocument
        Dim strDefaultXML As String = "<PROFILE></PROFILE>"
        MyHTXML.OpenFromString(strDefaultXML)
        Dim rootElement As XmlElement = MyHTXML.GetRootElement()
        'PROFILE:
        MyHTXML.SetAttribute(rootElement, "PROFILEID", Me.ProfileID)
        MyHTXML.SetAttribute(rootElement, "PROFILEENABLED", Me.IsEnabled.ToString)
        MyHTXML.SetAttribute(rootElement, "PROFILENAME", Me.ProfileName)
        MyHTXML.SetAttribute(rootElement, "SHORTNAME", Me.ProfileShortName)
        MyHTXML.SetAttribute(rootElement, "HL7PORTNUMBER", Me.HL7PortNumber.ToString)
        MyHTXML.SetAttribute(rootElement, "APIKEYFILE", Me.APIKeyFile)
        ' The enum is stored as its integer value, not its name.
        MyHTXML.SetAttribute(rootElement, "ACKTYPE", CInt(Me.AckType).ToString)
        MyHTXML.SetAttribute(rootElement, "SERVICEINSTANCE", ServiceInstance.ToString)
        MyHTXML.SetAttribute(rootElement, "BOM", Me.BOMString)
        MyHTXML.SetAttribute(rootElement, "EOM", Me.EOMString)
        ' SOMString is saved under the SEGMENTDELIMITER attribute rather than under a name taken
        ' from the property.
        MyHTXML.SetAttribute(rootElement, "SEGMENTDELIMITER", Me.SOMString)
        MyHTXML.SetAttribute(rootElement, "GOVERNORWAIT", Me.GovernorWait.ToString)
        MyHTXML.SetAttribute(rootElement, "USECACE", Me.UseCACEAcks.ToString)
        MyHTXML.SetAttribute(rootElement, "USEIDLETIMEOUT", Me.UseIdleTimeOut.ToString)
        MyHTXML.SetAttribute(rootElement, "IDLETIMEOUT", Me.IdleTimeOutMinutes.ToString)
        MyHTXML.SetAttribute(rootElement, "USEMSGEVENTINNAK", Me.UseMsgEventInNak.ToString)
        MyHTXML.SetAttribute(rootElement, "USEMSH10INACK", Me.UseMSH10InACK.ToString)
        MyHTXML.SetAttribute(rootElement, "USEMESSAGEIDINACK", Me.IncludeMessageIDInACKS.ToString)
        MyHTXML.SetAttribute(rootElement, "ENABLEDEBUGLOGGING", Me.EnableDebugLogging.ToString)
        MyHTXML.SetAttribute(rootElement, "RUNSTOREDPROCEDURE", Me.RunStoredProcedure.ToString)
        MyHTXML.SetAttribute(rootElement, "PROCEDURENAME", Me.StoredProcedureName)
        MyHTXML.SetAttribute(rootElement, "MSHVALIDATION", Me.MSHValidation.ToString)
        MyHTXML.SetAttribute(rootElement, "VALIDATIONXML", Me.MSHValidationXML)
        MyHTXML.SetAttribute(rootElement, "USERNOTES", Me.UserNotes)
        Return MyHTXML.XML
    End Function
    ''' <summary>
    ''' Returns True at once if the folder exists. Otherwise it creates the folder, and on failure
    ''' records a numbered error in LastException and returns False instead of throwing.
    ''' </summary>
    Private Function CreateAFolder(strFolder As String) As Boolean
        Try
            If Directory.Exists(strFolder) Then Return True
            If Directory.CreateDirectory(strFolder).Exists = False Then
                SetException("Error creating folder [" & strFolder & "]", "CreateAFolder()", 588931)
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            SetException(ex.Message, "CreateAFolder()", 1004398)
            Return False
        End Try
    End Function
End Class
