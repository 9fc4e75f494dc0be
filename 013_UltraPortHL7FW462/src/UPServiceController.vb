' Wraps one Windows service, named at construction, in cached state that Refresh fills from
' ServiceController status and from the WMI Win32_Service record (description, start mode,
' executable path). The Is* properties read that cache. They call Refresh themselves only the
' first time any of them runs on an instance, so later changes are seen only after another
' Refresh. StartService and StopService check startability or stoppability, issue the command,
' then poll Refresh every 100 ms until the target state or the clamped timeout. Failures do not
' throw: they return False, Nothing or an empty list, and record details in LastException, which
' each public function clears on entry.
Imports System.Management
Imports System.ServiceProcess
Public Class UPServiceController
    ''' <summary>
    ''' Parent controller whose Utilities.AddABackSlash is called by Refresh and GetServiceExePath
    ''' whenever a non-empty path is found.
    ''' </summary>
    Friend _ParentController As UltraPortHL7Controller
    ''' <summary>
    ''' Shared error slot: failure paths write here through SetException instead of throwing, and
    ''' ClearErrors resets it.
    ''' </summary>
    Public Property LastException As HL7Exception = New HL7Exception

    Public Sub ClearErrors()
        LastException.Clear()
    End Sub

    ''' <summary>
    ''' Any exception raised while recording the error is swallowed, so reporting from inside a
    ''' Catch block cannot itself throw to the caller.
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
    ''' Values 1 to 7 match ServiceControllerStatus numerically; Unknown = 0 marks a state never
    ''' read, an unrecognised status, or a lookup reset by Clear.
    ''' </summary>
    Public Enum UPServiceStateEnum
        Unknown = 0
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    ''' <summary>
    ''' Seconds, kept within 5 to 60 by the setter.
    ''' </summary>
    Private _StartStopTimeOut As Integer = 30
    Public Property StartStopTimeOut() As Integer
        Get
            Return _StartStopTimeOut
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range values are clamped rather than rejected: setting 2 stores 5, setting 90
            ' stores 60, and setting 30 stores 30.
            If Value < 5 Then
                _StartStopTimeOut = 5
                Return
            End If
            If Value > 60 Then
                _StartStopTimeOut = 60
                Return
            End If
            _StartStopTimeOut = Value
        End Set
    End Property

    Public Function StopService() As Boolean
        Try
            ClearErrors()
            Refresh()
            If Me.IsStoppable = False Then
                SetException("The service cannot be stopped at this time.", "StopService()", 433801)
                Return False
            End If
            Dim svc As ServiceController = GetServiceController()
            ' GetServiceController has already recorded the error when it returns Nothing.
            If IsNothing(svc) Then Return False
            ' The deadline is fixed before Stop is issued, so time spent inside svc.Stop counts
            ' against StartStopTimeOut.
            Dim dtEstTimeOut As DateTime = DateTime.Now.AddSeconds(Me.StartStopTimeOut)
            svc.Stop()
            Dim nCount As Integer = 0
            ' Polls every 100 ms with a fresh Refresh. After the deadline passes, the loop needs
            ' two expired checks before exiting, so with the default 30 s it gives up after
            ' roughly 30.1 s.
            Do While True
                System.Threading.Thread.Sleep(100)
                Refresh()
                If ServiceState = UPServiceStateEnum.Stopped Then Return True
                If DateTime.Now > dtEstTimeOut Then
                    nCount = nCount + 1
                    If nCount >= 2 Then Exit Do
                End If
            Loop
            ' Reached only on timeout; for example, a service still in StopPending ends here with
            ' False.
            SetException("Stop Command Issued, but the service did not stop.", "StopService()", 433802)
            Return False
        Catch ex As Exception
            SetException(ex.Message, "StopService()", 100328)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Starts a stopped service with the given arguments, or resumes a paused one; on the resume
    ''' path the arguments go unused because Continue takes none.
    ''' </summary>
    Public Function StartService(ByVal StartingArguments As String()) As Boolean
        Try
            ClearErrors()
            Refresh()
            If Me.IsStartable = False Then
                SetException("The service is not startable at this time.", "StartService()", 433901)
                Return False
            End If
            Dim svc As ServiceController = GetServiceController()
            If IsNothing(svc) Then Return False
            ' ServiceState here is the value cached by the Refresh call just above.
            If ServiceState = UPServiceStateEnum.Paused Then
                svc.Continue()
            Else
                svc.Start(StartingArguments)
            End If
            ' Unlike StopService, the deadline starts only after the command returns.
            Dim dtEstTimeOut As DateTime = DateTime.Now.AddSeconds(Me.StartStopTimeOut)
            Dim nCount As Integer = 0
            Do While True
                System.Threading.Thread.Sleep(100)
                Refresh()
                ' Success needs IsRunning, which also requires that the cached StartMode is not
                ' Disabled.
                If IsRunning = True Then Return True
                If DateTime.Now > dtEstTimeOut Then
                    nCount = nCount + 1
                    If nCount >= 2 Then Exit Do
                End If
            Loop
            SetException("Start Command Issued, but the service did not start.", "StartService()", 433902)
            Return False
        Catch ex As Exception
            SetException(ex.Message, "StartService()", 1004322)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same flow as the overload above, except that Start is called without arguments.
    ''' </summary>
    Public Function StartService() As Boolean
        Try
            ClearErrors()
            Refresh()
            If Me.IsStartable = False Then
                SetException("The service is not startable at this time.", "StartService()", 433901)
                Return False
            End If
            Dim svc As ServiceController = GetServiceController()
            If IsNothing(svc) Then Return False
            If ServiceState = UPServiceStateEnum.Paused Then
                svc.Continue()
            Else
                svc.Start()
            End If
            Dim dtEstTimeOut As DateTime = DateTime.Now.AddSeconds(Me.StartStopTimeOut)
            Dim nCount As Integer = 0
            Do While True
                System.Threading.Thread.Sleep(100)
                Refresh()
                If IsRunning = True Then Return True
                If DateTime.Now > dtEstTimeOut Then
                    nCount = nCount + 1
                    If nCount >= 2 Then Exit Do
                End If
            Loop
            SetException("Start Command Issued, but the service did not start.", "StartService()", 433902)
            Return False
        Catch ex As Exception
            SetException(ex.Message, "StartService()", 1004322)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Any state other than Unknown counts as registered. Refresh leaves Unknown after a failed
    ''' status read, so such a service reads as unregistered.
    ''' </summary>
    Public ReadOnly Property IsRegistered() As Boolean
        Get
            ' Lazy first load: only the first Is* access on a new instance triggers Refresh; later
            ' reads return the cached values.
            If blnNeverRefreshed Then Refresh()
            If ServiceState = UPServiceStateEnum.Unknown Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property IsPaused() As Boolean
        Get
            If blnNeverRefreshed Then Refresh()
            If Me.IsRegistered = False Then Return False
            ' ToUpper makes the comparison case-insensitive; a StartMode of Unknown, set after a
            ' failed WMI read, is not treated as disabled.
            If StartMode.ToUpper = "DISABLED" Then Return False
            Select Case ServiceState
                Case UPServiceStateEnum.Paused
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' As the negation of IsRunning, this is True for unregistered and disabled services and for
    ''' every state other than Running.
    ''' </summary>
    Public ReadOnly Property IsNotRunning() As Boolean
        Get
            If IsRunning Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property IsRunning() As Boolean
        Get
            If blnNeverRefreshed Then Refresh()
            If Me.IsRegistered = False Then Return False
            If StartMode.ToUpper = "DISABLED" Then Return False
            Select Case ServiceState
                Case UPServiceStateEnum.Running
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' True for any of the four transitional states once the service is registered and not
    ''' disabled.
    ''' </summary>
    Public ReadOnly Property IsPending() As Boolean
        Get
            If blnNeverRefreshed Then Refresh()
            If Me.IsRegistered = False Then Return False
            If StartMode.ToUpper = "DISABLED" Then Return False
            Select Case ServiceState
                Case UPServiceStateEnum.ContinuePending
                    Return True
                Case UPServiceStateEnum.PausePending
                    Return True
                Case UPServiceStateEnum.StartPending
                    Return True
                Case UPServiceStateEnum.StopPending
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Stoppable means running, so StopService refuses paused and pending services.
    ''' </summary>
    Public ReadOnly Property IsStoppable() As Boolean
        Get
            If blnNeverRefreshed Then Refresh()
            If Me.IsRegistered = False Then Return False
            If Me.IsRunning Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' True for an unregistered service as well as for one whose start mode is Disabled.
    ''' </summary>
    Public ReadOnly Property IsDisabled() As Boolean
        Get
            If blnNeverRefreshed Then Refresh()
            If Me.IsRegistered = False Then Return True
            If StartMode.ToUpper = "DISABLED" Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Only Stopped and Paused are startable, and StartService resumes the Paused case with
    ''' Continue.
    ''' </summary>
    Public ReadOnly Property IsStartable() As Boolean
        Get
            If blnNeverRefreshed Then Refresh()
            If Me.IsRegistered = False Then Return False
            If StartMode.ToUpper = "DISABLED" Then Return False
            Select Case ServiceState
                Case UPServiceStateEnum.ContinuePending, UPServiceStateEnum.PausePending,
                 UPServiceStateEnum.Running, UPServiceStateEnum.StartPending,
                 UPServiceStateEnum.StopPending, UPServiceStateEnum.Unknown
                    Return False
                Case UPServiceStateEnum.Stopped, UPServiceStateEnum.Paused
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Formats the cached fields only and does not call Refresh, so the values are as old as
    ''' LastRefreshed.
    ''' </summary>
    Public ReadOnly Property DisplayStatus() As String
        Get
            Return "Service Name: " & ServiceName & Environment.NewLine &
                "Display Name: " & DisplayName & Environment.NewLine &
                "Status: " & Status & Environment.NewLine &
                "State: " & ServiceState.ToString() & Environment.NewLine &
                "Start Mode: " & StartMode & Environment.NewLine &
                "Last Refreshed: " & LastRefreshed.ToShortTimeString() & Environment.NewLine &
                "Description: " & Description
        End Get
    End Property
    Private _Description As String = ""
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property
    Private _ServicePath As String = ""
    Public ReadOnly Property ServicePath() As String
        Get
            Return _ServicePath
        End Get
    End Property
    ''' <summary>
    ''' An empty path returns False without touching the file system, and any exception also yields
    ''' False; the path is tested as a directory.
    ''' </summary>
    Public ReadOnly Property ServicePathExists() As Boolean
        Get
            Try
                If _ServicePath.Length = 0 Then Return False
                Return IO.Directory.Exists(_ServicePath)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Private _ServiceState As UPServiceStateEnum = UPServiceStateEnum.Unknown
    Public ReadOnly Property ServiceState() As UPServiceStateEnum
        Get
            Return _ServiceState
        End Get
    End Property
    Private _Status As String = ""
    Public ReadOnly Property Status() As String
        Get
            Return _Status
        End Get
    End Property
    Private _StartMode As String = ""
    Public ReadOnly Property StartMode() As String
        Get
            Return _StartMode
        End Get
    End Property
    ''' <summary>
    ''' Until Refresh gets past its empty-name check, this reads as one year before the instance was
    ''' created.
    ''' </summary>
    Private _LastRefreshed As DateTime = DateTime.Now().AddYears(-1)
    Public ReadOnly Property LastRefreshed() As DateTime
        Get
            Return _LastRefreshed
        End Get
    End Property
    Private _DisplayName As String = ""
    Public ReadOnly Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
    End Property
    Private _ServiceName As String = ""
    Public ReadOnly Property ServiceName() As String
        Get
            Return _ServiceName
        End Get
    End Property
    ''' <summary>
    ''' Resets to the unregistered defaults. _StartMode and _ServiceName are left as they were, so
    ''' StartMode keeps the value from the last successful WMI read.
    ''' </summary>
    Private Sub Clear()
        Try
            _DisplayName = "Not Registered"
            _ServiceState = UPServiceStateEnum.Unknown
            _IsRegistered = False
            _Description = "Unknown"
            _Status = "N/A"
            _ServicePath = ""
        Catch ex As Exception

        End Try
    End Sub
    Private _IsRegistered As Boolean = False
    ''' <summary>
    ''' Finds the service's PathName by enumerating every Win32_Service instance; any failure
    ''' returns an empty list.
    ''' </summary>
    Public Function GetServiceExePath() As List(Of String)
        Try
            ClearErrors()
            Dim sList As New List(Of String)
            Dim svc As ServiceController = GetServiceController()
            ' ClearErrors ran just above, so this catches only a failure to construct the
            ' ServiceController.
            If Me.LastException.IsException Then Return sList
            ' Reading IsRegistered triggers the one-time lazy Refresh if none has run yet.
            Dim b As Boolean = IsRegistered

            Dim oClass As ManagementClass = New ManagementClass("Win32_Service")
            ' Each installed service is compared by Name, and every match with a non-empty
            ' PathName is added.
            For Each o As ManagementBaseObject In oClass.GetInstances()
                Dim sName As String = o("Name").ToString
                If sName = svc.ServiceName Then
                    Dim strPath = CStr(o.GetPropertyValue("PathName"))
                    ' Unlike Refresh, this keeps the raw PathName, including any quotes, and only
                    ' applies AddABackSlash.
                    If strPath.Length > 0 Then
                        strPath = _ParentController.Utilities.AddABackSlash(strPath)
                        sList.Add(strPath)
                    End If
                End If
            Next
            ' No match, or only empty paths, is recorded as not found while the empty list is
            ' still returned.
            If sList.Count = 0 Then
                SetException("Path for Service Name [" & svc.ServiceName & "] not found.", "GetServiceExePath()", 800123)
            End If
            Return sList

        Catch ex As Exception
            SetException(ex.Message, "GetServiceExePath()", 112030)
        End Try
        Return New List(Of String)
    End Function
    ''' <summary>
    ''' Returns a new ServiceController for ServiceName, or Nothing with LastException set if
    ''' construction throws.
    ''' </summary>
    Public Function GetServiceController() As ServiceController
        Try
            ClearErrors()
            Dim svc As ServiceController = New ServiceController(Me.ServiceName)
            Return svc
        Catch ex As Exception
            SetException(ex.Message, "GetServiceController()", 1003288)
            Return Nothing
        End Try
    End Function
    Private blnNeverRefreshed As Boolean = True
    ''' <summary>
    ''' Rebuilds the cache from the live service. It returns True even when only the WMI part fails,
    ''' and False with the cache reset when the name is empty or the status read throws.
    ''' </summary>
    Public Function Refresh() As Boolean
        Try
            ClearErrors()
            _ServicePath = ""
            ' Set before any early return, so the lazy Is* check never triggers a second Refresh,
            ' even after a failure.
            blnNeverRefreshed = False
            Try
                ' An empty name resets the cache and returns False without recording an error.
                If Len(Me.ServiceName) = 0 Then
                    Clear()
                    Return False
                End If
                _LastRefreshed = DateTime.Now
                ' The controller is disposed at End Using and status is read only once, so later
                ' changes need another Refresh.
                Using svc As ServiceController = New ServiceController(Me.ServiceName)
                If IsNothing(svc) Then
                    Clear()
                    Return True
                End If
                Dim strSvcName As String = svc.ServiceName
                _DisplayName = svc.DisplayName
                ' Reading Status for a name with no installed service throws, which reaches the
                ' outer Catch and leaves the state Unknown through Clear.
                Select Case svc.Status
                    Case ServiceControllerStatus.ContinuePending
                        _Status = "ContinuePending"
                        _ServiceState = UPServiceStateEnum.ContinuePending
                    Case ServiceControllerStatus.Paused
                        _Status = "Paused"
                        _ServiceState = UPServiceStateEnum.Paused
                    Case ServiceControllerStatus.PausePending
                        _Status = "PausePending"
                        _ServiceState = UPServiceStateEnum.PausePending
                    Case ServiceControllerStatus.Running
                        _Status = "Running"
                        _ServiceState = UPServiceStateEnum.Running
                    Case ServiceControllerStatus.StartPending
                        _Status = "StartPending"
                        _ServiceState = UPServiceStateEnum.StartPending
                    Case ServiceControllerStatus.Stopped
                        _Status = "Stopped"
                        _ServiceState = UPServiceStateEnum.Stopped
                    Case ServiceControllerStatus.StopPending
                        _Status = "StopPending"
                        _ServiceState = UPServiceStateEnum.StopPending
                    Case Else 'Unknown
                        _Status = "Unknown"
                        _ServiceState = UPServiceStateEnum.Unknown
                End Select
                ' WMI failures stay inside this block: status and display name remain valid and
                ' the function still returns True.
                Try
                    ' The name is wrapped by local_Squote to form the WQL object path key.
                    Dim oTest As ManagementObject = New ManagementObject("Win32_Service.Name=" & local_Squote(svc.ServiceName))
                    oTest.Get()
                    _Description = Convert.ToString(oTest.Item("Description"))
                    _StartMode = oTest.Item("StartMode").ToString
                    _ServicePath = oTest.GetPropertyValue("PathName").ToString
                    ' Every double quote is removed before GetFilePath and AddABackSlash run, so a
                    ' quoted path is handled like an unquoted one.
                    If InStr(_ServicePath, """") > 0 Then
                        _ServicePath = Replace(_ServicePath, """", "")
                    End If
                    If _ServicePath.Length > 0 Then
                        Dim strPath = GetFilePath(_ServicePath)
                        _ServicePath = _ParentController.Utilities.AddABackSlash(strPath)
                    End If

                Catch ex As Exception
                    ' These are placeholder values; a StartMode of Unknown is not Disabled, so the
                    ' Is* checks then rely on ServiceState alone.
                    _Description = "ERROR retrieving description from WMI"
                    _StartMode = "Unknown"
                    _ServicePath = ""
                End Try
                End Using

            Catch ex As Exception
                ' Failures in the ServiceController part land here, where the error is recorded
                ' and the cache reset to unregistered.
                SetException(ex.Message, "Refresh()", 123311)
                Clear()
                Return False
            End Try
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Refresh()", 123310)
            Clear()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps text in single quotes and doubles any embedded ones for a WQL key value; for example,
    ''' A'B becomes 'A''B'.
    ''' </summary>
    Private Function local_Squote(ByVal x As String) As String
        Dim xx As String = x & "" 'Force Nothing values to be the empty string.
        Const Squote = "'"
        If InStr(xx, Squote) > 0 Then
            xx = Replace(xx, "'", "''")
        End If
        Return Squote & xx & Squote
    End Function
    Public Property IntegerTag As Integer
    Public Property Tag As String

#Region "Initialize"
    ''' <summary>
    ''' Stores only the name and the parent; no lookup happens until Refresh or the first Is*
    ''' access.
    ''' </summary>
    Friend Sub New(ByVal strServiceName As String, oParent As UltraPortHL7Controller)
        Me.IntegerTag = 0
        Me.Tag = ""
        _ServiceName = strServiceName
        _ParentController = oParent
    End Sub
#End Region
End Class
