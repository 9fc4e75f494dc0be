' Keeps the listener's list of profiles together with its global logging and process settings,
' loading them from an XML settings file and writing them back. Either constructor fills defaults,
' resolves the system logs folder under the controller's installation folder, starts a backup log
' when that folder exists, and then calls Refresh to parse the file into _AllProfiles. The lookup,
' filter and DataTable members all read that one shared list. AddProfile and DeleteAProfile change
' it only in memory until SaveSettingsToFile serializes it through XMLValue, after first copying
' the file on disk into the backup log. Failures are recorded in LastException rather than thrown,
' so callers check the Boolean or Nothing result and then read LastError.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Threading
Imports SchemaEngineAPI
Imports UltraPortHL7FW462

''' <summary>
''' Most members catch their own exceptions. Those that call ClearErrors first reset the shared
''' error holder, so LastError afterwards describes only that call.
''' </summary>
Friend Class ListenerProfiles
    Private _LastException As HL7Exception
    Public Property LastException() As HL7Exception
        Get
            Return _LastException
        End Get
        Set
            _LastException = Value
        End Set
    End Property
    ''' <summary>
    ''' Depends on the constructors having created LastException. Lookup and table methods call this
    ''' first so that an older message is not read as theirs.
    ''' </summary>
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Records a failure instead of throwing. Any exception raised while recording is swallowed, so
    ''' reporting an error never aborts the caller.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
        End Try
    End Sub
    Public ReadOnly Property LastError() As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Refresh loads these global settings from root attributes and XMLValue writes them back.
    ''' Refresh also copies KeepTrafficLog, TrafficLogFolder, LogLevel and KeepLogsForDays into
    ''' every profile it builds.
    ''' </summary>
    Public Property KeepTrafficLog() As Boolean
    Public Property TrafficLogFolder() As String
    Public Property LogLevel() As Integer
    Public Property KeepLogsForDays() As Integer
    Public Property SystemLogsFolder() As String
    Public Property ProfilesFileName() As String
    Public Property UseSingleCPU() As Boolean
    ''' <summary>
    ''' Holds the integer stored in the PP attribute. MyProcessPriorityClass turns it into a
    ''' priority class.
    ''' </summary>
    Friend Property IntProcessPriority() As Integer
    Public Property MySchemaProfile() As clsSchemaProfile
    ''' <summary>
    ''' Set by InitializeSchema, and replaced even when the key turns out to be unreadable.
    ''' </summary>
    Public MyKeyReader As APIKeyReader
    ''' <summary>
    ''' Reads the API key or key file through the shared controller and builds MySchemaProfile from
    ''' the reader's ProfileXML. An unreadable key copies the reader's error message, method and
    ''' number into LastException and returns False, leaving MySchemaProfile unchanged. Any other
    ''' exception also returns False.
    ''' </summary>
    Public Function InitializeSchema(ByVal APIKeyorFileName As String) As Boolean
        Try

            MyKeyReader = New APIKeyReader(APIKeyorFileName, MyHL7Controller)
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
    ''' <summary>
    ''' Maps 0 to 3 onto Normal, AboveNormal, High and RealTime. Any other value, such as 4 or -1,
    ''' falls back to Normal. For example, a PP attribute of 2 loaded by Refresh yields High.
    ''' </summary>
    Public ReadOnly Property MyProcessPriorityClass() As System.Diagnostics.ProcessPriorityClass
        Get
            Select Case IntProcessPriority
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
    ''' Log used to archive copies of the settings file before each save. It is Nothing when
    ''' InitBackUp never ran or failed early, or after CancelBackups.
    ''' </summary>
    Private oProfileBackUp As UltraPortHL7FW462.UltraPortLogFile = Nothing
    ''' <summary>
    ''' Field initializers run before either constructor body, so the controller is ready for the
    ''' installation-folder lookups, InitBackUp and Refresh that the constructors call.
    ''' </summary>
    Private MyHL7Controller As New UltraPortHL7FW462.UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE)
    ''' <summary>
    ''' Reads settings from the given path, but the logs folder is still derived from the
    ''' installation folder. A failure to create that folder is ignored, and the backup log starts
    ''' only if the folder exists afterwards. Refresh runs last, so a missing or invalid file leaves
    ''' an empty list and an error in LastError rather than throwing from New.
    ''' </summary>
    Sub New(ByVal strProfilesFileName As String)
        LastException = New HL7Exception()
        SaveAcks = False
        MySchemaProfile = New clsSchemaProfile()
        KeepTrafficLog = False
        TrafficLogFolder = ""
        LogLevel = 1
        KeepLogsForDays = 30
        SystemLogsFolder = ""
        ProfilesFileName = strProfilesFileName
        ' No separator is inserted before "Logs", so the result is only a subfolder when
        ' InstallationFolder already ends with one.
        SystemLogsFolder = MyHL7Controller.Utilities.InstallationFolder & "Logs" & "\"
        If IO.Directory.Exists(SystemLogsFolder) = False Then
            Try
                IO.Directory.CreateDirectory(SystemLogsFolder)
            Catch ex As Exception

            End Try
        End If
        If IO.Directory.Exists(SystemLogsFolder) = True Then
            InitBackUp()
        End If
        Refresh()
    End Sub
    ''' <summary>
    ''' Same setup as the other constructor, except that the settings file is a fixed name inside
    ''' the installation folder.
    ''' </summary>
    Sub New()
        LastException = New HL7Exception()
        SaveAcks = False
        MySchemaProfile = New clsSchemaProfile()
        KeepTrafficLog = False
        TrafficLogFolder = ""
        LogLevel = 1
        KeepLogsForDays = 30
        SystemLogsFolder = ""
        ProfilesFileName = ""
        ProfilesFileName = MyHL7Controller.Utilities.InstallationFolder & "HL7SQL.Listener.Profiles.xml"
        SystemLogsFolder = MyHL7Controller.Utilities.InstallationFolder & "Logs" & "\"
        If IO.Directory.Exists(SystemLogsFolder) = False Then
            Try
                IO.Directory.CreateDirectory(SystemLogsFolder)
            Catch ex As Exception

            End Try
        End If
        If IO.Directory.Exists(SystemLogsFolder) = True Then
            InitBackUp()
        End If
        Refresh()
    End Sub
    ''' <summary>Initializes a DataTable for the named grid</summary>
    Friend Function BlankProfilesDataTable() As DataTable
        Try
            'ISENABLED
            'PROFILENAME
            'SHORTNAME
            'PORTNUMBER
            'FILEEXTENSION
            'THROTTLE
            'DATAFOLDER
            'SERVICEINSTANCE
            'PROFILEID
            Dim oDataTable As New DataTable
            With oDataTable
                .Columns.Add(New DataColumn("ISENABLED", GetType(Boolean)))
                .Columns.Add(New DataColumn("PROFILENAME", GetType(String)))
                .Columns.Add(New DataColumn("SHORTNAME", GetType(String)))
                .Columns.Add(New DataColumn("PORTNUMBER", GetType(Integer)))
                .Columns.Add(New DataColumn("FILEEXTENSION", GetType(String)))
                .Columns.Add(New DataColumn("THROTTLE", GetType(Integer)))
                .Columns.Add(New DataColumn("DATAFOLDER", GetType(String)))
                .Columns.Add(New DataColumn("SERVICEINSTANCE", GetType(Integer)))
                .Columns.Add(New DataColumn("PROFILEID", GetType(String)))
                .DefaultView.Sort = "PROFILENAME"
            End With
            Return oDataTable
        Catch ex As Exception
            SetException(ex.Message, "BlankFolderDataTable()", 1004123)
            Return Nothing
        End Try
    End Function
    ''' <summary>Returns a datatable built from all profiles</summary>
    Public Function ProfilesDataTable() As DataTable
        Try
            ClearErrors()
            Dim intRow As Integer = 0
            Dim oDataTable As DataTable = BlankProfilesDataTable()
            For intRow = 0 To _AllProfiles.Count - 1
                Dim oRow As DataRow = oDataTable.NewRow
                Dim oProfile As ListenerProfile = _AllProfiles(intRow)
                With oProfile
                    oRow("ISENABLED") = .IsEnabled
                    oRow("PROFILENAME") = .ProfileName
                    oRow("SHORTNAME") = .ProfileShortName
                    oRow("PORTNUMBER") = .HL7PortNumber
                    oRow("FILEEXTENSION") = "N/A"
                    oRow("THROTTLE") = .GovernorWait
                    oRow("DATAFOLDER") = "Database"
                    oRow("SERVICEINSTANCE") = .ServiceInstance
                    oRow("PROFILEID") = .ProfileID
                End With
                oDataTable.Rows.Add(oRow)
            Next
            If _AllProfiles.Count > 0 Then
                ' Marks the added rows as Unchanged, so GetChanges on the table afterwards returns
                ' only edits made after this point. With no rows there is nothing to accept.
                oDataTable.AcceptChanges()
            End If
            Return oDataTable
        Catch ex As Exception
            SetException(ex.Message, "ProfilesDataTable()", 343221)
            Return BlankProfilesDataTable()
        End Try
    End Function
    ''' <summary>Returns a datatable built from the passed list of profiles</summary>
    Public Function EnabledProfilesDataTable(ByVal oListOfProfiles As List(Of ListenerProfile)) As DataTable
        Try
            ClearErrors()
            Dim intRow As Integer = 0
            Dim oDataTable As DataTable = BlankProfilesDataTable()
            For intRow = 0 To oListOfProfiles.Count - 1
                Dim oProfile As ListenerProfile = oListOfProfiles(intRow)
                Dim oRow As DataRow = oDataTable.NewRow
                With oProfile
                    oRow("ISENABLED") = .IsEnabled
                    oRow("PROFILENAME") = .ProfileName
                    oRow("SHORTNAME") = .ProfileShortName
                    oRow("PORTNUMBER") = .HL7PortNumber
                    oRow("FILEEXTENSION") = "N/A"
                    oRow("THROTTLE") = .GovernorWait
                    oRow("DATAFOLDER") = .SchemaName
                    oRow("SERVICEINSTANCE") = .ServiceInstance
                    oRow("PROFILEID") = .ProfileID
                End With
                oDataTable.Rows.Add(oRow)
            Next
            If oListOfProfiles.Count > 0 Then
                oDataTable.AcceptChanges()
            End If
            Return oDataTable
        Catch ex As Exception
            SetException(ex.Message, "ProfilesDataTable()", 343221)
            Return BlankProfilesDataTable()
        End Try
    End Function

    ''' <summary>Returns a datatable built from the enabled profiles</summary>
    Public Function EnabledProfilesDataTable(Optional ByVal intServiceInstance As Integer = 0) As DataTable
        Try
            ClearErrors()
            Dim intRow As Integer = 0
            Dim oDataTable As DataTable = BlankProfilesDataTable()
            For intRow = 0 To _AllProfiles.Count - 1
                Dim oProfile As ListenerProfile = _AllProfiles(intRow)
                Dim oRow As DataRow = oDataTable.NewRow
                If oProfile.IsEnabled AndAlso ((intServiceInstance = 0) Or (oProfile.ServiceInstance = intServiceInstance)) Then
                    With oProfile
                        oRow("ISENABLED") = .IsEnabled
                        oRow("PROFILENAME") = .ProfileName
                        oRow("SHORTNAME") = .ProfileShortName
                        oRow("PORTNUMBER") = .HL7PortNumber
                        oRow("FILEEXTENSION") = "N/A"
                        oRow("THROTTLE") = .GovernorWait
                        oRow("DATAFOLDER") = "Database"
                        oRow("SERVICEINSTANCE") = .ServiceInstance
                        oRow("PROFILEID") = .ProfileID
                    End With
                    oDataTable.Rows.Add(oRow)
                End If
            Next
            If _AllProfiles.Count > 0 Then
                oDataTable.AcceptChanges()
            End If
            Return oDataTable
        Catch ex As Exception
            SetException(ex.Message, "ProfilesDataTable()", 343221)
            Return BlankProfilesDataTable()
        End Try
    End Function
    ''' <summary>
    ''' Covers enabled profiles of every instance, while disabled ones keep their statistics. Any
    ''' exception ends the loop silently, so profiles after the failing one are not cleared.
    ''' </summary>
    Public Sub ClearAllEnabledStatistics()
        Try
            Dim oProfiles As List(Of ListenerProfile) = GetEnabledProfiles(0)
            For intProfiles As Integer = 0 To oProfiles.Count - 1
                oProfiles(intProfiles).ClearStatistics()
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The lookup ignores case. An unknown name does nothing, apart from leaving the not-found
    ''' error in LastException.
    ''' </summary>
    Public Sub RefreshAStatistic(ByVal strShortName As String)
        Try
            Dim oProfile As ListenerProfile = GetProfileByShortName(strShortName)
            If Not IsNothing(oProfile) Then
                oProfile.RefreshStatistics()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes enabled profiles of every instance. An exception stops the loop without being
    ''' reported.
    ''' </summary>
    Public Sub RefreshEnabledStatistics()
        Try
            Dim oProfiles As List(Of ListenerProfile) = GetEnabledProfiles(0)
            For intProfiles As Integer = 0 To oProfiles.Count - 1
                oProfiles(intProfiles).RefreshStatistics()
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Configures the archive as its own XML log titled Profiles.Backup, with a DateHyphenNumber
    ''' name suffix and no item prefix or trailing newline, so each stored item is the raw file
    ''' text. If a step throws after the log object is created, oProfileBackUp stays assigned but
    ''' may not be running. DoBackUp's IsRunning check covers that case.
    ''' </summary>
    Private Sub InitBackUp()
        Try
            oProfileBackUp = MyHL7Controller.NewUltraPortLogFile()
            With oProfileBackUp
                .LogFolder = SystemLogsFolder
                .LogFileTitleWithoutExtension = "Profiles.Backup"
                .LogFileExtension = "xml"
                .FileNameSuffixOrPrefixType = UltraPortHL7FW462.UltraPortLogFile.LogFileNamePrefixOrSuffixTypeEnum.DateHyphenNumber
                .AddNewLineAfterLogItem = False
                .LogItemPrefixType = UltraPortHL7FW462.UltraPortLogFile.LogItemPrefixTypeEnum.None
                .LogThreadPriority = ThreadPriority.AboveNormal
                .StartLogging()
            End With
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stops and drops the archive, so later saves skip the backup step. A second call does nothing
    ''' because of the Nothing check.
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
    ''' Case-insensitive linear search that returns the first match, so a later profile with the
    ''' same short name is never returned. An empty list or no match returns Nothing with a
    ''' not-found error. A Nothing argument with a non-empty list throws on ToUpper and is reported
    ''' through the catch.
    ''' </summary>
    Public Function GetProfileByShortName(ByVal strReference As String) As ListenerProfile
        Try
            ClearErrors()
            With _AllProfiles
                If .Count = 0 Then
                    SetException("Profile ShortName [" & strReference & "] not found!", "GetProfile()", 331123)
                    Return Nothing
                End If
                For intProfile As Integer = 0 To .Count - 1
                    If .Item(intProfile).ProfileShortName.ToUpper = strReference.ToUpper Then
                        Return .Item(intProfile)
                    End If
                Next
            End With
            SetException("Profile ShortName [" & strReference & "] not found!", "GetProfile()", 331123)
            Return Nothing
        Catch ex As Exception
            SetException(ex.Message, "GetProfileByShortName()", 100339)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Appends without checking for a duplicate ProfileID or short name; GetNextShortName can
    ''' supply an unused short name. The change lives only in memory until SaveSettingsToFile runs.
    ''' </summary>
    Public Function AddProfile(ByVal oRouterProfile As ListenerProfile) As Boolean
        ClearErrors()
        Try
            Dim intBeforeCount As Integer = _AllProfiles.Count
            _AllProfiles.Add(oRouterProfile)
            Dim intAfterCount As Integer = _AllProfiles.Count
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Round-tripped through the SAVEACKS root attribute. Unlike the logging settings, Refresh does
    ''' not copy it into each profile.
    ''' </summary>
    Public Property SaveAcks As Boolean
    ''' <summary>
    ''' Builds a LISTENERPROFILES root whose attributes hold the global settings, COUNT and the
    ''' running application's version, then appends each profile's own XMLValue as a child in list
    ''' order. Booleans are written with ToString as True or False, which CBool in Refresh parses
    ''' back. Refresh reads the same attribute names except COUNT and APPVERSION.
    ''' </summary>
    Public ReadOnly Property XMLValue() As String
        Get
            Dim oHTXML As UltraPortHL7FW462.HTXML = MyHL7Controller.NewHTXMLDocument
            Dim strProfileXML As String
            Dim strXML As String = "<LISTENERPROFILES></LISTENERPROFILES>"
            With oHTXML
                .OpenFromString(strXML)
                Dim rootElement As System.Xml.XmlElement = .GetRootElement()
                .SetAttribute(rootElement, "COUNT", _AllProfiles.Count.ToString)
                .SetAttribute(rootElement, "KEEPTRAFFICLOG", KeepTrafficLog.ToString)
                .SetAttribute(rootElement, "TRAFFICLOGFOLDER", TrafficLogFolder)
                .SetAttribute(rootElement, "KEEPLOGS", KeepLogsForDays.ToString)
                .SetAttribute(rootElement, "SAVEACKS", SaveAcks.ToString)
                .SetAttribute(rootElement, "LOGLEVEL", LogLevel.ToString)
                .SetAttribute(rootElement, "RESTRICTCPU", UseSingleCPU.ToString)
                .SetAttribute(rootElement, "PP", IntProcessPriority.ToString)
                .SetAttribute(rootElement, "APPVERSION", My.Application.Info.Version.ToString)
                For intCount As Integer = 0 To _AllProfiles.Count - 1
                    Dim oProfile As ListenerProfile = _AllProfiles(intCount)
                    strProfileXML = oProfile.XMLValue()
                    .XMLAddChildNode(rootElement, strProfileXML, -1)
                Next
                Return .XML
            End With
        End Get
    End Property
    ''' <summary>
    ''' Archives the settings file as it is now on disk, which is the last saved state, before the
    ''' save overwrites it. Nothing happens when the archive is missing or stopped or the file does
    ''' not exist, and errors are swallowed so a failed backup does not block the save.
    ''' </summary>
    Private Sub DoBackUp()
        Try
            If Not IsNothing(oProfileBackUp) Then
                If oProfileBackUp.IsRunning Then
                    If IO.File.Exists(ProfilesFileName) Then
                        Dim strXML As String = MyHL7Controller.Utilities.ReadTextFile(ProfilesFileName)
                        oProfileBackUp.AddLogItem(strXML)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Backs up first, then rebuilds the XML from memory and loads it into a new document in order
    ''' to save it. An empty strFileName writes to ProfilesFileName. A given name is written instead
    ''' but does not change ProfilesFileName, so the next Refresh still reads the old path, and the
    ''' backup always copies ProfilesFileName whichever target is used.
    ''' </summary>
    Public Function SaveSettingsToFile(Optional ByVal strFileName As String = "") As Boolean
        Try
            If Not IsNothing(oProfileBackUp) Then
                DoBackUp()
            End If
            Dim oHTXML As UltraPortHL7FW462.HTXML = MyHL7Controller.NewHTXMLDocument
            Dim strXML As String = Me.XMLValue
            With oHTXML
                .OpenFromString(strXML)
                If Len(strFileName) > 0 Then
                    Dim bResult As Boolean = .Save(strFileName, True)
                    If bResult Then
                        Return True
                    Else
                        SetException(.LastException.ExceptionMessage, "SaveSettingsToFile()", 600991)
                        Return False
                    End If
                Else
                    Dim bResult As Boolean = .Save(Me.ProfilesFileName, True)
                    If bResult Then
                        Return True
                    Else
                        SetException(.LastException.ExceptionMessage, "SaveSettingsToFile()", 600998)
                        Return False
                    End If
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message, "SaveSettings()", 1009433)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Matches on ProfileID with = rather than the upper-casing used by GetProfileByGUID, and
    ''' removes only the first match. Returning right after RemoveAt stops the loop from indexing
    ''' past the list, since its upper bound was fixed before the removal. A Nothing argument throws
    ''' and returns False.
    ''' </summary>
    Public Function DeleteAProfile(ByVal oProfile As ListenerProfile) As Boolean
        Try
            ClearErrors()
            With _AllProfiles
                For intProfile As Integer = 0 To .Count - 1
                    If .Item(intProfile).ProfileID = oProfile.ProfileID Then
                        _AllProfiles.RemoveAt(intProfile)
                        Return True
                    End If
                Next
            End With
            SetException("Profile not found!", "Delete A Profile", 442239)
            Return False
        Catch ex As Exception
            SetException(ex.Message, "DeleteAProfile()", 234211)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same search as GetProfileByShortName, but on ProfileID with case ignored. The outcomes for
    ''' empty lists, misses and Nothing arguments are the same.
    ''' </summary>
    Public Function GetProfileByGUID(ByVal strReference As String) As ListenerProfile
        Try
            ClearErrors()
            With _AllProfiles
                If .Count = 0 Then
                    SetException("Profile ID [" & strReference & "] not found!", "GetProfile()", 331123)
                    Return Nothing
                End If
                For intProfile As Integer = 0 To .Count - 1
                    If .Item(intProfile).ProfileID.ToUpper = strReference.ToUpper() Then
                        Return .Item(intProfile)
                    End If
                Next
            End With
            SetException("Profile ID [" & strReference & "] not found!", "GetProfile()", 331123)
            Return Nothing
        Catch ex As Exception
            SetException(ex.Message, "GetProfileByGUID()", 100339)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same search on ProfileName, case-insensitive and returning the first match.
    ''' </summary>
    Public Function GetProfileByName(ByVal strReference As String) As ListenerProfile
        Try
            ClearErrors()
            With _AllProfiles
                If .Count = 0 Then
                    SetException("Profile Name [" & strReference & "] not found!", "GetProfile()", 331123)
                    Return Nothing
                End If
                For intProfile As Integer = 0 To .Count - 1
                    If .Item(intProfile).ProfileName.ToUpper = strReference.ToUpper Then
                        Return .Item(intProfile)
                    End If
                Next
            End With
            SetException("Profile Name [" & strReference & "] not found!", "GetProfile()", 331123)
            Return Nothing
        Catch ex As Exception
            SetException(ex.Message, "GetProfileByName()", 100339)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Tries rp1, rp2 and so on, and returns the first name no profile already uses as its short
    ''' name, ignoring case. Each collision restarts the full scan with the next suffix: if rp1 and
    ''' RP2 are taken, rp3 is returned. The name is not reserved, so two calls made before an
    ''' AddProfile return the same value.
    ''' </summary>
    Public Function GetNextShortName() As String
        Dim strReturn As String = "rp1"
        Dim intProfile As Integer = 0
        Dim intSuffix As Integer = 1
Top:

        With _AllProfiles
            Dim blFound As Boolean = False
            For intProfile = 0 To .Count - 1
                If .Item(intProfile).ProfileShortName.ToLower = strReturn.ToLower Then
                    blFound = True
                    Exit For
                End If
            Next
            If blFound Then
                intSuffix += 1
                strReturn = "rp" & intSuffix.ToString
                GoTo Top
            End If
        End With
        Return strReturn
    End Function
    ''' <summary>
    ''' The single in-memory list all members read. GetAllProfiles hands out this same instance, so
    ''' anything added to or removed from the returned list changes it here too.
    ''' </summary>
    Private _AllProfiles As New List(Of ListenerProfile)
    ''' <summary>
    ''' Empties the list first, so the missing-file, open-failure and bad-root paths all leave it
    ''' empty. Global settings are overwritten only after the root checks pass. An exception partway
    ''' through, such as a non-numeric attribute, keeps the profiles parsed so far and any globals
    ''' already assigned.
    ''' </summary>
    Public Function Refresh() As Boolean
        Try
            _AllProfiles.Clear()
            If IsFile(ProfilesFileName) = False Then
                _AllProfiles.Clear()
                SetException("Settings file not found", "Refresh()", 1004223)
                Return False
            End If
            Dim oHTXML As UltraPortHL7FW462.HTXML = MyHL7Controller.NewHTXMLDocument
            With oHTXML
                If .OpenFromFile(ProfilesFileName, True) = False Then
                    SetException(.LastError, "Refresh()", .LastException.ExceptionNumber)
                    Return False
                End If
            End With
            Dim rootElement As System.Xml.XmlElement = oHTXML.GetRootElement
            ' The root name is compared ignoring case, so lower-case roots are accepted as well.
            If rootElement.Name.ToUpper <> "LISTENERPROFILES" Then
                _AllProfiles.Clear()
                SetException("Invalid Profiles XML", "Refresh()", 881131)
                Return False
            End If
            ' KEEPLOGS is read with "15" while both constructors start at 30, so a file without
            ' that attribute lowers the value to 15.
            KeepLogsForDays = CInt(oHTXML.GetAttribute(rootElement, "KEEPLOGS", "15"))
            SaveAcks = CBool(oHTXML.GetAttribute(rootElement, "SAVEACKS", "False"))
            KeepTrafficLog = CBool(oHTXML.GetAttribute(rootElement, "KEEPTRAFFICLOG", "False"))
            TrafficLogFolder = oHTXML.GetAttribute(rootElement, "TRAFFICLOGFOLDER", "")
            LogLevel = CInt(oHTXML.GetAttribute(rootElement, "LOGLEVEL", "1"))
            UseSingleCPU = CBool(oHTXML.GetAttribute(rootElement, "RESTRICTCPU", "False"))
            IntProcessPriority = CInt(oHTXML.GetAttribute(rootElement, "PP", "0"))
            Dim oProfileElements As List(Of System.Xml.XmlElement) = oHTXML.GetChildElements(rootElement)
            Dim intChild As Integer = 0
            Dim strValue As String = ""
            If rootElement.Name.ToUpper <> "LISTENERPROFILES" Then
                _AllProfiles.Clear()
                SetException("Invalid Router Profiles XML", "Refresh()", 881123)
                Return False
            End If
            For intChild = 0 To oProfileElements.Count - 1
                ' Only children named PROFILE, in any case, become profiles; other child elements
                ' are skipped.
                If oProfileElements(intChild).Name.ToUpper = "PROFILE" Then
                    Dim oElement As System.Xml.XmlElement = oProfileElements(intChild)
                    Dim oProfile As New ListenerProfile
                    With oProfile
                        ' Casting an integer to an enum does not check its range, so a number
                        ' outside the enum's members is stored as is.
                        .AckType = CType(CInt(oHTXML.GetAttribute(oElement, "ACKTYPE", "0")), ListenerEXMain.WaitForAckTypeEnum)
                        ' Each profile takes the global logging values parsed just above, which is
                        ' why those attributes are read before the loop.
                        .KeepLogsForDays = KeepLogsForDays
                        .KeepTrafficLog = KeepTrafficLog
                        .TrafficLogFolder = TrafficLogFolder
                        .LogLevel = LogLevel
                        ' A profile without this attribute is assigned instance 1, so both the
                        ' all-instances filter (0) and the instance-1 filter include it.
                        .ServiceInstance = CInt(oHTXML.GetAttribute(oElement, "SERVICEINSTANCE", "1"))
                        .ProfileID = oHTXML.GetAttribute(oElement, "PROFILEID", "")
                        .ProfileName = oHTXML.GetAttribute(oElement, "PROFILENAME", "")
                        ' These flags treat an empty attribute as False, because CBool on an empty
                        ' string throws.
                        strValue = oHTXML.GetAttribute(oElement, "ENABLEDEBUGLOGGING", "False")
                        If Len(strValue) = 0 Then
                            .EnableDebugLogging = False
                        Else
                            .EnableDebugLogging = CBool(strValue)
                        End If
                        strValue = oHTXML.GetAttribute(oElement, "USEMESSAGEIDINACK", "")
                        If Len(strValue) = 0 Then
                            .IncludeMessageIDInACKS = False
                        Else
                            .IncludeMessageIDInACKS = CBool(strValue)
                        End If
                        strValue = oHTXML.GetAttribute(oElement, "RUNSTOREDPROCEDURE", "")
                        If Len(strValue) = 0 Then
                            .RunStoredProcedure = False
                        Else
                            .RunStoredProcedure = CBool(strValue)
                        End If
                        .StoredProcedureName = oHTXML.GetAttribute(oElement, "PROCEDURENAME", "")
                        strValue = oHTXML.GetAttribute(oElement, "PROFILEENABLED", "")
                        If Len(strValue) = 0 Then
                            .IsEnabled = False
                        Else
                            .IsEnabled = CBool(strValue)
                        End If
                        .MSHValidationXML = oHTXML.GetAttribute(oElement, "VALIDATIONXML", "")
                        strValue = oHTXML.GetAttribute(oElement, "MSHVALIDATION", "")
                        If Len(strValue) = 0 Then
                            .MSHValidation = False
                        Else
                            .MSHValidation = CBool(strValue)
                        End If
                        ' MSHValidationXML is kept only while MSHValidation is True. Otherwise it
                        ' is cleared below, so a disabled profile loaded here carries no
                        ' validation XML.
                        If .MSHValidation = True Then
                            Dim strSchema As String = .MSHValidationXML
                        End If
                        .APIKeyFile = oHTXML.GetAttribute(oElement, "APIKEYFILE", "")
                        If .MSHValidation = False Then
                            .MSHValidationXML = ""
                        End If
                        .HL7PortNumber = CInt(oHTXML.GetAttribute(oElement, "HL7PORTNUMBER", "0"))
                        ' These values go straight to CInt or CBool, so an empty or non-numeric
                        ' attribute throws and ends Refresh in its catch.
                        .UseMsgEventInNak = CBool(oHTXML.GetAttribute(oElement, "USEMSGEVENTINNAK", False.ToString))
                        .UseCACEAcks = CBool(oHTXML.GetAttribute(oElement, "USECACE", False.ToString))
                        .UseMSH10InACK = CInt(oHTXML.GetAttribute(oElement, "USEMSH10INACK", "0"))
                        .UseIdleTimeOut = CBool(oHTXML.GetAttribute(oElement, "USEIDLETIMEOUT", False.ToString))
                        .IdleTimeOutMinutes = CInt(oHTXML.GetAttribute(oElement, "IDLETIMEOUT", "60"))
                        .ProfileShortName = oHTXML.GetAttribute(oElement, "SHORTNAME", "")
                        ' Accepts either a hyphen-separated hex list or a 0x-prefixed comma list,
                        ' and normalizes both to the hyphen form. For example, "0x1A,0x2B" becomes
                        ' "1A-2B". An empty value falls back to the controller's ANSIBOM, rendered
                        ' as hyphen-separated hex.
                        strValue = oHTXML.GetAttribute(oElement, "BOM", "")
                        If InStr(strValue, "0x") <> 0 Then
                            strValue = Replace(strValue, "0x", "")
                            strValue = Replace(strValue, ",", "-")
                        End If
                        If Len(strValue) = 0 Then
                            strValue = MyHL7Controller.Utilities.ToAsciiHexString(MyHL7Controller.Utilities.ANSIBOM, "-")
                        End If
                        .BOMString = strValue
                        ' Same normalization and fallback, using ANSIEOM.
                        strValue = oHTXML.GetAttribute(oElement, "EOM", "")
                        If InStr(strValue, "0x") <> 0 Then
                            strValue = Replace(strValue, "0x", "")
                            strValue = Replace(strValue, ",", "-")
                        End If
                        If Len(strValue) = 0 Then
                            strValue = MyHL7Controller.Utilities.ToAsciiHexString(MyHL7Controller.Utilities.ANSIEOM, "-")
                        End If
                        .EOMString = strValue
                        ' The segment delimiter gets the same normalization and fallback with
                        ' ANSISegmentDelimiter, and is stored in SOMString.
                        strValue = oHTXML.GetAttribute(oElement, "SEGMENTDELIMITER", "")
                        If InStr(strValue, "0x") <> 0 Then
                            strValue = Replace(strValue, "0x", "")
                            strValue = Replace(strValue, ",", "-")
                        End If
                        If Len(strValue) = 0 Then
                            strValue = MyHL7Controller.Utilities.ToAsciiHexString(MyHL7Controller.Utilities.ANSISegmentDelimiter, "-")
                        End If
                        .SOMString = strValue
                        ' GovernorWait is the value the table builders show in the THROTTLE
                        ' column.
                        .GovernorWait = CInt(oHTXML.GetAttribute(oElement, "GOVERNORWAIT", "0"))
                        .UserNotes = oHTXML.GetAttribute(oElement, "USERNOTES", "")
                    End With
                    _AllProfiles.Add(oProfile)
                End If
            Next
            oHTXML = Nothing
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Refresh()", 1003238)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the live list, not a copy.
    ''' </summary>
    Public Function GetAllProfiles() As List(Of ListenerProfile)
        Return _AllProfiles
    End Function
    ''' <summary>
    ''' Gives the same value as ProfilesCount.
    ''' </summary>
    Public Function RouterProfilesCount() As Integer
        Try
            Return _AllProfiles.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Always 9999, since both branches return the same constant.
    ''' </summary>
    Public ReadOnly Property EnabledProfilesAllowed() As Integer
        Get
            Try
                Return 9999
            Catch ex As Exception
                Return 9999
            End Try
        End Get
    End Property
    Public ReadOnly Property ProfilesCount() As Integer
        Get
            Try
                Return _AllProfiles.Count
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts what GetEnabledProfiles returns for the instance, so 0 or any negative number counts
    ''' enabled profiles across all instances.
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
    ''' <summary>The enabled profiles of one service instance; 0 counts those of every instance.</summary>
    Default Public ReadOnly Property NumberOfEnabled(ByVal intServiceInstance As Integer) As Integer
        Get
            Return EnabledProfileCount(intServiceInstance)
        End Get
    End Property
    ''' <summary>
    ''' Returns a new list holding the same profile objects. Changing a profile in it changes the
    ''' profile held in _AllProfiles, while adding to or removing from the list does not. An
    ''' argument of 0 or less turns off the instance filter, and the order follows _AllProfiles.
    ''' </summary>
    Public Function GetEnabledProfiles(ByVal intServiceInstance As Integer) As List(Of ListenerProfile)
        Try
            Dim oEnabledProfiles As New List(Of ListenerProfile)
            Dim blFilter As Boolean = False
            If intServiceInstance > 0 Then blFilter = True
            For intProfiles As Integer = 0 To _AllProfiles.Count - 1
                Dim oProfile As ListenerProfile = _AllProfiles.Item(intProfiles)
                If oProfile.IsEnabled Then
                    If blFilter = False Then
                        oEnabledProfiles.Add(oProfile)
                    Else
                        If oProfile.ServiceInstance = intServiceInstance Then
                            oEnabledProfiles.Add(oProfile)
                        End If
                    End If
                End If
            Next
            Return oEnabledProfiles
        Catch ex As Exception
            Return New List(Of ListenerProfile)
        End Try
    End Function
End Class
