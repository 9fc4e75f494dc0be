' Manages an external server program, client program and configuration program that must all sit
' in one folder, and reports their state as an HL7 interface status. The constructor checks the
' folder and the three executables, then creates the HL7 controller and a socket sender;
' InterfaceIsRunnable is set only when every check passes, and every public operation returns
' False at once while it is not set. Launch methods start the executables, while the start, stop,
' hide, show and close methods each open a fresh sender and send one "COMMAND|..." text to the
' running server. Status is kept in one shared MindRayInterfaceStatus object, filled by
' UpdateStatus from process checks and by the sender's DataArrived event, which parses "STATUS|"
' replies; GetStatus hands out copies. Failures are not thrown to callers: they are recorded in
' LastException and signalled by a False return.
Imports System.IO
Imports UltraPortCalviRex472

Public Class TORDENEXMindRayController

    ''' <summary>
    ''' Shared error record for the whole controller. Most operations clear it once their
    ''' preconditions pass and set it on failure, so after a False return callers read HasError and
    ''' LastError for the reason.
    ''' </summary>
    Public Property LastException As New HL7Exception
    ''' <summary>
    ''' Declared WithEvents, so each time a method assigns a new sender here, DataArrived is rewired
    ''' to MySender_DataArrived and replies on that connection reach InternalUpdateStatus.
    ''' </summary>
    Private WithEvents MySender As SimpleSender
    'file paths----------------

    Friend ClientApplicationName As String = "UltraPortCalviRexClient"
    ''' <summary>
    ''' The file-name fields stay empty until the constructor has validated the folder, and are then
    ''' built as folder plus name plus ".exe".
    ''' </summary>
    Friend ClientApplicationFileName As String = ""
    Friend ConfigApplicationFileName As String = ""
    Friend ConfigApplicationName As String = "UPMindRayConfig"
    Friend ServerApplicationFileName As String = ""
    Friend ServerApplicationName As String = "UltraPortCalviRexServer"
    ''' <summary>
    ''' Only its path is set in the constructor. Its existence is checked later by
    ''' LaunchMindRayServer, so the interface can be runnable before it has been configured.
    ''' </summary>
    Friend ConfigXMLFileName As String = ""

    '-----
    Friend MyController As UltraPortHL7Controller
    Private MyUtils As New UltraPortHL7Controller.HL7Utilities
    Private MyApplicationChecker As New clsApplicationIsRunning
    Private _MindRayFolder As String = ""
    ''' <summary>
    ''' Becomes True only at the very end of a constructor in which nothing failed; any early Return
    ''' or exception leaves it False.
    ''' </summary>
    Private _InterFaceIsRunnable As Boolean = False
    ''' <summary>
    ''' Raw text of the last socket message received. UpdateStatus resets it to empty before
    ''' polling.
    ''' </summary>
    Public LASTSTATUSMESSAGE As String = ""
    Private MyStatus As New MindRayInterfaceStatus

#Region "Error stuff"
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Swallows any exception so that recording an error can never itself throw out of a caller's
    ''' Catch block.
    ''' </summary>
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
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

#End Region

    '------------------
    Public Function GetStatus() As MindRayInterfaceStatus
        ' Refreshes only when the stored status is at least one hour old. A new status object is
        ' dated one day in the past, so the first call always triggers UpdateStatus. A copy is
        ' returned so callers cannot change the shared object.
        If (Now - MyStatus.StatusDate).TotalHours >= 1 Then
            UpdateStatus()
        End If
        Return MyStatus.Copy
    End Function
    Public Property InterfaceIsRunnable As Boolean
        Get
            Return _InterFaceIsRunnable
        End Get
        Private Set(value As Boolean)
            _InterFaceIsRunnable = value
        End Set
    End Property
    Public Property MindRayFolder As String
        Get
            Return _MindRayFolder
        End Get
        Private Set(value As String)
            _MindRayFolder = value
        End Set
    End Property
    Public ReadOnly Property Utilities As UltraPortHL7Controller.HL7Utilities
        Get
            Return MyUtils
        End Get
    End Property
    ''' <summary>
    ''' Checks run in order: the folder argument is not blank, the folder exists, then the server,
    ''' client and configuration executables exist. The first failure records its own error number
    ''' and returns, leaving InterfaceIsRunnable False. A Nothing argument throws on Trim and is
    ''' caught below as a general constructor error.
    ''' </summary>
    Public Sub New(calviRexFolder As String)
        Try
            If (calviRexFolder.Trim.Length = 0) Then
                SetException("Invalid MindRay interface folder.", "~Constructor()", 234090)
                Return
            End If


            ' Paths are later built by plain concatenation with this value, so it is passed
            ' through AddABackSlash before any file name is appended.
            _MindRayFolder = MyUtils.AddABackSlash(calviRexFolder.Trim)

            If (Not Directory.Exists(MindRayFolder)) Then
                SetException("MindRay interface folder not found", "~Constructor()", 234091)
                Return
            End If

            ConfigApplicationFileName = MindRayFolder & ConfigApplicationName & ".exe"
            ServerApplicationFileName = MindRayFolder & ServerApplicationName & ".exe"
            ClientApplicationFileName = MindRayFolder & ClientApplicationName & ".exe"
            If (Not File.Exists(ServerApplicationFileName)) Then
                SetException("MindRay Server interface application not installed in MindRay folder", "~Constructor()", 234092)
                Return
            End If

            If (Not File.Exists(ClientApplicationFileName)) Then
                SetException("MindRay Client interface application not installed in MindRay folder", "~Constructor()", 234093)
                Return
            End If

            If (Not File.Exists(ConfigApplicationFileName)) Then
                SetException("MindRay interface configuration application not installed in MindRay folder", "~Constructor()", 234094)
                Return
            End If

            ConfigXMLFileName = MindRayFolder & "MindRayConfig.xml"

            ' The controller and the first sender, on the status port, are created only after all
            ' file checks have passed.
            MyController = New UltraPortHL7Controller(ACTIVATIONHANDLE)
            MySender = MyController.NewSimpleSender(SERVERSTATUSPORTNUMBER)
            InterfaceIsRunnable = True
        Catch ex As Exception
            SetException(ex.Message, "~Constructor()", 234099)
        End Try

    End Sub
    ''' <summary>
    ''' The process check uses the bare application name, so it finds the server however it was
    ''' started.
    ''' </summary>
    Public ReadOnly Property ServerIsRunning As Boolean
        Get
            Return MyApplicationChecker.IsApplicationRunning(ServerApplicationName)
        End Get
    End Property
    Public ReadOnly Property ClientIsRunning As Boolean
        Get
            Return MyApplicationChecker.IsApplicationRunning(ClientApplicationName)
        End Get
    End Property
    'LaunchConfigurationProgram()
    '------------------------------
    Public Function LaunchConfigurationProgram() As Boolean
        Try
            'configurationApplication
            '----------
            If (Not InterfaceIsRunnable) Then
                Return False
            End If
            ' The configuration program is started with no arguments. Success means only that the
            ' launch call succeeded; unlike the server launch, there is no check afterwards that
            ' the process is running.
            If (Not MyUtils.OpenAnyFileOrURL(ConfigApplicationFileName, "")) Then
                SetException("Error launching configuration program", "LaunchConfigurationProgram()", 3012787)
                Return False
            End If
            MyUtils.BlockAndWaitFor(100)
            Return True
        Catch ex As Exception
            SetException(ex.Message, "LaunchConfigurationProgram())", 423099)
            Return False
        End Try
    End Function

    'LaunchMindRayServer()
    '----------
    Public Function LaunchMindRayServer(Optional blnAutoStart As Boolean = False, Optional blnAutoHide As Boolean = False) As Boolean
        ' Refuses to start a second server instance or an unconfigured one. The two flags map to
        ' one command-line word: hide with start gives "AUTOHIDDEN", hide alone gives "AUTOHIDE",
        ' start alone gives "AUTOSTART", and neither gives an empty line.
        Dim strCMDLine As String
        Try
            If (Not InterfaceIsRunnable) Then
                Return False
            End If
            If (ServerIsRunning) Then
                SetException(ServerApplicationName & ".exe is already running.", "LaunchMindRayServer()", 190896)
                Return False
            End If
            If (Not File.Exists(ConfigXMLFileName)) Then
                SetException("MindRay interface has not been configured", "~Constructor()", 234095)
                Return False
            End If

            ' Errors from earlier calls are cleared only after the preconditions pass, so a
            ' refusal above still leaves its own error visible.
            ClearErrors()
            strCMDLine = ""
            If blnAutoHide Then
                If blnAutoStart Then
                    strCMDLine = "AUTOHIDDEN"
                Else
                    strCMDLine = "AUTOHIDE"
                End If
            Else
                If blnAutoStart Then
                    strCMDLine = "AUTOSTART"
                End If
            End If

            '---------------
            If (Not MyUtils.OpenAnyFileOrURL(ServerApplicationFileName, strCMDLine)) Then
                SetException("Error launching server application", "LaunchMindRayServer()", 3012787)
                Return False
            End If
            ' After a short pause, the launch is confirmed by looking for the server process. A
            ' launch call that succeeds but leaves no process gets a separate error number.
            MyUtils.BlockAndWaitFor(100)
            If (Not ServerIsRunning) Then
                SetException("Error launching server application", "LaunchMindRayServer()", 3012788)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "LaunchMindRayServer()", 423099)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires the server process. A new sender is created on the status port for each call,
    ''' connected, and sent "COMMAND|STOP". It is disconnected only when the send succeeds; on a
    ''' failed connect or send, the sender's LastError is copied into the controller's error.
    ''' </summary>
    Public Function StopHL7Interface() As Boolean
        Try
            If (Not InterfaceIsRunnable) Then
                Return False
            End If
            ClearErrors()
            If (Not ServerIsRunning) Then
                SetException("Server is not running.", "StopHL7Interface()", 689608)
                Return False
            End If

            MySender = MyController.NewSimpleSender(SERVERSTATUSPORTNUMBER)
            With MySender
                If (Not .Connect(True)) Then
                    SetException(.LastError, "StopHL7Interface()", 689600)
                    Return False
                End If

                If (.SendData("COMMAND|STOP")) Then
                    MySender.Disconnect()
                    Return True
                End If
                SetException(.LastError, "StopHL7Interface()", 689602)
                Return False
            End With
        Catch ex As Exception
            SetException(ex.Message, "StopHL7Interface()", 689606)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same sequence as StopHL7Interface, sending "COMMAND|START", with the same error numbers.
    ''' </summary>
    Public Function StartHL7Interface() As Boolean
        Try
            If (Not InterfaceIsRunnable) Then
                Return False
            End If

            ClearErrors()
            If (Not ServerIsRunning) Then
                SetException("Server is not running.", "StartHL7Interface()", 689608)
                Return False
            End If

            MySender = MyController.NewSimpleSender(SERVERSTATUSPORTNUMBER)
            With MySender
                If (Not .Connect(True)) Then
                    SetException(.LastError, "StartHL7Interface()", 689600)
                    Return False
                End If

                If (.SendData("COMMAND|START")) Then
                    MySender.Disconnect()
                    Return True
                End If
                SetException(.LastError, "StartHL7Interface()", 689602)
                Return False
            End With
        Catch ex As Exception
            SetException(ex.Message, "StartHL7Interface()", 689606)
            Return False
        End Try

    End Function


    'HideMindRayServer()
    '----------
    Public Function HideMindRayServer() As Boolean
        Try
            If (Not InterfaceIsRunnable) Then
                Return False
            End If
            ClearErrors()
            If (Not ServerIsRunning) Then
                SetException("Server is not running.", "HideMindRayServer()", 39908)
                Return False
            End If

            MySender = MyController.NewSimpleSender(SERVERSTATUSPORTNUMBER)
            With MySender
                If (Not .Connect(True)) Then
                    SetException(.LastError, "HideMindRayServer()", 39909)
                    Return False
                End If

                If (.SendData("COMMAND|HIDE")) Then
                    MySender.Disconnect()
                    Return True
                End If
                SetException(.LastError, "HideMindRayServer()", 39919)
                Return False
            End With
        Catch ex As Exception
            SetException(ex.Message, "HideMindRayServer()", 466298)
            Return False
        End Try
    End Function


    'ShowMindRayServer()
    '----------
    Public Function ShowMindRayServer() As Boolean
        Try
            If (Not InterfaceIsRunnable) Then
                Return False
            End If
            ClearErrors()
            If (Not ServerIsRunning) Then
                SetException("Server is not running.", "ShowMindRayServer()", 39908)
                Return False
            End If

            MySender = MyController.NewSimpleSender(SERVERSTATUSPORTNUMBER)
            With MySender
                If (Not .Connect(True)) Then
                    SetException(.LastError, "ShowMindRayServer()", 39909)
                    Return False
                End If

                If (.SendData("COMMAND|SHOW")) Then
                    MySender.Disconnect()
                    Return True
                End If
                SetException(.LastError, "ShowMindRayServer()", 39919)
                Return False
            End With
        Catch ex As Exception
            SetException(ex.Message, "ShowMindRayServer()", 466298)
            Return False
        End Try
    End Function


    'CloseMindRayServer()
    '----------
    Public Function CloseMindRayServer() As Boolean
        ' A server that is not running counts as success. Otherwise the method asks politely
        ' first, then uses force. It sends "COMMAND|CLOSE" and polls for up to 5 seconds for the
        ' process to exit. If the server is still running, it repeatedly kills the server process
        ' for up to 1.5 seconds, and then does the same to a running client. Only a server that
        ' survives all of this makes the result False.
        Try
            If (Not InterfaceIsRunnable) Then
                Return False
            End If
            Dim dt As Date
            ClearErrors()

            If (Not ServerIsRunning) Then
                Return True
            End If

            dt = Now.AddSeconds(5)
            MySender = MyController.NewSimpleSender(SERVERSTATUSPORTNUMBER)
            With MySender
                ' A failed connect does not end the method here. It still tries SendData and then
                ' falls through to forced termination.
                If (Not .Connect(True)) Then
                    Dim strErr As String = .LastError
                End If

                If (.SendData("COMMAND|CLOSE")) Then
                    Do While (dt > Now)
                        MyUtils.BlockAndWaitFor(10)
                        If (Not ServerIsRunning) Then
                            Return True
                        End If
                    Loop
                End If

                MySender.Disconnect()
            End With

            dt = Now.AddSeconds(1.5)
            Do While (Now < dt)
                If (Not ServerIsRunning) Then
                    Exit Do
                End If
                UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ServerApplicationName).Kill()
                MyUtils.BlockAndWaitFor(25)
            Loop

            ' The client is also stopped, but only the server's state decides the return value.
            If (ClientIsRunning) Then
                dt = Now.AddSeconds(1.5)
                Do While (Now < dt)
                    If (Not ClientIsRunning) Then
                        Exit Do
                    End If
                    UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ClientApplicationName).Kill()
                    MyUtils.BlockAndWaitFor(25)
                Loop
            End If
            If (ServerIsRunning) Then
                SetException("Error stopping the MindRay Server", "CloseMindRayServer()", 493245)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "CloseMindRayServer()", 90384)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True after any of three outcomes, each recorded on MyStatus rather than on the
    ''' controller's error. The server is down; the server runs but the client is down; or a
    ''' connection to the API port is attempted. When that connection succeeds, MyStatus is not
    ''' written here; values arrive later through DataArrived and InternalUpdateStatus.
    ''' </summary>
    Public Function UpdateStatus() As Boolean
        Try
            If (Not InterfaceIsRunnable) Then
                Return False
            End If
            LASTSTATUSMESSAGE = ""

            Dim blnServerIsRunning As Boolean = ServerIsRunning
            If (Not blnServerIsRunning) Then
                With MyStatus
                    .ServerAppIsRunning = blnServerIsRunning
                    .ClientAppIsRunning = ClientIsRunning
                    .ServerAppIsRunning = 0
                    .StatusDate = Now
                    .HL7MessagesSent = 0
                    .ClientState = "UNKNOWN"
                    .LastException.SetException("Server application is not running")
                End With
                Return True
            End If


            ' Drops any existing connection before the sender is replaced below. Replacing the
            ' sender also moves the DataArrived wiring to the new object.
            If (MySender.IsConnected) Then MySender.Disconnect()
            If (Not ClientIsRunning) Then
                With MyStatus
                    .ClientAppIsRunning = False
                    .ServerAppIsRunning = True
                    .StatusDate = Now
                    .HL7MessagesSent = 0
                    .ClientState = "OFFLINE"
                    .LastException.SetException("Client application is not running")
                End With
                Return True
            End If

            ' Uses the API port, unlike the command methods, which use the status port. The new
            ' sender stays connected after a successful return.
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            If (Not MySender.Connect(True)) Then
                With MyStatus
                    .ClientAppIsRunning = ClientIsRunning
                    .ServerAppIsRunning = True
                    .ClientState = "UNKNOWN"
                    .HL7MessagesSent = 0
                    .StatusDate = Now
                    .LastException.SetException("Cannot connect to Server application on port#" & SERVERAPIPORTNUMBER.ToString, "UpdateStatus()", 43300)
                End With
            Else
                MyUtils.BlockAndWaitFor(10)
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "UpdateStatus()", 153009)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Process state is re-checked before any message text is trusted. With the server down,
    ''' ClientState is "UNKNOWN" if the client still runs and "OFFLINE" if it does not; with only
    ''' the client down, it is "OFFLINE". Only when both run is the message parsed.
    ''' </summary>
    Private Sub InternalUpdateStatus(strStatus As String)
        Try
            If (Not InterfaceIsRunnable) Then
                Return
            End If
            With MyStatus
                .ServerAppIsRunning = ServerIsRunning
                .ClientAppIsRunning = ClientIsRunning
                If (Not .ServerAppIsRunning) Then
                    If (.ClientAppIsRunning) Then
                        .ClientState = "UNKNOWN"
                    Else
                        .ClientState = "OFFLINE"
                    End If
                    .HL7MessagesSent = 0
                    .StatusDate = Now
                    .LastException.SetException("Server Application is not running.")
                    Return
                End If

                If Not (.ClientAppIsRunning) Then
                    .ClientState = "OFFLINE"
                    .HL7MessagesSent = 0
                    .StatusDate = Now
                    .LastException.SetException("Client Application is not running.")
                    Return
                End If
            End With

            ' Only text that starts exactly with "STATUS|" is accepted; anything else leaves the
            ' process-based fields as just set.
            If Not (strStatus.IndexOf("STATUS|") = 0) Then
                Return
            End If

            Dim arrStat As String() = strStatus.Split("|"c)
            ' At least five fields are needed, so UBound must be 4 or more. For example,
            ' "STATUS|x|READY|12|10:30:00" gives ClientState "READY", 12 messages sent, and a date
            ' from "10:30:00"; field 1 is not used. If CInt or CDate fails, ClientState has
            ' already been changed, and the error goes to the controller, not to MyStatus.
            If UBound(arrStat) >= 4 Then
                With MyStatus
                    .ClientAppIsRunning = True
                    .ServerAppIsRunning = True
                    .ClientState = arrStat(2)
                    .HL7MessagesSent = CInt(arrStat(3))
                    .StatusDate = CDate(arrStat(4))
                    .ClearErrors()
                End With
            End If

        Catch ex As Exception
            SetException(ex.Message, "UpdateStatusMessage()", 300199)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the raw text before parsing, so LASTSTATUSMESSAGE shows what arrived even when parsing
    ''' rejects or fails on it.
    ''' </summary>
    Private Sub MySender_DataArrived(RouterID As String, strSocketData As String, nConnectedToPort As Integer, strConnectedToIPAddress As String) Handles MySender.DataArrived
        LASTSTATUSMESSAGE = strSocketData
        InternalUpdateStatus(strSocketData)
    End Sub

End Class ' TORDENEXMindRayController
''' <summary>
''' Status snapshot handed to callers. The constructor and all setters are Friend, so only this
''' assembly can create or change one; outside code gets copies through GetStatus.
''' </summary>
Public Class MindRayInterfaceStatus
    Public Property LastException As New HL7Exception
    Private _ServerAppIsRunning As Boolean = False
    Private _ClientAppIsRunning As Boolean = False
    Private _ClientStatus As String = "OFFLINE"
    ''' <summary>
    ''' Starts one day in the past so a new object counts as stale. GetStatus refreshes it, and
    ''' StatusMessageString reports that no current status is available.
    ''' </summary>
    Private _StatusDate As Date = Now.AddDays(-1)
    Private _HL7MessagesSent As Integer = 0

    Friend Sub New()
    End Sub

    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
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

    ''' <summary>
    ''' Anything 24 hours old or more is reported as unavailable. Otherwise one line is built, for
    ''' example "Server: [RUNNING] Client: [OFFLINE] State: [OFFLINE] HL7 Sent [0] as of [time]",
    ''' with " ERROR: " and the message added when an error is set. The time follows the current
    ''' culture's long time format.
    ''' </summary>
    Public ReadOnly Property StatusMessageString As String
        Get
            If (Now - StatusDate).TotalHours >= 24 Then
                Return "No current status is available"
            End If
            Dim strRet As String = "Server: "
            If (Me.ServerAppIsRunning) Then
                strRet = strRet & "[RUNNING] "
            Else : strRet = strRet & "[OFFLINE] "
            End If
            strRet = strRet & "Client: "
            If (Me.ClientAppIsRunning) Then
                strRet = strRet & "[RUNNING] "
            Else : strRet = strRet & "[OFFLINE] "
            End If
            strRet = strRet & "State: [" & Me.ClientState & "] HL7 Sent [" & Me.HL7MessagesSent.ToString & "] as of [" & Me.StatusDate.ToLongTimeString & "]"
            If (Me.HasError) Then
                strRet = strRet & " ERROR: " & Me.LastException.ExceptionMessage
            End If
            Return strRet

        End Get
    End Property

    ''' <summary>
    ''' The error record is duplicated through its own Copy, so later changes to the controller's
    ''' shared status do not reach a copy already handed out.
    ''' </summary>
    Friend Function Copy() As MindRayInterfaceStatus
        Return New MindRayInterfaceStatus With {.LastException = Me.LastException.Copy,
            .ClientState = Me.ClientState, .ClientAppIsRunning = Me.ClientAppIsRunning,
            .HL7MessagesSent = Me.HL7MessagesSent, .ServerAppIsRunning = Me.ServerAppIsRunning, .StatusDate = Me.StatusDate}
    End Function


    Public Property HL7MessagesSent As Integer
        Get
            Return _HL7MessagesSent
        End Get
        Friend Set(value As Integer)
            _HL7MessagesSent = value
        End Set
    End Property
    Public Property StatusDate As Date
        Get
            Return _StatusDate
        End Get
        Friend Set(value As Date)
            _StatusDate = value
        End Set
    End Property
    Public Property ClientState As String
        Get
            Return _ClientStatus
        End Get
        Friend Set(value As String)
            _ClientStatus = value
        End Set
    End Property
    Public Property ClientAppIsRunning As Boolean
        Get
            Return _ClientAppIsRunning
        End Get
        Friend Set(value As Boolean)
            _ClientAppIsRunning = value
        End Set
    End Property
    Public Property ServerAppIsRunning As Integer
        Get
            Return _ServerAppIsRunning
        End Get
        Friend Set(value As Integer)
            _ServerAppIsRunning = value
        End Set
    End Property
End Class
#Region "No interface stuff"

''' <summary>
''' Reports True if either lookup finds the program. The first is the process list by name, compared
''' case-insensitively; the second is FindProgramProcess. Any exception while checking is reported
''' as not running.
''' </summary>
Friend Class clsApplicationIsRunning
    Public Function IsApplicationRunning(ApplicationName As String) As Boolean
        Try

            Dim msProc() As System.Diagnostics.Process = Diagnostics.Process.GetProcessesByName(ApplicationName)
            If (Not msProc Is Nothing) Then
                For Each prc As Process In msProc
                    If prc.ProcessName.ToUpper = ApplicationName.ToUpper Then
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
#End Region
