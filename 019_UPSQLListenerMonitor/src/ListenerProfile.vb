' Holds one listener's settings and runtime status for the monitor, writes the settings out as a
' PROFILE XML element, and derives traffic statistics from today's traffic log file. Helper
' failures are recorded in LastException instead of being thrown, and can be read back through
' LastError. The traffic log path is built from TrafficLogFolder and ProfileShortName, so both
' must be set before RefreshStatistics gives meaningful results.
Imports System.Xml

Friend Class ListenerProfile
    Public Property LastException As New UltraPortHL7FW462.HL7Exception

    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any exception raised while recording the error is swallowed, so reporting a failure never
    ''' throws to the caller.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch e As Exception
        End Try
    End Sub
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Public Property LastConnectionTestResultMessage As String = ""
    Public Property TreeParentNode As TreeNode
    ''' <summary>
    ''' Starts one year before construction, so it is older than any status update stamped
    ''' afterwards.
    ''' </summary>
    Public Property LastUpdatedOnlineStatus As Date = Date.Now.AddYears(-1)
    Public Property Stats_TrafficLogLines As Integer = 0
    Public Property Stats_FilesWaiting As Integer = 0
    Public Property Stats_LastTrafficString As String = ""
    ReadOnly Property Stats_LogFileTitle As String
        Get
            ' The name changes at local midnight. For example, a short name "ADT" gives
            ' "Traffic.ADT.", then the eight-digit current date, then ".txt".
            Return "Traffic." & ProfileShortName & "." & Date.Now.ToString("yyyyMMdd") & ".txt"
        End Get
    End Property
    ReadOnly Property Stats_LogFileName As String
        Get
            ' This is plain concatenation with no separator added, so TrafficLogFolder must end
            ' with a path separator or the title is joined onto the folder name.
            Return TrafficLogFolder & Stats_LogFileTitle
        End Get
    End Property
    Public Property Stats_LastUpdated As Date = Date.Now.AddYears(-50)
    ''' <summary>
    ''' Stamps the update time first, then marks traffic as "Unknown" rather than "No Traffic
    ''' Today", because nothing has been read yet.
    ''' </summary>
    Public Sub ClearStatistics()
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
            ' Any nonzero count counts as waiting, including a negative one.
            Return Stats_FilesWaiting <> 0
        End Get
    End Property
    ''' <summary>
    ''' Stats_FilesWaiting is reset to zero here and never recounted, so after a refresh
    ''' Stats_HasTrafficWaiting is False. Any exception is swallowed, which can leave the fields
    ''' only partly updated.
    ''' </summary>
    Public Sub  RefreshStatistics()
        Stats_LastUpdated = Date.Now
        Try
            Dim utils As New UltraPortHL7FW462.UltraPortHL7Controller.HL7Utilities
            Stats_FilesWaiting = 0
            Dim strLogFile As String = Stats_LogFileName
            If IO.File.Exists(strLogFile) Then
                ' FileDateTime reports when the file was created or last modified.
                Dim tsCreated As Date = FileDateTime(strLogFile)
                Stats_TrafficLogLines = utils.CountLinesInTextFile(strLogFile)
                ' For example, a 12-line log produces the short date, " @ ", the long time and "
                ' [12 entries]".
                Stats_LastTrafficString = tsCreated.ToShortDateString & " @ " & tsCreated.ToLongTimeString & " [" & Stats_TrafficLogLines.ToString & " entries]"
            Else
                Stats_LastTrafficString = "No Traffic Today"
                Stats_TrafficLogLines = 0
            End If
            utils = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Public Property OnlineStatus As ListenerOnlineState = ListenerOnlineState.enUnknown

    ''' <summary>
    ''' Each profile builds its own controller from ACTIVATIONHANDLE. SchemaName and XMLValue depend
    ''' on it.
    ''' </summary>
    Private MyHL7Controller As New UltraPortHL7FW462.UltraPortHL7Controller(ACTIVATIONHANDLE)

    #Region "Properties"
    Public Property ServiceInstance As Integer = 1
    Public Property KeepTrafficLog As Boolean = False
    Public Property LogLevel As Integer = 0
    Public Property KeepLogsForDays As Integer = 30
    Public Property IncludeMessageIDInACKS As Boolean = False
    Public Property SystemLogsFolder As String = ""
    Public Property UseMsgEventInNak As Boolean = False
    Public Property UseMSH10InACK As Integer = 0
    Public Property UserNotes As String = ""
    Public Property IsEnabled As Boolean = False
    Public Property BOMString As String = ""
    Public Property EOMString As String = ""
    Public Property SOMString As String = ""
    Public Property APIKeyFile As String = ""
    ''' <summary>
    ''' The key file is read again on every access. On failure this returns text instead of
    ''' throwing: either the fixed error string or the exception message.
    ''' </summary>
    ReadOnly Property SchemaName As String
        Get
            Try
                Dim rdr As New SchemaEngineAPI.APIKeyReader(APIKeyFile, MyHL7Controller)
                If rdr.IsReadable = False Then
                    Return "API Key File Error..."
                Else
                    Return "[" & rdr.SchemaPrefix & "] " & rdr.ProfileName
                End If
            Catch ex As Exception
                Return ex.Message
            End Try
        End Get
    End Property
    Public Property MSHValidation As Boolean = False
    Public Property MSHValidationXML As String = ""
    Public Property LastModified As Date = Date.Now
    Public Property HL7PortNumber As Integer = 0
    Public Property ProfileName As String = ""
    Public Property RunStoredProcedure As Boolean = False
    Public Property StoredProcedureName As String = ""
    Public Property ProfileShortName As String = ""
    Public Property EnableDebugLogging As Boolean = False
    Public Property ProfileID As String = ""
    Public Property GovernorWait As Integer = 0
    Public Property UseCACEAcks As Boolean = False
    Public Property UseIdleTimeOut As Boolean = False
    Public Property IdleTimeOutMinutes As Integer = 60
    Public Property TrafficLogFolder As String = ""
    #End Region

    ''' <summary>
    ''' Booleans are written as "True" or "False" through ToString, and SOMString is stored under
    ''' SEGMENTDELIMITER. Only the attributes listed are written, so settings such as LogLevel,
    ''' KeepLogsForDays, KeepTrafficLog, SystemLogsFolder and TrafficLogFolder are not in the
    ''' output.
    ''' </summary>
    Public Function XMLValue() As String
        Dim htx As UltraPortHL7FW462.HTXML = MyHL7Controller.NewHTXMLDocument
        Dim xmlSelf As String = "<PROFILE></PROFILE>"
        htx.OpenFromString(xmlSelf)
        Dim elemProfile As XmlElement = htx.GetRootElement
        htx.SetAttribute(elemProfile, "PROFILEID", ProfileID)
        htx.SetAttribute(elemProfile, "PROFILEENABLED", IsEnabled.ToString)
        htx.SetAttribute(elemProfile, "PROFILENAME", ProfileName)
        htx.SetAttribute(elemProfile, "SHORTNAME", ProfileShortName)
        htx.SetAttribute(elemProfile, "HL7PORTNUMBER", HL7PortNumber.ToString)
        htx.SetAttribute(elemProfile, "APIKEYFILE", APIKeyFile)
        htx.SetAttribute(elemProfile, "SERVICEINSTANCE", ServiceInstance.ToString)
        htx.SetAttribute(elemProfile, "BOM", BOMString)
        htx.SetAttribute(elemProfile, "EOM", EOMString)
        htx.SetAttribute(elemProfile, "SEGMENTDELIMITER", SOMString)
        htx.SetAttribute(elemProfile, "GOVERNORWAIT", GovernorWait.ToString)
        htx.SetAttribute(elemProfile, "USECACE", UseCACEAcks.ToString)
        htx.SetAttribute(elemProfile, "USEIDLETIMEOUT", UseIdleTimeOut.ToString)
        htx.SetAttribute(elemProfile, "IDLETIMEOUT", IdleTimeOutMinutes.ToString)
        htx.SetAttribute(elemProfile, "USEMSGEVENTINNAK", UseMsgEventInNak.ToString)
        htx.SetAttribute(elemProfile, "USEMSH10INACK", UseMSH10InACK.ToString)
        htx.SetAttribute(elemProfile, "USEMESSAGEIDINACK", IncludeMessageIDInACKS.ToString)
        htx.SetAttribute(elemProfile, "ENABLEDEBUGLOGGING", EnableDebugLogging.ToString)
        htx.SetAttribute(elemProfile, "RUNSTOREDPROCEDURE", RunStoredProcedure.ToString)
        htx.SetAttribute(elemProfile, "PROCEDURENAME", StoredProcedureName)
        htx.SetAttribute(elemProfile, "MSHVALIDATION", MSHValidation.ToString)
        htx.SetAttribute(elemProfile, "VALIDATIONXML", MSHValidationXML)
        htx.SetAttribute(elemProfile, "USERNOTES", UserNotes)
        Return htx.XML
    End Function

    ''' <summary>
    ''' Returns True when the folder already exists or is created. On failure it returns False and
    ''' sets LastException: 588931 when the folder does not exist after creation, and 1004398 when
    ''' an exception is raised.
    ''' </summary>
    Private Function CreateAFolder(strFolder As String) As Boolean
        Try
            If IO.Directory.Exists(strFolder) Then
                Return True
            End If
            ' CreateDirectory also creates any missing parent folders, so a nested path needs only
            ' this one call.
            If IO.Directory.CreateDirectory(strFolder).Exists = False Then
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
