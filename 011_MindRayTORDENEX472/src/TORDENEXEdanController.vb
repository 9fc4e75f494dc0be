' Drives an external HL7 interface that lives in one folder as three executables: a server, a
' client and a configuration program. The constructor checks that folder and those files and only
' then sets InterfaceIsRunnable; every public action returns False at once while it is False.
' Server commands go out as "COMMAND|<keyword>" strings over a new SimpleSender on a fixed port,
' and whether a program runs is checked by process name. One shared EdanInterfaceStatus is
' overwritten by UpdateStatus and by data arriving through DataArrived, and GetStatus hands out a
' copy of it. Failures are recorded in LastException rather than thrown, so callers test the
' Boolean result and then read LastError.
Option Explicit On
Imports UltraPortCalviRex472

Public Class TORDENEXEdanController
    ''' <summary>
    ''' Holds the most recent failure; most command methods call ClearErrors before their own
    ''' checks, so an error from an earlier call does not outlive the next attempt.
    ''' </summary>
    Public Property LastException As New HL7Exception
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any exception raised while recording an error is swallowed, so calling this from a Catch
    ''' block can never throw a second time.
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
    ''' <summary>
    ''' Declared WithEvents so that DataArrived is handled here; each command assigns a new sender,
    ''' and the handler follows the variable to the new object.
    ''' </summary>
    Private WithEvents MySender As SimpleSender
    ''' <summary>
    ''' Every sender the class creates connects on this port, and UpdateStatus puts it into its
    ''' connection error text.
    ''' </summary>
    Private Const SERVERAPIPORTNUMBER As Integer = 59040
    ''' <summary>
    ''' The names without ".exe" are what the process checks use; the file-name fields stay empty
    ''' until the constructor builds them from the interface folder.
    ''' </summary>
    Friend ClientApplicationName As String = "UltraPortEdanClient", ClientApplicationFileName As String = ""
    Friend ConfigApplicationFileName As String = "", ConfigApplicationName As String = "UPEdanConfig"
    Friend ServerApplicationFileName As String = "", ServerApplicationName As String = "UltraPortEdanServer", ConfigXMLFileName As String = ""
    Friend MyController As UltraPortHL7Controller
    Private MyUtils As New UltraPortHL7Controller.HL7Utilities
    Private MyApplicationChecker As New clsApplicationIsRunning

    ''' <summary>
    ''' Both start empty or False, so an instance whose constructor exits early reports nothing
    ''' runnable and every action declines.
    ''' </summary>
    Private _InterfaceFolder As String = "", _InterFaceIsRunnable As Boolean = False
    Public LASTSTATUSMESSAGE As String = ""
    Private MyStatus As New EdanInterfaceStatus
    ''' <summary>
    ''' The default StatusDate is a day old, so the first call always refreshes; after that, a
    ''' status stamped at 10:00 is returned as cached at 10:59 and refreshed at 11:00 or later.
    ''' </summary>
    Public Function GetStatus() As EdanInterfaceStatus
        'get the status from the latest message received or openas needed
        If (Now - MyStatus.StatusDate).TotalHours >= 1 Then UpdateStatus()
        ' The caller gets a separate object whose scalar fields are captured now, so later updates
        ' to the shared status do not change what was returned.
        Return MyStatus.Copy
    End Function

    '*****************************************************************************************
    'Is everything is in place to run the interface?
    '*****************************************************************************************
    Public Property InterfaceIsRunnable As Boolean
        Private Set(value As Boolean)
            _InterFaceIsRunnable = value
        End Set
        Get
            Return _InterFaceIsRunnable
        End Get
    End Property
    '*****************************************************************************************
    'The path to the calviRex/EDAN interface files on the server
    '*****************************************************************************************
    Public Property InterfaceFolder As String
        Private Set(value As String)
            _InterfaceFolder = value
        End Set
        Get
            Return _InterfaceFolder
        End Get
    End Property
    Public ReadOnly Property Utilities As UltraPortHL7Controller.HL7Utilities
        Get
            Return MyUtils
        End Get
    End Property
    '*****************************************************************************************
    'The path to the calviRex/EDAN interface files
    '*****************************************************************************************
    Public Sub New(calviRexFolder As String)
        ' Checks run in order: blank folder, folder exists, server exe, client exe, config exe.
        ' The first one that fails records its own error number and leaves InterfaceIsRunnable
        ' False; EdanConfig.xml is checked only when the server is launched.
        Try
            ' A Nothing argument throws here and ends in the Catch below with error 234099 instead
            ' of a specific message.
            If calviRexFolder.Trim.Length = 0 Then
                SetException("Invalid EDAN interface folder.", "~Constructor()", 234090)
                Exit Sub
            End If
            ' The stored folder is joined directly to file names below, so the value that
            ' AddABackSlash returns must end in a separator.
            _InterfaceFolder = MyUtils.AddABackSlash(calviRexFolder.Trim)
            If System.IO.Directory.Exists(InterfaceFolder) = False Then
                SetException("Interface folder not found", "~Constructor()", 234091)
                Exit Sub
            End If
            ConfigApplicationFileName = InterfaceFolder & ConfigApplicationName & ".exe"
            ServerApplicationFileName = InterfaceFolder & ServerApplicationName & ".exe"
            ClientApplicationFileName = InterfaceFolder & ClientApplicationName & ".exe"
            If System.IO.File.Exists(ServerApplicationFileName) = False Then
                SetException("EDAN Server interface application not installed in EDAN folder", "~Constructor()", 234092)
                Exit Sub
            End If
            If System.IO.File.Exists(ClientApplicationFileName) = False Then
                SetException("EDAN Client interface application not installed in EDAN folder", "~Constructor()", 234093)
                Exit Sub
            End If
            If System.IO.File.Exists(ConfigApplicationFileName) = False Then
                SetException("EDAN interface configuration application not installed in EDAN folder", "~Constructor()", 234094)
                Exit Sub
            End If
            ConfigXMLFileName = InterfaceFolder & "EdanConfig.xml"
            ' The controller and its sender are created only once every file has been found, and
            ' the runnable flag is set last, so an exception at any earlier step leaves the
            ' interface unrunnable.
            MyController = New UltraPortHL7Controller(ACTIVATIONHANDLE)
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            InterfaceIsRunnable = True
        Catch ex As Exception
            SetException(ex.Message, "~Constructor()", 234099)
        End Try
    End Sub
#Region "Server Connection Tasks"
    Public ReadOnly Property ServerIsRunning As Boolean
        Get
            ' Reports only whether a process with this name exists; it does not test whether the
            ' port answers.
            Return MyApplicationChecker.IsApplicationRunning(ServerApplicationName)
        End Get
    End Property
    Public ReadOnly Property ClientIsRunning As Boolean
        Get
            Return MyApplicationChecker.IsApplicationRunning(ClientApplicationName)
        End Get
    End Property
#End Region
#Region "Interface/Client/Server Tasks"
    ''' <summary>
    ''' Success means only that the open call succeeded; unlike the server launch, no check is made
    ''' afterwards that the configuration program is running.
    ''' </summary>
    Public Function LaunchConfigurationProgram() As Boolean
        Try
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            If MyUtils.OpenAnyFileOrURL(ConfigApplicationFileName, "") = False Then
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
    '***********************************************************************************************************
    'Launches the calviRex-to-EDAN-HL7 server from an inactive state
    '***********************************************************************************************************
    Public Function LaunchEDANServer(Optional blnAutoStart As Boolean = False, Optional blnAutoHide As Boolean = False) As Boolean
        Try
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            If ServerIsRunning = True Then
                SetException(ServerApplicationName & ".exe is already running.", "LaunchEDANServer()", 190896)
                Return False
            End If
            If System.IO.File.Exists(ConfigXMLFileName) = False Then
                SetException("EDAN interface has not been configured", "~Constructor()", 234095)
                Return False
            End If
            ClearErrors()

            Dim strStartParams As String = ""
            ' Flags map to one start parameter: hide and start gives "AUTOHIDDEN", hide alone
            ' gives "AUTOHIDE", start alone gives "AUTOSTART", and neither passes an empty string.
            If blnAutoHide = True Then
                If blnAutoStart = True Then 'not the only way for it to work on the server
                    strStartParams = "AUTOHIDDEN"
                Else
                    strStartParams = "AUTOHIDE"
                End If
            ElseIf blnAutoStart = True Then
                strStartParams = "AUTOSTART"
            End If

            If MyUtils.OpenAnyFileOrURL(ServerApplicationFileName, strStartParams) = False Then
                SetException("Error launching server application", "LaunchEDANServer()", 3012787)
                Return False
            End If
            ' After the short wait the process list is checked again; a server that has not
            ' appeared by then is reported as a launch failure with 3012788, even when the open
            ' call succeeded.
            MyUtils.BlockAndWaitFor(100)
            If ServerIsRunning = False Then
                SetException("Error launching server application", "LaunchEDANServer()", 3012788)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "LaunchEDANServer()", 423099)
            Return False
        End Try
    End Function
    'Commands to the server are sent as 'KEYWORD|PARAM|PARAM|PARAM...')
    Public Function StopHL7Interface() As Boolean
        Try
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            ClearErrors()
            If ServerIsRunning = False Then
                SetException("Server is not running.", "StopHL7Interface()", 689608)
                Return False
            End If
            ' Replacing the field also moves the DataArrived handler to the new sender, so any
            ' reply on this connection reaches InternalUpdateStatus.
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            With MySender
                If .Connect(True) = False Then
                    SetException(.LastError, "StopHL7Interface()", 689600)
                    Return False
                End If
                If .SendData("COMMAND|STOP") = True Then
                    MySender.Disconnect()
                    Return True
                Else
                    SetException(.LastError, "StopHL7Interface()", 689602)
                    Return False
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message, "StopHL7Interface()", 689606)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same sequence as StopHL7Interface with the START keyword and the same error numbers.
    ''' </summary>
    Public Function StartHL7Interface() As Boolean
        Try
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            ClearErrors()
            If ServerIsRunning = False Then
                SetException("Server is not running.", "StartHL7Interface()", 689608)
                Return False
            End If
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            With MySender
                If .Connect(True) = False Then
                    SetException(.LastError, "StartHL7Interface()", 689600)
                    Return False
                End If
                If .SendData("COMMAND|START") = True Then
                    MySender.Disconnect()
                    Return True
                Else
                    SetException(.LastError, "StartHL7Interface()", 689602)
                    Return False
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message, "StartHL7Interface()", 689606)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same connect, send and disconnect sequence with the HIDE keyword; its error numbers are
    ''' shared with ShowEDANServer.
    ''' </summary>
    Public Function HideEDANServer() As Boolean
        Try
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            ClearErrors()
            If ServerIsRunning = False Then
                SetException("Server is not running.", "HideEDANServer()", 39908)
                Return False
            End If
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            With MySender
                If .Connect(True) = False Then
                    SetException(.LastError, "HideEDANServer()", 39909)
                    Return False
                End If
                If .SendData("COMMAND|HIDE") = True Then
                    MySender.Disconnect()
                    Return True
                Else
                    SetException(.LastError, "HideEDANServer()", 39919)
                    Return False
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message, "HideEDANServer()", 466298)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirror of HideEDANServer using the SHOW keyword.
    ''' </summary>
    Public Function ShowEDANServer() As Boolean
        Try
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            ClearErrors()
            If ServerIsRunning = False Then
                SetException("Server is not running.", "ShowEDANServer()", 39908)
                Return False
            End If
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            With MySender
                If .Connect(True) = False Then
                    SetException(.LastError, "ShowEDANServer()", 39909)
                    Return False
                End If
                If .SendData("COMMAND|SHOW") = True Then
                    MySender.Disconnect()
                    Return True
                Else
                    SetException(.LastError, "ShowEDANServer()", 39919)
                    Return False
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message, "ShowEDANServer()", 466298)
            Return False
        End Try
    End Function
    'Closing the server can lead to the connection being lost 
    'Order of steps to shut down the server:
    '1. Send it the STOP command and come back 
    '   once it's closing, or done waiting and ready to close
    '2. Send a CLOSE command and come back
    Public Function CloseEDANServer() As Boolean

        ' Escalates in stages: ask the server to close and poll for up to 5 seconds; if it is
        ' still running, kill it for up to 1.5 seconds; only then kill the client for up to 1.5
        ' seconds.
        Try
            '**********************************************************************************
            'WRAPPER ENVIRONMENT
            '**********************************************************************************
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            ClearErrors()
            ' An absent server counts as already closed and returns True without touching the
            ' client process.
            If ServerIsRunning = False Then Return True
            Dim dteEndTime As DateTime = Now.AddSeconds(5)
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            With MySender
                If .Connect(True) = False Then
                    Dim s As String = .LastError
                End If
                ' If the server exits inside the 5 second window, the method returns here without
                ' disconnecting the sender or killing the client.
                If .SendData("COMMAND|CLOSE") = True Then
                    While dteEndTime > Now
                        MyUtils.BlockAndWaitFor(10)
                        If ServerIsRunning = False Then Return True
                    End While
                End If
                MySender.Disconnect()
            End With
            ' Each pass kills the process found by name and then waits briefly; the loop ends
            ' early as soon as the process is gone.
            dteEndTime = Now.AddSeconds(1.5)
            While Now < dteEndTime
                If ServerIsRunning = False Then Exit While
                UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ServerApplicationName).Kill()
                MyUtils.BlockAndWaitFor(25)
            End While
            ' The client is killed only on this path, that is, when the server did not exit by
            ' itself after the CLOSE command.
            If ClientIsRunning = True Then
                dteEndTime = Now.AddSeconds(1.5)
                While Now < dteEndTime
                    If ClientIsRunning = False Then Exit While
                    UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ClientApplicationName).Kill()
                    MyUtils.BlockAndWaitFor(25)
                End While
            End If
            ' The result depends only on the server; a client that survived its kill loop does not
            ' make this return False.
            If ServerIsRunning = True Then
                SetException("Error stopping the EDAN Server", "CloseEDANServer()", 493245)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "CloseEDANServer()", 90384)
            Return False
        End Try
    End Function
#End Region
#Region "Status Methods"
    'Updates the EDAN status from the console server 
    Public Function UpdateStatus() As Boolean
        ' True means the status object was refreshed, not that the interface is up. Each branch
        ' fills MyStatus according to which processes exist, with StatusDate set to now.
        Try
            If InterfaceIsRunnable = False Then Return False
            '--------------------------------------------------------------------------------------------------------------------
            LASTSTATUSMESSAGE = ""
            Dim blnIsRunning As Boolean = ServerIsRunning
            If blnIsRunning = False Then
                With MyStatus
                    .ServerAppIsRunning = blnIsRunning
                    .ClientAppIsRunning = ClientIsRunning
                    .ServerAppIsRunning = False
                    .StatusDate = Now
                    .HL7MessagesSent = 0
                    .ClientState = "UNKNOWN"
                    .LastException.SetException("Server application is not running")
                End With
                Return True
            End If
            ' An open connection from an earlier command is closed before the process checks and
            ' the new connection below.
            If MySender.IsConnected = True Then MySender.Disconnect()
            '--- We're not querying the server's current status, since it currently
            '    does not register sent messages.
            'But we are querying the server o see if there is a client running.
            If ClientIsRunning = False Then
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
            ' When the connection succeeds, nothing in MyStatus changes here, StatusDate included;
            ' only data the server sends, handled by DataArrived, updates it. Without such data
            ' the status stays stale and GetStatus keeps calling this method.
            MySender = MyController.NewSimpleSender(SERVERAPIPORTNUMBER)
            If MySender.Connect(True) = False Then
                With MyStatus
                    .ClientAppIsRunning = ClientIsRunning
                    .ServerAppIsRunning = True
                    .ClientState = "UNKNOWN"
                    .HL7MessagesSent = 0
                    .StatusDate = Now
                    .LastException.SetException("Cannot connect to Server application on port#" & SERVERAPIPORTNUMBER.ToString, "UpdateStatus()", 43300)
                End With
            Else
                ' Gives any reply a brief moment to arrive on the new connection before the method
                ' returns.
                MyUtils.BlockAndWaitFor(10)
            End If
            Return True

        Catch ex As Exception
            SetException(ex.Message, "UpdateStatus()", 153009)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Process checks take priority over the message: when either program is missing, the text is
    ''' never parsed and the status reflects the missing process.
    ''' </summary>
    Private Sub InternalUpdateStatus(strStatus As String)

        Try
            If InterfaceIsRunnable = False Then Exit Sub
            With MyStatus
                .ServerAppIsRunning = ServerIsRunning
                .ClientAppIsRunning = ClientIsRunning
                ' A client running without its server is reported as "UNKNOWN"; when both are down
                ' the state is "OFFLINE".
                If .ServerAppIsRunning = False Then
                    If .ClientAppIsRunning = True Then
                        .ClientState = "UNKNOWN"
                    Else
                        .ClientState = "OFFLINE"
                    End If
                    .HL7MessagesSent = 0
                    .StatusDate = Now
                    .LastException.SetException("Server Application is not running.")
                    Exit Sub
                End If
                If .ClientAppIsRunning = False Then
                    .ClientState = "OFFLINE"
                    .HL7MessagesSent = 0
                    .StatusDate = Now
                    .LastException.SetException("Client Application is not running.")
                    Exit Sub
                End If
            End With
            'status message format: STATUS|<ClientAppIsRunning>|<ClientState>|<NumHL7messagesSent>|<StatusDate>
            If strStatus.IndexOf("STATUS|") = 0 Then
                Dim strParsed() As String = strStatus.Split("|"c)
                If UBound(strParsed) >= 4 Then
                    With MyStatus
                        ' Field 1 is not read; the client flag is forced True because the client
                        ' process was found above. Example: "STATUS|x|READY|12|<date>" sets
                        ' ClientState to "READY" and HL7MessagesSent to 12.
                        .ClientAppIsRunning = True
                        .ServerAppIsRunning = True
                        .ClientState = strParsed(2)
                        ' A non-numeric count or an unparseable date throws here, after
                        ' ClientState has been assigned, so the status can be left partly updated.
                        ' The error goes to the controller's LastException, not to MyStatus.
                        .HL7MessagesSent = CInt(strParsed(3))
                        .StatusDate = CDate(strParsed(4))
                        .ClearErrors()
                    End With
                End If
            End If

        Catch ex As Exception
            SetException(ex.Message, "UpdateStatusMessage()", 300199)
        End Try

    End Sub
    ''' <summary>
    ''' The raw text is stored before parsing, so data that is not a status reply can still be read
    ''' from LASTSTATUSMESSAGE.
    ''' </summary>
    Private Sub MySender_DataArrived(RouterID As String, strSocketData As String, nConnectedToPort As Integer, strConnectedToIPAddress As String) Handles MySender.DataArrived
        LASTSTATUSMESSAGE = strSocketData
        Call InternalUpdateStatus(strSocketData)
    End Sub
#End Region
End Class
''' <summary>
''' Snapshot of interface health; its setters and constructor are Friend, so only this assembly can
''' create and change instances, and outside callers only read them.
''' </summary>
Public Class EdanInterfaceStatus
    Public Property LastException As New HL7Exception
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
    Public ReadOnly Property StatusMessageString As String
        Get
            ' Anything stamped 24 hours ago or more is treated as absent, which includes a new
            ' instance, whose StatusDate starts one day back.
            If (Now - StatusDate).TotalHours >= 24 Then
                Return "No current status is available"
            End If
            Dim s As String = "Server: "
            ' ServerAppIsRunning is exposed as an Integer, where True reads back as -1, so the
            ' test is for non-zero rather than for 1.
            If ServerAppIsRunning <> 0 Then
                s &= "[RUNNING] "
            Else
                s &= "[OFFLINE] "
            End If

            ' The client part of the text is fixed and does not depend on ClientAppIsRunning.
            s &= "Client: On Demand "
            s &= "State: [" & ClientState & "] HL7 Sent [" & HL7MessagesSent.ToString & "] as of [" & StatusDate.ToLongTimeString & "]"
            If HasError = True Then
                ' Uses ExceptionMessage here, whereas LastError returns ExtendedErrorMessage.
                s &= " ERROR: " & LastException.ExceptionMessage
            End If
            Return s
        End Get
    End Property
    Friend Function Copy() As EdanInterfaceStatus
        Dim MyCopy As New EdanInterfaceStatus
        With MyCopy
            ' Assigns the result of LastException.Copy rather than sharing the reference directly.
            .LastException = LastException.Copy
            .ClientState = ClientState
            .ClientAppIsRunning = ClientAppIsRunning
            .HL7MessagesSent = HL7MessagesSent
            .ServerAppIsRunning = ServerAppIsRunning
            .StatusDate = StatusDate
        End With
        Return MyCopy
    End Function

    Private _HL7MessagesSent As Integer = 0
    Public Property HL7MessagesSent As Integer
        Get
            Return _HL7MessagesSent
        End Get
        Friend Set(value As Integer)
            _HL7MessagesSent = value
        End Set
    End Property

    ''' <summary>
    ''' Starting a day back makes GetStatus refresh on first use and makes StatusMessageString
    ''' report that no status is available until a real date is set.
    ''' </summary>
    Private _StatusDate As Date = Now.AddDays(-1)
    Public Property StatusDate As Date
        Get
            Return _StatusDate
        End Get
        Friend Set(value As Date)
            _StatusDate = value
        End Set
    End Property

    ''' <summary>
    ''' Each status update overwrites this starting value with "UNKNOWN", "OFFLINE" or the state
    ''' text from the server.
    ''' </summary>
    Private _ClientStatus As String = "On Demand"
    Public Property ClientState As String
        Get
            Return _ClientStatus
        End Get
        Friend Set(value As String)
            _ClientStatus = value
        End Set
    End Property

    Private _ClientAppIsRunning As Boolean = False
    Public Property ClientAppIsRunning As Boolean
        Get
            Return _ClientAppIsRunning
        End Get
        Friend Set(value As Boolean)
            _ClientAppIsRunning = value
        End Set
    End Property
    Private _ServerAppIsRunning As Boolean = False
    ''' <summary>
    ''' Stored in a Boolean field, so any non-zero value set here becomes True, and reading it back
    ''' gives -1 for True and 0 for False.
    ''' </summary>
    Public Property ServerAppIsRunning As Integer
        Get
            Return _ServerAppIsRunning
        End Get
        Friend Set(value As Integer)
            _ServerAppIsRunning = value
        End Set
    End Property

    ''' <summary>
    ''' Friend, so only code in this assembly, such as Copy and the controller, can create
    ''' instances.
    ''' </summary>
    Friend Sub New()
    End Sub
End Class
