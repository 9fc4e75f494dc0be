' Runs as a Windows service that hosts HL7 TCP/IP listeners for one service instance number, which
' selects a subset of the enabled listener profiles. OnStart reloads the profiles, optionally pins
' the process to a CPU subset, raises thread and process priority, and builds a TCPIPListeners
' object that the startup timer then starts. Only instance 1 also purges old log files, with a
' one-minute timer that gates each run through DateOfNextFileMaintenance. Listener error events
' are written to the Application event log, each handler throttling repeats from the same profile.
' OnStop stops and releases the listeners.
Imports System.ServiceProcess
Imports System.Diagnostics
Imports System.Timers
Imports UltraPortHL7FW462.UltraPortHL7Controller
Imports UltraPortHL7FW462
''' <summary>
''' Service class whose WithEvents fields carry state from OnStart to the timer and listener event
''' handlers.
''' </summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class UPSQLHL7Listener4
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Created in OnStart and set to Nothing in OnStop; the startup timer checks it for Nothing
    ''' before starting anything.
    ''' </summary>
    Private WithEvents MyListeners As TCPIPListeners = Nothing

    ''' <summary>
    ''' Assigned only when the service instance is 1; no other instance enables the maintenance
    ''' timer that uses it.
    ''' </summary>
    Private WithEvents MyFileMaintenance As UPFileMaintenance = Nothing

    Private WithEvents MyFileMaintenanceTimer As New Timers.Timer
    Private WithEvents MyStartUpTimer As New Timers.Timer
    ''' <summary>
    ''' Starts a year in the past, so the check against Now always passes until OnStart sets a real
    ''' due time.
    ''' </summary>
    Private DateOfNextFileMaintenance As Date = Now.AddYears(-1)
    Private MyHL7Controller As New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE)
    ''' <summary>
    ''' Replaced in OnStart by the enabled profiles for this service instance, then handed to the
    ''' listeners.
    ''' </summary>
    Private MyProfilesToRun As List(Of ListenerProfile) = New List(Of ListenerProfile)

    Private NextLogErrorDate As Date = Now.AddSeconds(-1)
    Private lstLogErrorHandle As String = "ABCDEF"
    Private lstLogErrorType As String = "NA"
    Private NextLogQErrorDate As Date = Now.AddSeconds(-1)
    Private lstLogQErrorHandle As String = "ABCDEF"
    Private lstLogQErrorType As String = "NA"

    ''' <summary>
    ''' Restricts the process to a subset of the CPUs in a fixed four-bit mask, and does so only on
    ''' multi-processor machines; any exception is swallowed, leaving affinity unchanged.
    ''' </summary>
    Private Sub ChangeMyCPUAffinity()

        Try

            Dim cpuBits As Integer = 15 ' for binary 1111

            If Environment.ProcessorCount > 1 Then

                ' GetBitMasks(15) returns {1, 2, 4, 8}, four entries.
                Dim tmpInts() As Integer = GetBitMasks(cpuBits)

                ' With four entries the inner test fails, so the two highest bits are combined: 8
                ' Or 4 = 12, which selects CPUs 2 and 3.
                If tmpInts.Length > 3 Then

                    If tmpInts.Length > 7 Then
                        Dim tInt As Integer = tmpInts(tmpInts.Length - 1) Or
                                              tmpInts(tmpInts.Length - 2) Or
                                              tmpInts(tmpInts.Length - 3) Or
                                              tmpInts(tmpInts.Length - 4)
                        Process.GetCurrentProcess.ProcessorAffinity = tInt

                    Else
                        Dim tInt As Integer = tmpInts(tmpInts.Length - 1) Or
                                              tmpInts(tmpInts.Length - 2)
                        Process.GetCurrentProcess.ProcessorAffinity = tInt

                    End If
                Else

                    ' Reached only when fewer than four bits are set; it picks the single highest
                    ' one.
                    Process.GetCurrentProcess.ProcessorAffinity = tmpInts(tmpInts.Length - 1)

                End If

            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Splits a value into its single-bit masks, lowest bit first, trimmed to the count found; for
    ''' example 15 gives {1, 2, 4, 8}, and 0 gives {0}.
    ''' </summary>
    Private Function GetBitMasks(inValue As Integer) As Integer()

        Dim MyBitMasks(31) As Integer
        Dim i As Integer
        Dim J As Integer

        ' Only bits 0 to 30 are tested here, because 2 to the power 31 does not fit in an Integer.
        For z As Integer = 0 To 30
            J = CInt(Math.Pow(2, z))
            If ((inValue And J) <> 0) Then
                MyBitMasks(i) = J
                i += 1
            End If
        Next

        ' Bit 31 is the sign bit and is tested against Integer.MinValue; a nonzero result converts
        ' to True.
        If inValue And Integer.MinValue Then
            MyBitMasks(i) = Integer.MinValue
            i += 1
        End If

        If i > 0 Then
            Dim tMyBitMasks(i - 1) As Integer
            For x As Integer = 0 To UBound(tMyBitMasks)
                tMyBitMasks(x) = MyBitMasks(x)

            Next
            Return tMyBitMasks

        Else
            Return {0}

        End If

    End Function

    ''' <summary>
    ''' Creates the event source under the Application log the first time, then writes the entry;
    ''' failures are swallowed so that logging never throws into the caller.
    ''' </summary>
    Private Sub WriteToEventLog(strMessage As String, Optional enEventType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)

        Try

            If Not System.Diagnostics.EventLog.SourceExists(Me.ServiceName) Then

                System.Diagnostics.EventLog.CreateEventSource(Me.ServiceName, "Application")

            End If

            Me.EventLog.WriteEntry(strMessage,
                                   enEventType)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Startup order matters: profiles are reloaded before their CPU, priority and per-instance
    ''' settings are read, and the listeners are built here but started by the startup timer.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            ' *****************************************************************************************************************
            ' *** Always reload the profile xml when the service is started
            ' ***
            ListenerEXMain.MyListenerProfiles.Refresh()

            If ListenerEXMain.MyListenerProfiles.UseSingleCPU = True Then
                ChangeMyCPUAffinity()
            End If

            ' *****************************************************************************************************************
            ' *** Set thread and processor priorities
            ' ***
            Try

                ' This raises only the thread that runs OnStart, not the listener threads.
                If Threading.Thread.CurrentThread.Priority <> Threading.ThreadPriority.Highest Then

                    Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Highest

                End If

                Dim myProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess

                If myProcess.PriorityClass <> ListenerEXMain.MyListenerProfiles.MyProcessPriorityClass Then

                    myProcess.PriorityClass = ListenerEXMain.MyListenerProfiles.MyProcessPriorityClass

                End If

            Catch ex As Exception
                WriteToEventLog("Error resetting thread priority: " + ex.Message, EventLogEntryType.Error)
            End Try

            ' *****************************************************************************************************************
            ' *** Write to the EventLog
            ' ***
            WriteToEventLog("Service start request received - PC=" + Process.GetCurrentProcess.PriorityClass.ToString + " - PR=" + Threading.Thread.CurrentThread.Priority.ToString)

            Dim tProfileName As String = ""

            Select Case ListenerEXMain.SERVICEINSTANCE

                ' Only values above 6 are rejected here; every other value, including 0, goes to
                ' Case Else.
                Case Is > 6

                    ' *****************************************************************************************************************
                    ' *** OK, get out before causing an error and fix the service to listen only on Services 1 thru 6
                    ' ***
                    tProfileName = "Invalid Services Instance Number - must specify values 1 - 6"

                    WriteToEventLog(tProfileName, EventLogEntryType.Information)

                    ' Stop is requested from inside OnStart, and Exit Sub skips all of the
                    ' listener setup.
                    Me.Stop()

                    Exit Sub

                Case Else

                    With ListenerEXMain.MyListenerProfiles

                        If .NumberOfEnabled(ListenerEXMain.SERVICEINSTANCE) = 0 Then

                            ' *****************************************************************************************************************
                            ' *** Get out if there are no profiles to monitor for this instance
                            ' ***
                            tProfileName = "There are no enabled UltraPort Listener Profiles assigned to Service Instance #" + ListenerEXMain.SERVICEINSTANCE.ToString

                            WriteToEventLog(tProfileName, EventLogEntryType.Information)

                            Me.Stop()

                            Exit Sub

                        Else

                            ' *****************************************************************************************************************
                            ' *** Reload the list of profiles for this instance
                            ' ***
                            MyProfilesToRun = .GetEnabledProfiles(ListenerEXMain.SERVICEINSTANCE)

                        End If

                    End With

                    ' File maintenance runs only in instance 1, so several instances never purge
                    ' the same Logs folder.
                    If ListenerEXMain.SERVICEINSTANCE = 1 Then

                        ' *****************************************************************************************************************
                        ' *** Reset the file maintenance process
                        ' ***
                        MyFileMaintenance = MyHL7Controller.NewFileMaintenanceObject

                        MyFileMaintenanceTimer.Interval = 60000 ' every minute

                        With MyFileMaintenance
                            ' The retention is converted from days to hours, so 7 days gives 168
                            ' hours.
                            .MinimumFileAgeInHours = ListenerEXMain.MyListenerProfiles.KeepLogsForDays * 24
                            .AddFolderAndFileExtension(MyHL7Controller.Utilities.InstallationFolder +
                                                       "Logs\", "log,xml")
                        End With

                        ' The first run is due 60 to 180 seconds after start; because the timer
                        ' ticks every minute, the purge starts on the first tick at or after that
                        ' time.
                        DateOfNextFileMaintenance = Now.AddSeconds(MyHL7Controller.Utilities.RandomInteger(60, 180))

                        WriteToEventLog("File Maintenance Timer Enabled. Next file maintenance at " + DateOfNextFileMaintenance.ToLongTimeString,
                                        EventLogEntryType.Information)

                        MyFileMaintenanceTimer.Enabled = True

                    End If

                    ' *****************************************************************************************************************
                    ' *** Set up new TCP/IP Listeners
                    ' ***
                    MyListeners = New TCPIPListeners(MyHL7Controller,
                                                     MyProfilesToRun)

                    ' StartAllListeners runs on the timer's thread about 100 ms later, not inside
                    ' OnStart.
                    MyStartUpTimer.Interval = 100

                    MyStartUpTimer.Enabled = True

            End Select

        Catch ex As Exception
            WriteToEventLog("ERROR: " + ex.Message, EventLogEntryType.Error)
            Me.Stop()
        End Try

    End Sub
    ''' <summary>
    ''' Stops every listener and waits 100 ms before releasing the object, so the startup timer
    ''' finds Nothing from then on.
    ''' </summary>
    Protected Overrides Sub OnStop()

        Try

            WriteToEventLog("Service stop request received", EventLogEntryType.Information)

            If IsNothing(MyListeners) = False Then

                MyListeners.StopAllListeners()

                Threading.Thread.Sleep(100)

                MyListeners = Nothing

            End If

        Catch ex As Exception
            WriteToEventLog("System Error In Stop: " + ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Disables itself before starting, so the listeners are started once for each OnStart.
    ''' </summary>
    Private Sub MyStartUpTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles MyStartUpTimer.Elapsed

        Try

            If IsNothing(MyListeners) = True Then Exit Sub

            MyStartUpTimer.Enabled = False

            ' *****************************************************************************************************************
            ' *** Start all TCP/IP Listeners
            ' ***
            MyListeners.StartAllListeners()


        Catch ex As Exception
            WriteToEventLog("System Error In Start: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fires every minute but works only once DateOfNextFileMaintenance has passed, which spaces
    ''' purges about an hour apart.
    ''' </summary>
    Private Sub MyFileMaintenanceTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles MyFileMaintenanceTimer.Elapsed

        Try

            If Now < DateOfNextFileMaintenance Then Exit Sub

            ' Pushing the due time ahead before the purge makes any tick that fires while the
            ' purge is running return early, since Timers.Timer may raise Elapsed again on another
            ' thread.
            DateOfNextFileMaintenance = Now.AddHours(1)

            MyFileMaintenance.StartMaintenance()

            ' Set again after the purge, so the next run is an hour after this one finishes.
            DateOfNextFileMaintenance = Now.AddHours(1)

        Catch ex As Exception
            ' A failed purge is retried after 5 minutes instead of an hour.
            DateOfNextFileMaintenance = Now.AddMinutes(5)
        End Try

    End Sub
    ''' <summary>
    ''' Logs the purge count; CancelMaintenance is left as it was passed in.
    ''' </summary>
    Private Sub MyFileMaintenance_MaintenanceCompleted(sFolder As String, NumberOfFilesPurged As Integer, ByRef CancelMaintenance As Boolean) Handles MyFileMaintenance.MaintenanceCompleted

        Try
            WriteToEventLog("File maintenance completed, " + NumberOfFilesPurged.ToString + " files purged.", EventLogEntryType.Information)

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The static locals hold the time and handle of the last logged warning, shared by all calls
    ''' to this handler.
    ''' </summary>
    Private Sub MyListeners_FileAccessError(ByVal sListenerHandle As String,
                                            ByVal strErrorMessage As String) Handles MyListeners.FileAccessError

        ' Starting 31 seconds in the past lets the very first error pass the 30-second test.
        Static NextFileAccessError As Date = Now.AddSeconds(-31)
        Static strFileAccessErrorProfile As String = ""
        Try

            ' A warning is logged if 30 seconds have passed or the profile differs from the last
            ' one logged. For example, A at 0 s is logged, A at 10 s is dropped, B at 12 s is
            ' logged, and A at 13 s is logged again because the handle changed.
            If NextFileAccessError <= Now.AddSeconds(-30) Or strFileAccessErrorProfile <> sListenerHandle Then

                NextFileAccessError = Now

                strFileAccessErrorProfile = sListenerHandle


                Dim strError As String = "Profile: " + sListenerHandle + System.Environment.NewLine + strErrorMessage

                WriteToEventLog(strError, EventLogEntryType.Warning)

            End If

        Catch ex As Exception
            ' The time is reset even on failure, so the fallback message also starts a new
            ' 30-second window.
            NextFileAccessError = Now
            WriteToEventLog(sListenerHandle + " - " + ex.Message, EventLogEntryType.Warning)
        End Try

    End Sub
    ''' <summary>
    ''' Same throttling as the file access handler, but with a 5-second window, and entries are
    ''' written as errors.
    ''' </summary>
    Private Sub MyListeners_SystemError(ByVal sListenerHandle As String,
                                        ByVal sErrorMessage As String) Handles MyListeners.SystemError

        Static NextSystemError As Date = Now.AddSeconds(-31)
        Static strSystemErrorProfile As String = ""

        Try

            ' With the starting value 31 seconds back, the first call always passes; after that,
            ' repeats from the same profile within 5 seconds are dropped.
            If NextSystemError <= Now.AddSeconds(-5) Or strSystemErrorProfile <> sListenerHandle Then

                NextSystemError = Now

                strSystemErrorProfile = sListenerHandle

                Dim strError As String = "Profile: " + sListenerHandle + System.Environment.NewLine + sErrorMessage

                WriteToEventLog(strError, EventLogEntryType.Error)

            End If

        Catch ex As Exception
            NextSystemError = Now
            WriteToEventLog(sListenerHandle + " - SYSTEM ERROR: " + ex.Message, EventLogEntryType.Error)
        End Try


    End Sub


#Region " Windows Service Template "

    ''' <summary>
    ''' Designer pattern: InitializeComponent sets ServiceName, which WriteToEventLog also uses as
    ''' the event source name.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only managed components are disposed, and only when called from Dispose rather than from
        ' a finalizer.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        ' ServiceBase.Run hands these objects to the Service Control Manager and blocks until the
        ' services stop.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New UPSQLHL7Listener4}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        '
        'UPSQLHL7Listener4
        '
        Me.ServiceName = "UPSQLHL7Listener4"

    End Sub

#End Region

End Class
