' Loads HL7 listener profiles from an XML settings file into a SortedList keyed by ProfileID. It
' exposes them as lookups, filtered lists and DataTables, and writes them back to disk. Refresh,
' called at the end of both constructors, parses the file. ReloadFromFile builds a TreeView
' grouped by service instance and attaches each node to its profile, which TestConnectionState
' later restyles after probing the listener port. SaveSettingsToFile first copies the current file
' into a timestamped backup log, then writes XMLValue. Errors go into one shared LastException
' that many public methods clear on entry, so IsError and LastError must be read right after the
' call that failed.
Option Strict Off
Option Explicit On
Friend Class ListenerProfiles
    ''' <summary>
    ''' Holds the most recent recorded error. Both constructors create it before anything else,
    ''' because IsError, ClearErrors, LastError and SetException all dereference it.
    ''' </summary>
    Private _LastException As UltraPortHL7FW462.HL7Exception

    Public Property LastException() As UltraPortHL7FW462.HL7Exception
        Get
            Return _LastException
        End Get
        Set(ByVal value As UltraPortHL7FW462.HL7Exception)
            _LastException = value
        End Set
    End Property
    Public ReadOnly Property IsError() As Boolean
        Get
            ' Reports whatever the shared exception object holds, so a later call that runs
            ' ClearErrors resets it even if an earlier call failed.
            Return LastException.IsException
        End Get
    End Property
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Central error recorder used throughout the class. Any exception raised while recording is
    ''' swallowed, so a failure here never masks the caller's own return value.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)

        Catch e As Exception
        End Try
    End Sub
    Public ReadOnly Property LastError() As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Public ReadOnly Property IsLoaded() As Boolean
        Get
            ' Loaded simply means at least one profile is held. A settings file that parses
            ' correctly but contains no PROFILE elements therefore counts as not loaded, and
            ' callers such as GetProfileByGUID and TestConnectionState then bail out early.
            If _AllProfiles.Count > 0 Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Builds a table from OffLineProfiles using the blank profile schema. The column names here
    ''' differ only in case from those created in BlankProfilesDataTable, and DataRow lookup
    ''' resolves them without regard to case. Columns this getter does not set stay DBNull.
    ''' ConnectionState holds the numeric value of the ListenerOnlineState enum.
    ''' </summary>
    Public ReadOnly Property OffLineProfilesTable() As DataTable
        Get
            Dim T As DataTable
            Dim R As DataRow
            T = BlankProfilesDataTable()

            Dim LP As SortedList(Of String, ListenerProfile)
            LP = OffLineProfiles
            Dim nIndex As Integer = 0
            With LP
                ' With no offline profiles the table is returned empty, with its schema but no
                ' rows.
                If .Count = 0 Then Return T
                For nIndex = 0 To .Count - 1
                    Dim LPItem As ListenerProfile = .Item(.Keys(nIndex))
                    R = T.NewRow
                    R("ProfileID") = LPItem.ProfileID
                    R("ProfileName") = LPItem.ProfileName
                    R("PortNumber") = LPItem.HL7PortNumber
                    R("ServiceInstance") = LPItem.ServiceInstance
                    R("IsEnabled") = LPItem.IsEnabled
                    R("ConnectionState") = CInt(LPItem.OnlineStatus)
                    T.Rows.Add(R)
                Next
                ' Marks the added rows as Unchanged, so a consumer that inspects row state sees no
                ' pending edits.
                T.AcceptChanges()
            End With
            Return T
        End Get
    End Property
    ''' <summary>
    ''' Returns a new list on each call, so callers can change it without touching _AllProfiles. A
    ''' profile counts as offline when it is enabled and its status is anything other than enOnline,
    ''' which includes enUnknown. Every profile starts as enUnknown after Refresh, so before any
    ''' connection test every enabled profile is listed here.
    ''' </summary>
    Public ReadOnly Property OffLineProfiles() As SortedList(Of String, ListenerProfile)
        Get
            Dim R As SortedList(Of String, ListenerProfile)
            R = New SortedList(Of String, ListenerProfile)
            If Not IsLoaded Then Return R
            With _AllProfiles
                For nIndex As Integer = 0 To .Keys.Count - 1
                    Dim LP As ListenerProfile = .Item(.Keys(nIndex))
                    If LP.IsEnabled AndAlso LP.OnlineStatus <> ListenerOnlineState.enOnline Then
                        R.Add(LP.ProfileID, LP)
                    End If
                Next
            End With
            Return R
        End Get
    End Property
    ''' <summary>
    ''' A ProfileID that is not in the collection makes the indexer throw, and that case is reported
    ''' as enUnknown rather than as an error.
    ''' </summary>
    Public Function GetConnectionState(ByVal strItemGUID As String) As ListenerOnlineState
        Try
            Return _AllProfiles.Item(strItemGUID).OnlineStatus
        Catch e As Exception
            Return ListenerOnlineState.enUnknown
        End Try
    End Function
    ''' <summary>
    ''' Probes the profile's port and writes the outcome back onto the profile and its tree node.
    ''' The return value only says whether the probe ran, not whether the listener is up; the result
    ''' itself is in OnlineStatus. TreeParentNode is assigned in ReloadFromFile, so that method must
    ''' run first. Otherwise the node access throws, and the method records an error and returns
    ''' False.
    ''' </summary>
    Public Function TestConnectionState(ByVal strItemGUID As String) As Boolean
        Try
            If Not IsLoaded Then Return False
            ClearErrors()
            Dim oRouter As UltraPortHL7FW462.HL7Router = MyHL7Controller.NewHL7Router()
            ' A 50 ms connection timeout keeps a probe of a dead port from stalling the caller for
            ' long.
            oRouter.ConnectionTimeoutMS = 50
            Dim LP As ListenerProfile = _AllProfiles.Item(strItemGUID)
            Dim bRes As Boolean = oRouter.TestConnection(LP.HL7PortNumber)
            ' The timestamp is set whether or not the probe succeeds, so it records the last
            ' attempt rather than the last success.
            LP.LastUpdatedOnlineStatus = Date.Now
            With oRouter
                ' There are three outcomes. A router exception gives enUnknown with a
                ' question-mark icon and the exception text as the message. A successful connect
                ' gives enOnline with black text. A refused connect gives enOffline with a hand
                ' icon. Only the online case resets the node colour to black.
                If .LastException.IsException Then
                    LP.LastConnectionTestResultMessage = .LastException.ExceptionMessage
                    LP.TreeParentNode.ImageKey = "IMAGELIST_QUESTIONMARK"
                    LP.TreeParentNode.SelectedImageKey = LP.TreeParentNode.ImageKey
                    LP.TreeParentNode.ForeColor = Color.Red
                    LP.OnlineStatus = ListenerOnlineState.enUnknown
                Else
                    If bRes Then
                        LP.LastConnectionTestResultMessage = "Listener is online"
                        LP.TreeParentNode.ImageKey = "IMAGELIST_LISTENER"
                        LP.TreeParentNode.SelectedImageKey = LP.TreeParentNode.ImageKey
                        LP.TreeParentNode.ForeColor = Color.Black
                        LP.OnlineStatus = ListenerOnlineState.enOnline
                    Else
                        LP.LastConnectionTestResultMessage = "Listener is offline"
                        LP.TreeParentNode.ImageKey = "IMAGELIST_HAND"
                        LP.TreeParentNode.SelectedImageKey = LP.TreeParentNode.ImageKey
                        LP.TreeParentNode.ForeColor = Color.Red
                        LP.OnlineStatus = ListenerOnlineState.enOffline

                    End If
                End If
            End With
            ' The router is created fresh for each probe and cleared before returning. It is not
            ' cleared on the exception path.
            oRouter.Clear()
            oRouter = Nothing
            Return True
        Catch ex As Exception
            SetException(ex.Message, "TestConnectionState()", 665523)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the file on disk has a newer write time than the one captured by ReloadFromFile.
    ''' FileName starts as an empty string, so before ReloadFromFile has run GetLastWriteTime throws
    ''' and this property returns False.
    ''' </summary>
    Public ReadOnly Property ProfilesWereUpdated() As Boolean
        Get
            If Not IsLoaded Then Return False
            Try
                If Date.Compare(IO.File.GetLastWriteTime(FileName), Me.FileDateTime) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public Property LastUpdatedStatus() As Date
    Public Property FileName() As String
    Public Property FileDateTime() As Date
    Public Property MyXML() As UltraPortHL7FW462.HTXML
    ''' <summary>
    ''' Created by InitializeSchema. Its ProfileXML feeds MySchemaProfile.
    ''' </summary>
    Public MyKeyReader As SchemaEngineAPI.APIKeyReader
    ''' <summary>
    ''' Timestamped backup writer configured in InitBackUp. It stays Nothing if the log folder
    ''' cannot be created or CancelBackups has run, and DoBackUp then does nothing.
    ''' </summary>
    Private oProfileBackUp As UltraPortHL7FW462.UltraPortLogFile


    Private MyHL7Controller As UltraPortHL7FW462.UltraPortHL7Controller
    ''' <summary>
    ''' The single store of profiles, keyed and ordered by ProfileID. Every list, table, XML output
    ''' and tree in this class is derived from it.
    ''' </summary>
    Private _AllProfiles As SortedList(Of String, ListenerProfile)

    Public Property KeepTrafficLog() As Boolean
    Public Property TrafficLogFolder() As String
    Public Property LogLevel() As Integer
    Public Property KeepLogsForDays() As Integer
    Public Property SystemLogsFolder() As String
    Public Property ProfilesFileName() As String
    Public Property UseSingleCPU() As Boolean
    ''' <summary>
    ''' Stored as a plain integer so it round-trips through the PP attribute in the settings XML.
    ''' MyProcessPriorityClass maps it to a real priority class.
    ''' </summary>
    Friend Property IntProcessPriority() As Integer
    Public Property MySchemaProfile() As clsSchemaProfile
    ''' <summary>
    ''' Reads the API key or key file through the controller. If the reader reports it is
    ''' unreadable, its error details are copied into this class's LastException. On success the
    ''' schema profile is rebuilt from the reader's ProfileXML, replacing the empty one set in the
    ''' constructor.
    ''' </summary>
    Public Function InitializeSchema(ByVal APIKeyorFileName As String) As Boolean
        Try
            MyKeyReader = New SchemaEngineAPI.APIKeyReader(APIKeyorFileName, MyHL7Controller)
            With MyKeyReader
                If Not .IsReadable Then
                    SetException(.LastException.ExceptionMessage, .LastException.ExceptionMethod, .LastException.ExceptionNumber)
                    Return False
                End If
            End With
            MySchemaProfile = New clsSchemaProfile(MyKeyReader.ProfileXML)
            Return True
        Catch ex As Exception
            SetException(ex.Message, "InitializeSchema()", 433011)
            Return False
        End Try
    End Function
    Public ReadOnly Property MyProcessPriorityClass() As ProcessPriorityClass
        Get
            ' Maps 0 to 3 onto Normal, AboveNormal, High and RealTime. Any other value, including
            ' negative numbers or a bad PP value such as 7, falls back to Normal.
            Select Case Me.IntProcessPriority
                Case 0
                    Return ProcessPriorityClass.Normal
                Case 1
                    Return ProcessPriorityClass.AboveNormal
                Case 2
                    Return ProcessPriorityClass.High
                Case 3
                    Return ProcessPriorityClass.RealTime
                Case Else
                    Return ProcessPriorityClass.Normal
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Defaults are assigned first, and Refresh runs last so that values read from the file
    ''' overwrite them. If the file is missing or invalid, the defaults remain and the profile
    ''' collection stays empty.
    ''' </summary>
    Public Sub New(ByVal strProfilesFileName As String)
        LastException = New UltraPortHL7FW462.HL7Exception
        ' Placed one year in the past as the initial status-update time.
        LastUpdatedStatus = Date.Now.AddYears(-1)
        FileName = ""
        FileDateTime = Date.Now
        MyXML = Nothing
        oProfileBackUp = Nothing
        ' The controller must exist before the InstallationFolder lookup, InitBackUp and Refresh,
        ' since all three use it.
        MyHL7Controller = New UltraPortHL7FW462.UltraPortHL7Controller(modInternalUseOnly.ACTIVATIONHANDLE)
        _AllProfiles = New SortedList(Of String, ListenerProfile)
        KeepTrafficLog = False
        TrafficLogFolder = ""
        LogLevel = 1
        KeepLogsForDays = 30
        SystemLogsFolder = ""
        ProfilesFileName = ""
        UseSingleCPU = False
        IntProcessPriority = 0
        MySchemaProfile = New clsSchemaProfile
        SaveAcks = False
        ListenerVersionString = ""
        ProfilesFileName = strProfilesFileName
        ' The log folder is the installation folder joined with Logs by plain string
        ' concatenation.
        SystemLogsFolder = MyHL7Controller.Utilities.InstallationFolder & "Logs\"
        ' A failure to create the folder is ignored. The following Exists check then skips backup
        ' setup, so SaveSettingsToFile still works, only without backups.
        If Not System.IO.Directory.Exists(SystemLogsFolder) Then
            Try
                System.IO.Directory.CreateDirectory(SystemLogsFolder)
            Catch eDir As Exception
            End Try
        End If
        If System.IO.Directory.Exists(SystemLogsFolder) Then
            InitBackUp()
        End If
        Refresh()
    End Sub
    ''' <summary>
    ''' Same sequence as the other constructor, except the profiles file is the fixed
    ''' HL7SQL.Listener.Profiles.xml name in the installation folder.
    ''' </summary>
    Public Sub New()
        LastException = New UltraPortHL7FW462.HL7Exception
        LastUpdatedStatus = Date.Now.AddYears(-1)
        FileName = ""
        FileDateTime = Date.Now
        MyXML = Nothing
        oProfileBackUp = Nothing
        MyHL7Controller = New UltraPortHL7FW462.UltraPortHL7Controller(modInternalUseOnly.ACTIVATIONHANDLE)
        _AllProfiles = New SortedList(Of String, ListenerProfile)
        KeepTrafficLog = False
        TrafficLogFolder = ""
        LogLevel = 1
        KeepLogsForDays = 30
        SystemLogsFolder = ""
        ProfilesFileName = ""
        UseSingleCPU = False
        IntProcessPriority = 0
        MySchemaProfile = New clsSchemaProfile
        SaveAcks = False
        ListenerVersionString = ""
        ProfilesFileName = MyHL7Controller.Utilities.InstallationFolder & "HL7SQL.Listener.Profiles.xml"
        SystemLogsFolder = MyHL7Controller.Utilities.InstallationFolder & "Logs\"
        If Not System.IO.Directory.Exists(SystemLogsFolder) Then
            Try
                System.IO.Directory.CreateDirectory(SystemLogsFolder)
            Catch eDir As Exception
            End Try
        End If
        If System.IO.Directory.Exists(SystemLogsFolder) Then
            InitBackUp()
        End If
        Refresh()
    End Sub
    ''' <summary>
    ''' Defines the shared column schema used by every profile table in this class. The default view
    ''' is sorted by profile name, while the rows themselves are added in ProfileID order. On
    ''' failure it returns Nothing, and callers that add rows then throw.
    ''' </summary>
    Friend Function BlankProfilesDataTable() As DataTable
        Try
            Dim MyTable As New DataTable
            With MyTable
                .Columns.Add("ISENABLED", GetType(Boolean))
                .Columns.Add("PROFILENAME", GetType(String))
                .Columns.Add("SHORTNAME", GetType(String))
                .Columns.Add("PORTNUMBER", GetType(Integer))
                .Columns.Add("FILEEXTENSION", GetType(String))
                .Columns.Add("THROTTLE", GetType(Integer))
                .Columns.Add("DATAFOLDER", GetType(String))
                .Columns.Add("SERVICEINSTANCE", GetType(Integer))
                .Columns.Add("PROFILEID", GetType(String))
                ' ConnectionState is the one column not in upper case. Only OffLineProfilesTable
                ' fills it.
                .Columns.Add("ConnectionState", Type.GetType("System.Int32", True, True))
                .DefaultView.Sort = "PROFILENAME"
            End With
            Return MyTable
        Catch ex As Exception
            SetException(ex.Message, "BlankFolderDataTable()", 1004123)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' One row per profile, in ProfileID order. DATAFOLDER carries the profile's APIKeyFile and
    ''' FILEEXTENSION is always N/A. ReloadFromFile filters this table to build the tree. On any
    ''' exception a fresh empty table is returned and the error is recorded.
    ''' </summary>
    Public Function MakeProfilesDataTable() As DataTable
        Try
            ClearErrors()
            Dim I As Integer = 0
            Dim DT As DataTable
            DT = BlankProfilesDataTable()
            For I = 0 To _AllProfiles.Count - 1
                Dim DR As DataRow = DT.NewRow()
                With _AllProfiles.Values(I)
                    DR("ISENABLED") = .IsEnabled
                    DR("PROFILENAME") = .ProfileName
                    DR("SHORTNAME") = .ProfileShortName
                    DR("PORTNUMBER") = .HL7PortNumber
                    DR("FILEEXTENSION") = "N/A"
                    DR("THROTTLE") = .GovernorWait
                    DR("DATAFOLDER") = .APIKeyFile
                    DR("SERVICEINSTANCE") = .ServiceInstance
                    DR("PROFILEID") = .ProfileID
                    DT.Rows.Add(DR)
                End With
            Next
            ' AcceptChanges runs only when rows were added, leaving them Unchanged for binding
            ' code.
            If _AllProfiles.Count > 0 Then DT.AcceptChanges()
            Return DT
        Catch ex As Exception
            SetException(ex.Message, "ProfilesDataTable()", 343221)
            Return BlankProfilesDataTable()
        End Try
    End Function
    ''' <summary>
    ''' Despite the name, this overload does not filter. It tabulates every profile in the list it
    ''' is given, in list order, and puts SchemaName in the DATAFOLDER column.
    ''' </summary>
    Public Function EnabledProfilesDataTable(ByVal oListOfProfiles As List(Of ListenerProfile)) As DataTable
        Try
            ClearErrors()
            Dim I As Integer = 0
            Dim DT As DataTable
            DT = BlankProfilesDataTable()
            For I = 0 To oListOfProfiles.Count - 1
                With oListOfProfiles(I)
                    Dim DR As DataRow = DT.NewRow()
                    DR("ISENABLED") = .IsEnabled
                    DR("PROFILENAME") = .ProfileName
                    DR("SHORTNAME") = .ProfileShortName
                    DR("PORTNUMBER") = .HL7PortNumber
                    DR("FILEEXTENSION") = "N/A"
                    DR("THROTTLE") = .GovernorWait
                    DR("DATAFOLDER") = .SchemaName
                    DR("SERVICEINSTANCE") = .ServiceInstance
                    DR("PROFILEID") = .ProfileID
                    DT.Rows.Add(DR)
                End With
            Next
            If oListOfProfiles.Count > 0 Then DT.AcceptChanges()
            Return DT
        Catch ex As Exception
            SetException(ex.Message, "ProfilesDataTable()", 343221)
            Return BlankProfilesDataTable()
        End Try
    End Function
    ''' <summary>
    ''' Includes only enabled profiles. An instance of 0 means every service instance, otherwise
    ''' only that instance. For example, with intServiceInstance = 2, an enabled profile on instance
    ''' 1 is skipped. DATAFOLDER is always the literal Database here.
    ''' </summary>
    Public Function EnabledProfilesDataTable(Optional ByVal intServiceInstance As Integer = 0) As DataTable
        Try
            ClearErrors()
            Dim I As Integer = 0
            Dim DT As DataTable
            DT = BlankProfilesDataTable()
            For I = 0 To _AllProfiles.Count - 1
                With _AllProfiles.Values(I)
                    Dim DR As DataRow = DT.NewRow()
                    ' A row object is created for every profile, but only rows that pass the
                    ' filter are added to the table.
                    If .IsEnabled AndAlso ((intServiceInstance = 0) Or (.ServiceInstance = intServiceInstance)) Then
                        DR("ISENABLED") = .IsEnabled
                        DR("PROFILENAME") = .ProfileName
                        DR("SHORTNAME") = .ProfileShortName
                        DR("PORTNUMBER") = .HL7PortNumber
                        DR("FILEEXTENSION") = "N/A"
                        DR("THROTTLE") = .GovernorWait
                        DR("DATAFOLDER") = "Database"
                        DR("SERVICEINSTANCE") = .ServiceInstance
                        DR("PROFILEID") = .ProfileID
                        DT.Rows.Add(DR)
                    End If
                End With
            Next
            ' The condition checks the total profile count, not the number of rows added, so
            ' AcceptChanges may run on a table with no rows.
            If _AllProfiles.Count > 0 Then DT.AcceptChanges()
            Return DT
        Catch ex As Exception
            SetException(ex.Message, "ProfilesDataTable()", 343221)
            Return BlankProfilesDataTable()
        End Try
    End Function
    ''' <summary>
    ''' Applies ClearStatistics to every enabled profile on every instance. Because any exception is
    ''' swallowed around the whole loop, a failure on one profile silently skips the ones after it.
    ''' </summary>
    Public Sub ClearAllEnabledStatistics()
        Try
            Dim lProfiles As List(Of ListenerProfile)
            lProfiles = GetEnabledProfiles(0)
            With lProfiles
                For I As Integer = 0 To .Count - 1
                    .Item(I).ClearStatistics()
                Next
            End With
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Looks the profile up by short name without regard to case. An unknown name does nothing
    ''' here, but it leaves a not-found error in LastException from the lookup.
    ''' </summary>
    Public Sub RefreshAStatistic(ByVal strShortName As String)
        Try
            Dim rp As ListenerProfile = GetProfileByShortName(strShortName)
            If Not IsNothing(rp) Then rp.RefreshStatistics()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as ClearAllEnabledStatistics: all enabled profiles, and the first exception
    ''' ends the loop silently.
    ''' </summary>
    Public Sub RefreshEnabledStatistics()
        Try
            Dim lProfiles As List(Of ListenerProfile)
            lProfiles = GetEnabledProfiles(0)
            With lProfiles
                For I As Integer = 0 To .Count - 1
                    .Item(I).RefreshStatistics()
                Next
            End With
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Configures a log file whose name gets a date-time suffix, with no item prefix and no
    ''' trailing newline. Each item DoBackUp writes is therefore an exact copy of the profiles
    ''' file's text. Setup failures are swallowed, leaving backups unconfigured.
    ''' </summary>
    Private Sub InitBackUp()
        Try
            oProfileBackUp = MyHL7Controller.NewUltraPortLogFile()
            With oProfileBackUp
                .LogFolder = SystemLogsFolder
                .LogFileTitleWithoutExtension = "Profiles.Backup"
                .LogFileExtension = "xml"
                .FileNameSuffixOrPrefixType = UltraPortHL7FW462.UltraPortLogFile.LogFileNamePrefixOrSuffixTypeEnum.enDateTimeyyyyMMddhhmnss
                .AddNewLineAfterLogItem = False
                .LogItemPrefixType = UltraPortHL7FW462.UltraPortLogFile.LogItemPrefixTypeEnum.enNoItemPrefix
                .LogThreadPriority = Threading.ThreadPriority.AboveNormal
                .StartLogging()
            End With
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stops the backup writer and drops the reference, so later saves skip the backup step
    ''' entirely.
    ''' </summary>
    Public Sub CancelBackups()
        Try
            If Not IsNothing(oProfileBackUp) Then
                oProfileBackUp.StopLogging(True)
                oProfileBackUp = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Linear scan comparing upper-cased short names. It returns the first match in ProfileID
    ''' order, so if two profiles share a short name differing only in case, the one with the
    ''' smaller ID wins. Not found returns Nothing and records error 331123.
    ''' </summary>
    Public Function GetProfileByShortName(ByVal strReference As String) As ListenerProfile
        Try
            ClearErrors()
            Dim sIndex As SortedList(Of String, ListenerProfile) = _AllProfiles
            If sIndex.Count = 0 Then
                SetException("Profile ShortName [" & strReference & "] not found!", "GetProfile()", 331123)
                Return Nothing
            End If
            For I As Integer = 0 To sIndex.Count - 1
                If sIndex.Values(I).ProfileShortName.ToUpper = strReference.ToUpper Then
                    Return sIndex.Values(I)
                End If
            Next
            sIndex = Nothing
            SetException("Profile ShortName [" & strReference & "] not found!", "GetProfile()", 331123)
            Return Nothing
        Catch ex As Exception
            SetException(ex.Message, "GetProfileByShortName()", 100339)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' A ProfileID that is already present, or a null ID, makes SortedList.Add throw. The method
    ''' then returns False without recording anything in LastException, so callers only get the
    ''' Boolean.
    ''' </summary>
    Public Function AddProfile(ByVal oRouterProfile As ListenerProfile) As Boolean

        Dim nCount As Integer
        ClearErrors()
        Try
            nCount = _AllProfiles.Count
            _AllProfiles.Add(oRouterProfile.ProfileID, oRouterProfile)
            nCount = _AllProfiles.Count
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Property SaveAcks() As Boolean
    Public Property ListenerVersionString() As String
    ''' <summary>
    ''' Rebuilds the profile collection and the tree. The profiles are re-read from ProfilesFileName
    ''' through Refresh, and strFileName only supplies FileName and FileDateTime, which
    ''' ProfilesWereUpdated compares against later. Refresh's result is ignored, and ClearErrors
    ''' then wipes any error it recorded.
    ''' </summary>
    Public Function ReloadFromFile(ByVal strFileName As String, ByVal TV As TreeView) As Boolean
        Try
            Me.Refresh()
            TV.Nodes.Clear()
            ' The table is rebuilt after Refresh so that its rows match the freshly loaded
            ' profiles. Every DataView below filters this table.
            Me.ProfilesDataTable = MakeProfilesDataTable()
            ClearErrors()

            ' This check comes after the tree and table have already been cleared and rebuilt from
            ' memory. A missing strFileName therefore still leaves the tree empty.
            If Not IsFile(strFileName) Then
                SetException("File not found [" & strFileName & "]", "ReloadFromFile()", 5435742)
                Return False
            End If
            FileName = strFileName
            FileDateTime = IO.File.GetLastWriteTime(strFileName)
            If IsNothing(MyXML) Then MyXML = New UltraPortHL7FW462.HTXML
            Dim dv As New DataView(Me.ProfilesDataTable)
            Dim I As Integer
            ' Only instances 1 to 4 get a group. An enabled profile with any other ServiceInstance
            ' value gets no tree node and so no TreeParentNode, and a later TestConnectionState on
            ' it fails.
            dv.RowFilter = "IsEnabled = 1 AND ServiceInstance = 1"
            dv.Sort = "ProfileName"
            If dv.Count > 0 Then
                Dim Qnode As TreeNode
                Dim YNode As TreeNode
                YNode = TV.Nodes.Add("Service Instance 1")
                YNode.Tag = "SERVICE"
                YNode.ImageKey = "IMAGELIST_SERVICE"
                YNode.SelectedImageKey = YNode.ImageKey
                For I = 0 To dv.Count - 1
                    ' Node text is the port in brackets followed by the name, for example [6661]
                    ' Lab Feed. The Tag ID= prefix lets UI code tell profile nodes apart from the
                    ' SERVICE and DISABLED group nodes.
                    Dim sText As String = "[" & dv.Item(I)("PortNumber") & "] " & dv.Item(I)("ProfileName")
                    Qnode = YNode.Nodes.Add(sText)
                    Qnode.ImageKey = "IMAGELIST_QUESTIONMARK"
                    Qnode.SelectedImageKey = Qnode.ImageKey
                    Qnode.Tag = "ID=" & dv.Item(I)("ProfileID")
                    ' Linking the node to the profile is what lets TestConnectionState restyle it
                    ' later. A ProfileID in the table that is not in _AllProfiles would throw here
                    ' and abort the whole reload with an error.
                    _AllProfiles.Item(dv.Item(I)("ProfileID")).TreeParentNode = Qnode
                Next
                YNode.Expand()
            End If
            ' Same construction for service instance 2. The DataView is reused by changing its
            ' filter, and the sort is set again to keep profile-name order.
            dv.RowFilter = "IsEnabled = 1 AND ServiceInstance = 2"
            dv.Sort = "ProfileName"
            If dv.Count > 0 Then
                Dim Qnode As TreeNode
                Dim YNode As TreeNode

                YNode = TV.Nodes.Add("Service Instance 2")
                YNode.Tag = "SERVICE"
                YNode.ImageKey = "IMAGELIST_SERVICE"
                YNode.SelectedImageKey = YNode.ImageKey
                For I = 0 To dv.Count - 1
                    Dim sText As String = "[" & dv.Item(I)("PortNumber") & "] " & dv.Item(I)("ProfileName")
                    Qnode = YNode.Nodes.Add(sText)
                    Qnode.ImageKey = "IMAGELIST_QUESTIONMARK"
                    Qnode.SelectedImageKey = Qnode.ImageKey
                    Qnode.Tag = "ID=" & dv.Item(I)("ProfileID")
                    _AllProfiles.Item(dv.Item(I)("ProfileID")).TreeParentNode = Qnode
                Next
                YNode.Expand()
            End If
            ' Same construction for service instance 3.
            dv.RowFilter = "IsEnabled = 1 AND ServiceInstance = 3"
            dv.Sort = "ProfileName"
            If dv.Count > 0 Then
                Dim Qnode As TreeNode
                Dim YNode As TreeNode

                YNode = TV.Nodes.Add("Service Instance 3")
                YNode.Tag = "SERVICE"
                YNode.ImageKey = "IMAGELIST_SERVICE"
                YNode.SelectedImageKey = YNode.ImageKey
                For I = 0 To dv.Count - 1
                    Dim sText As String = "[" & dv.Item(I)("PortNumber") & "] " & dv.Item(I)("ProfileName")
                    Qnode = YNode.Nodes.Add(sText)
                    Qnode.ImageKey = "IMAGELIST_QUESTIONMARK"
                    Qnode.SelectedImageKey = Qnode.ImageKey
                    Qnode.Tag = "ID=" & dv.Item(I)("ProfileID")
                    _AllProfiles.Item(dv.Item(I)("ProfileID")).TreeParentNode = Qnode
                Next
                YNode.Expand()
            End If
            ' Same construction for service instance 4.
            dv.RowFilter = "IsEnabled = 1 AND ServiceInstance = 4"
            dv.Sort = "ProfileName"
            If dv.Count > 0 Then
                Dim Qnode As TreeNode
                Dim YNode As TreeNode

                YNode = TV.Nodes.Add("Service Instance 4")
                YNode.Tag = "SERVICE"
                YNode.ImageKey = "IMAGELIST_SERVICE"
                YNode.SelectedImageKey = YNode.ImageKey
                For I = 0 To dv.Count - 1
                    Dim sText As String = "[" & dv.Item(I)("PortNumber") & "] " & dv.Item(I)("ProfileName")
                    Qnode = YNode.Nodes.Add(sText)
                    Qnode.ImageKey = "IMAGELIST_QUESTIONMARK"
                    Qnode.SelectedImageKey = Qnode.ImageKey
                    Qnode.Tag = "ID=" & dv.Item(I)("ProfileID")
                    _AllProfiles.Item(dv.Item(I)("ProfileID")).TreeParentNode = Qnode
                Next
                YNode.Expand()
            End If
            ' Disabled profiles from every instance share one group and use a red bullet icon.
            ' Their nodes are also linked back so the tree covers every profile on instances 1 to
            ' 4 as well as all disabled ones.
            dv.RowFilter = "IsEnabled = 0"
            dv.Sort = "ProfileName"
            If dv.Count > 0 Then
                Dim RNode As TreeNode
                RNode = TV.Nodes.Add("Disabled Listener Profiles")
                RNode.Tag = "DISABLED"
                RNode.ImageKey = "IMAGELIST_RUBBISH"
                RNode.SelectedImageKey = RNode.ImageKey

                Dim DNode As TreeNode
                For I = 0 To dv.Count - 1
                    Dim sText As String = "[" & dv.Item(I)("PortNumber") & "] " & dv.Item(I)("ProfileName")
                    DNode = RNode.Nodes.Add(sText)
                    DNode.ImageKey = "IMAGELIST_REDBULLET"
                    DNode.SelectedImageKey = DNode.ImageKey
                    DNode.Tag = "ID=" & dv.Item(I)("ProfileID")
                    _AllProfiles.Item(dv.Item(I)("ProfileID")).TreeParentNode = DNode
                Next

            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "ReloadFromFile()", 443110)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Serializes the current in-memory state, not the file. Global settings become attributes of
    ''' the root LISTENERPROFILES element, and each profile's own XMLValue is appended as a child in
    ''' ProfileID order. Refresh reads back all of these attributes except COUNT and APPVERSION, and
    ''' it loads only child elements named PROFILE.
    ''' </summary>
    Public ReadOnly Property XMLValue() As String
        Get
            Dim xml1 As UltraPortHL7FW462.HTXML
            xml1 = MyHL7Controller.NewHTXMLDocument()
            Dim XMLText As String = "<LISTENERPROFILES></LISTENERPROFILES>"
            With xml1
                .OpenFromString(XMLText)
                Dim nElem As Xml.XmlElement
                nElem = .GetRootElement
                .SetAttribute(nElem, "COUNT", _AllProfiles.Count.ToString)
                .SetAttribute(nElem, "KEEPTRAFFICLOG", KeepTrafficLog.ToString)
                .SetAttribute(nElem, "TRAFFICLOGFOLDER", TrafficLogFolder)
                .SetAttribute(nElem, "KEEPLOGS", KeepLogsForDays.ToString)
                .SetAttribute(nElem, "SAVEACKS", SaveAcks.ToString)
                .SetAttribute(nElem, "LOGLEVEL", LogLevel.ToString)
                .SetAttribute(nElem, "RESTRICTCPU", UseSingleCPU.ToString)
                .SetAttribute(nElem, "PP", IntProcessPriority.ToString)
                ' APPVERSION is taken from the running application's assembly version at save
                ' time.
                .SetAttribute(nElem, "APPVERSION", My.Application.Info.Version.ToString)
                Dim I As Integer
                For I = 0 To _AllProfiles.Count - 1
                    XMLText = _AllProfiles.Values(I).XMLValue()
                    .XMLAddChildNode(nElem, XMLText, -1)
                Next
                Return .XML
            End With

        End Get

    End Property
    ''' <summary>
    ''' Copies the profiles file as it currently stands on disk into the backup log. It only acts
    ''' when the writer exists and is running and the file exists. All errors are swallowed so a
    ''' backup problem never blocks a save.
    ''' </summary>
    Private Sub DoBackUp()
        Try
            If Not IsNothing(oProfileBackUp) Then
                If oProfileBackUp.IsRunning Then
                    If IO.File.Exists(ProfilesFileName) Then
                        Dim sText As String = MyHL7Controller.Utilities.ReadTextFile(ProfilesFileName)
                        oProfileBackUp.AddLogItem(sText)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The backup runs before the write, so each backup holds the version about to be replaced. The
    ''' backup always copies ProfilesFileName, even when strFileName directs the save elsewhere. The
    ''' XML text is re-opened in a fresh document because saving goes through that document's Save
    ''' method.
    ''' </summary>
    Public Function SaveSettingsToFile(Optional ByVal strFileName As String = "") As Boolean
        Try
            If Not IsNothing(oProfileBackUp) Then
                DoBackUp()
            End If
            Dim xml1 As UltraPortHL7FW462.HTXML
            xml1 = MyHL7Controller.NewHTXMLDocument()
            Dim sValue As String = XMLValue
            With xml1
                .OpenFromString(sValue)
                ' A non-empty strFileName saves to that path only. ProfilesFileName is used only
                ' when no path is given. Each branch records its own error code from the
                ' document's exception on failure.
                If Len(strFileName) > 0 Then
                    If .Save(strFileName, True) Then Return True
                    SetException(.LastException.ExceptionMessage, "SaveSettingsToFile()", 600991)
                    Return False
                End If
                If .Save(ProfilesFileName, True) Then Return True
                SetException(.LastException.ExceptionMessage, "SaveSettingsToFile()", 600998)
                Return False
            End With
        Catch ex As Exception
            SetException(ex.Message, "SaveSettings()", 1009433)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Matches on ProfileID rather than object identity, so a different instance carrying the same
    ''' ID also deletes the stored one. Removing by index inside the loop is valid only because the
    ''' method returns immediately afterwards.
    ''' </summary>
    Public Function DeleteAProfile(ByVal oProfile As ListenerProfile) As Boolean
        Try
            ClearErrors()
            Dim sIndex As SortedList(Of String, ListenerProfile) = _AllProfiles
            Dim nIndex As Integer
            For nIndex = 0 To sIndex.Count - 1
                If sIndex.Values(nIndex).ProfileID = oProfile.ProfileID Then
                    _AllProfiles.RemoveAt(nIndex)
                    Return True
                End If
            Next
            sIndex = Nothing
            SetException("Profile not found!", "Delete A Profile", 442239)
            Return False
        Catch ex As Exception
            SetException(ex.Message, "DeleteAProfile()", 234211)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Direct keyed lookup. When nothing is loaded it returns Nothing without recording an error,
    ''' while an unknown key throws and is recorded as error 100339.
    ''' </summary>
    Public Function GetProfileByGUID(ByVal strReference As String) As ListenerProfile
        Try
            ClearErrors()
            If Not IsLoaded Then Return Nothing
            Return _AllProfiles.Item(strReference)

        Catch ex As Exception
            SetException(ex.Message, "GetProfileByGUID()", 100339)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same case-insensitive linear scan as GetProfileByShortName, but on the full profile name,
    ''' with the same not-found code.
    ''' </summary>
    Public Function GetProfileByName(ByVal strReference As String) As ListenerProfile
        Try
            ClearErrors()
            Dim sIndex As SortedList(Of String, ListenerProfile) = _AllProfiles
            If sIndex.Count = 0 Then
                SetException("Profile Name [" & strReference & "] not found!", "GetProfile()", 331123)
                Return Nothing
            End If
            For I As Integer = 0 To sIndex.Count - 1
                If sIndex.Values(I).ProfileName.ToUpper = strReference.ToUpper Then
                    Return sIndex.Values(I)
                End If
            Next
            sIndex = Nothing
            SetException("Profile Name [" & strReference & "] not found!", "GetProfile()", 331123)
            Return Nothing
        Catch ex As Exception
            SetException(ex.Message, "GetProfileByName()", 100339)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the lowest rpN not already used as a short name, comparing case-insensitively. For
    ''' example, with existing short names rp1 and RP2 it checks rp1 (taken), rp2 (taken), then
    ''' returns rp3. The loop always ends because each pass raises K and only finitely many profiles
    ''' exist.
    ''' </summary>
    Public Function GetNextShortName() As String

        Dim sBaseName As String = "rp1"
        Dim I As Integer = 0
        Dim K As Integer = 1
        While True
            Dim sIndex As SortedList(Of String, ListenerProfile) = _AllProfiles
            Dim bFound As Boolean = False
            For I = 0 To sIndex.Count - 1
                If sIndex.Values(I).ProfileShortName.ToLower = sBaseName.ToLower Then
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then Exit While
            K = K + 1
            sBaseName = "rp" & K.ToString
            sIndex = Nothing

        End While
        Return sBaseName
    End Function

    'Depends on ProfilesFilename, Clears all profiles
    Public Function Refresh() As Boolean
        Try
            _AllProfiles.Clear()

            If Not IsFile(ProfilesFileName) Then
                _AllProfiles.Clear()
                SetException("Settings file not found", "Refresh()", 1004223)
                Return False
            End If
            Dim xmlDoc As UltraPortHL7FW462.HTXML
            xmlDoc = MyHL7Controller.NewHTXMLDocument
            ' On a parse failure, the document's own message and error number are passed through,
            ' instead of a code from this class.
            If Not xmlDoc.OpenFromFile(ProfilesFileName, True) Then
                SetException(xmlDoc.LastError, "Refresh()", xmlDoc.LastException.ExceptionNumber)
                Return False
            End If
            'We now have Full XML from the profiles file
            Dim R As Xml.XmlElement
            Dim R1 As List(Of Xml.XmlElement)
            R = xmlDoc.GetRootElement
            If R.Name.ToUpper <> "LISTENERPROFILES" Then
                'Bad XML
                _AllProfiles.Clear()
                SetException("Invalid Profiles XML", "Refresh()", 881131)
                Return False
            End If
            'We have the root element, de-serialize
            KeepLogsForDays = xmlDoc.GetAttribute(R, "KEEPLOGS", "15")
            SaveAcks = CBool(xmlDoc.GetAttribute(R, "SAVEACKS", "False"))
            KeepTrafficLog = CBool(xmlDoc.GetAttribute(R, "KEEPTRAFFICLOG", "False"))
            TrafficLogFolder = xmlDoc.GetAttribute(R, "TRAFFICLOGFOLDER", "")
            LogLevel = xmlDoc.GetAttribute(R, "LOGLEVEL", "1")
            UseSingleCPU = xmlDoc.GetAttribute(R, "RESTRICTCPU", "False")
            Me.IntProcessPriority = xmlDoc.GetAttribute(R, "PP", "0")
            ' Child elements are collected up front. Any element not named PROFILE is skipped
            ' silently.
            R1 = xmlDoc.GetChildElements(R)
            Dim nIndex As Integer = 0
            Dim sValue As String = ""
            If R.Name.ToUpper <> "LISTENERPROFILES" Then
                'Bad XML
                _AllProfiles.Clear()
                SetException("Invalid Router Profiles XML", "Refresh()", 881123)
                Return False
            End If

            'Profile elements are in the r1 collection
            For nIndex = 0 To R1.Count - 1
                If R1.Item(nIndex).Name.ToUpper = "PROFILE" Then

                    Dim rElem As Xml.XmlElement = R1.Item(nIndex)
                    ' Each profile inherits the file-wide log retention, traffic-log and log-level
                    ' settings, and it starts as enUnknown until TestConnectionState probes it.
                    Dim rp As New ListenerProfile
                    rp.KeepLogsForDays = KeepLogsForDays
                    rp.OnlineStatus = ListenerOnlineState.enUnknown
                    rp.KeepTrafficLog = KeepTrafficLog
                    rp.TrafficLogFolder = TrafficLogFolder
                    rp.LogLevel = LogLevel


                    rp.ServiceInstance = xmlDoc.GetAttribute(rElem, "SERVICEINSTANCE", "1")

                    rp.ProfileID = xmlDoc.GetAttribute(rElem, "PROFILEID", "")
                    rp.ProfileName = xmlDoc.GetAttribute(rElem, "PROFILENAME", "")
                    ' For each of these flags, an empty or absent attribute means False, and any
                    ' other text goes through CBool. An unrecognised word throws and ends the
                    ' load.
                    sValue = xmlDoc.GetAttribute(rElem, "ENABLEDEBUGLOGGING", "False")
                    If Len(sValue) = 0 Then
                        rp.EnableDebugLogging = False
                    Else
                        rp.EnableDebugLogging = CBool(sValue)
                    End If
                    sValue = xmlDoc.GetAttribute(rElem, "USEMESSAGEIDINACK", "")
                    If Len(sValue) = 0 Then
                        rp.IncludeMessageIDInACKS = False
                    Else
                        rp.IncludeMessageIDInACKS = CBool(sValue)
                    End If
                    sValue = xmlDoc.GetAttribute(rElem, "RUNSTOREDPROCEDURE", "")
                    If Len(sValue) = 0 Then
                        rp.RunStoredProcedure = False
                    Else
                        rp.RunStoredProcedure = CBool(sValue)
                    End If
                    rp.StoredProcedureName = xmlDoc.GetAttribute(rElem, "PROCEDURENAME", "")
                    sValue = xmlDoc.GetAttribute(rElem, "PROFILEENABLED", "")
                    If Len(sValue) = 0 Then
                        rp.IsEnabled = False
                    Else
                        rp.IsEnabled = CBool(sValue)
                    End If
                    rp.MSHValidationXML = xmlDoc.GetAttribute(rElem, "VALIDATIONXML", "")
                    sValue = xmlDoc.GetAttribute(rElem, "MSHVALIDATION", "")
                    If Len(sValue) = 0 Then
                        rp.MSHValidation = False
                    Else
                        rp.MSHValidation = CBool(sValue)
                    End If

                    rp.APIKeyFile = xmlDoc.GetAttribute(rElem, "APIKEYFILE", "")
                    ' Validation XML is discarded whenever MSH validation is off, so it is not
                    ' kept for a profile that does not validate.
                    If Not rp.MSHValidation Then rp.MSHValidationXML = ""

                    rp.HL7PortNumber = xmlDoc.GetAttribute(rElem, "HL7PORTNUMBER", "0")
                    rp.UseMsgEventInNak = CBool(xmlDoc.GetAttribute(rElem, "USEMSGEVENTINNAK", False.ToString))

                    rp.UseCACEAcks = CBool(xmlDoc.GetAttribute(rElem, "USECACE", False.ToString))
                    rp.UseMSH10InACK = xmlDoc.GetAttribute(rElem, "USEMSH10INACK", "0")


                    rp.UseIdleTimeOut = CBool(xmlDoc.GetAttribute(rElem, "USEIDLETIMEOUT", False.ToString))
                    rp.IdleTimeOutMinutes = CInt(xmlDoc.GetAttribute(rElem, "IDLETIMEOUT", "60"))

                    rp.ProfileShortName = xmlDoc.GetAttribute(rElem, "SHORTNAME", "")

                    ' Framing bytes may be written as 0x-prefixed, comma-separated hex. These are
                    ' normalised to dash-separated hex: 0x41,0x42 becomes 41-42. Text without 0x
                    ' is kept as it is, and an empty value falls back to the controller's default
                    ' in the same dash format.
                    sValue = xmlDoc.GetAttribute(rElem, "BOM", "")
                    If InStr(sValue, "0x", CompareMethod.Binary) Then
                        sValue = Replace(sValue, "0x", "", , , CompareMethod.Binary)
                        sValue = Replace(sValue, ",", "-", , , CompareMethod.Binary)
                    End If

                    If Len(sValue) = 0 Then
                        sValue = MyHL7Controller.Utilities.ToAsciiHexString(MyHL7Controller.Utilities.ANSIBOM, "-")
                    End If
                    rp.BOMString = sValue
                    sValue = xmlDoc.GetAttribute(rElem, "EOM", "")
                    If InStr(sValue, "0x", CompareMethod.Binary) Then
                        sValue = Replace(sValue, "0x", "", , , CompareMethod.Binary)
                        sValue = Replace(sValue, ",", "-", , , CompareMethod.Binary)
                    End If
                    If Len(sValue) = 0 Then
                        sValue = MyHL7Controller.Utilities.ToAsciiHexString(MyHL7Controller.Utilities.ANSIEOM, "-")
                    End If
                    rp.EOMString = sValue
                    sValue = xmlDoc.GetAttribute(rElem, "SEGMENTDELIMITER", "")
                    If InStr(sValue, "0x", CompareMethod.Binary) Then
                        sValue = Replace(sValue, "0x", "", , , CompareMethod.Binary)
                        sValue = Replace(sValue, ",", "-", , , CompareMethod.Binary)
                    End If
                    If Len(sValue) = 0 Then
                        sValue = MyHL7Controller.Utilities.ToAsciiHexString(MyHL7Controller.Utilities.ANSISegmentDelimiter, "-")
                    End If
                    ' The segment delimiter is stored in the SOMString property.
                    rp.SOMString = sValue


                    rp.GovernorWait = xmlDoc.GetAttribute(rElem, "GOVERNORWAIT", "0")
                    rp.UserNotes = xmlDoc.GetAttribute(rElem, "USERNOTES", "")
                    ' Profiles are keyed by PROFILEID. A duplicate ID in the file throws, ending
                    ' the load with the earlier profiles kept. Profiles with a missing ID all use
                    ' the empty key, so only the first of them fits.
                    _AllProfiles.Add(rp.ProfileID, rp)
                End If
            Next
            xmlDoc = Nothing
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Refresh()", 1003238)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the live collection itself, so any change a caller makes alters this object's state
    ''' directly.
    ''' </summary>
    Public Function GetAllProfiles() As SortedList(Of String, ListenerProfile)
        Return _AllProfiles
    End Function
    Public Function RouterProfilesCount() As Integer
        Try
            Return _AllProfiles.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Fixed limit. There is no per-licence or per-file calculation behind it.
    ''' </summary>
    Public ReadOnly Property EnabledProfilesAllowed() As Integer
        Get
            Try
                Return 9999
            Catch e As Exception
                Return 9999
            End Try
        End Get
    End Property
    Public ReadOnly Property ProfilesCount() As Integer
        Get
            Try
                Return _AllProfiles.Count
            Catch e As Exception
                Return 0
            End Try

        End Get
    End Property
    ''' <summary>
    ''' An instance of 0 counts enabled profiles on every service instance, as in
    ''' GetEnabledProfiles.
    ''' </summary>
    Public ReadOnly Property EnabledProfileCount(Optional ByVal intServiceInstance As Integer = 0) As Integer
        Get
            Try
                Return GetEnabledProfiles(intServiceInstance).Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Collects enabled profiles in ProfileID order into a new list. Any value of 0 or below
    ''' disables the instance filter, so 0 and -1 both return all enabled profiles. On an exception
    ''' it returns an empty list, not Nothing.
    ''' </summary>
    Public Function GetEnabledProfiles(ByVal intServiceInstance As Integer) As List(Of ListenerProfile)
        Try
            Dim R As New List(Of ListenerProfile)
            Dim bCheckInstance As Boolean = False
            If intServiceInstance > 0 Then bCheckInstance = True
            With _AllProfiles
                For I As Integer = 0 To .Count - 1
                    Dim lf As ListenerProfile = _AllProfiles.Values(I)
                    If lf.IsEnabled Then
                        If Not bCheckInstance Then
                            R.Add(lf)
                        Else
                            If lf.ServiceInstance = intServiceInstance Then
                                R.Add(lf)
                            End If
                        End If
                    End If
                Next
            End With
            Return R
        Catch ex As Exception
            Return New List(Of ListenerProfile)
        End Try
    End Function

    ''' <summary>
    ''' Filled by ReloadFromFile from MakeProfilesDataTable and used as that method's DataView
    ''' source. It is Nothing until ReloadFromFile has run.
    ''' </summary>
    Public ProfilesDataTable As DataTable


End Class
