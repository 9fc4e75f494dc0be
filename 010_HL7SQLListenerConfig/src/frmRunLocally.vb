' Runs the configured HL7 TCP listeners inside a window instead of a service, logging their events
' to a rich-text box and showing per-listener counts in a grid. Load builds a grid table from the
' enabled profiles, creates the listener set over MyProfilesToRun and sets up purging of the Logs
' folder. The start and stop buttons and menu items share StartALLListeners and StopAllListeners,
' which keep toolbar and menu enabled states matched, and a successful start also begins hourly
' log maintenance. A five-second status timer polls counts by short name. The shared IAMCLOSING
' flag, set on close, silences logging, stops polling and cancels any maintenance pass in
' progress.
Imports System.Threading
Imports UltraPortHL7FW462
Imports UltraPortHL7FW462.UltraPortHL7Controller
Imports System.Timers

Friend Class frmRunLocally
    ' Run the listeners without a service
    Private IAMCLOSING As Boolean = False
    ''' <summary>
    ''' Mirrors the Show/Hide heartbeat menu pair and is read only by the heartbeat handler.
    ''' </summary>
    Private SHOWTHEHEARTBEAT As Boolean = False
    ''' <summary>
    ''' Shown again in FormClosed, so it must be assigned before the form closes or that call fails
    ''' on Nothing.
    ''' </summary>
    Public ParentFormObject As FrmMain
    ''' <summary>
    ''' Set when the form instance is created, not when it loads, so the 5.2-minute window starts
    ''' counting at construction.
    ''' </summary>
    Private DEMOShutDownTime As Date = Now.AddMinutes(5.2D)
    Private WithEvents MyListeners As TCPIPListeners
    Private WithEvents MyFileMaintenance As UPFileMaintenance
    ''' <summary>
    ''' Ticks every minute once RunMaintenanceNow enables it. Whether a pass actually runs is
    ''' decided only by DateOfNextFileMaintenance.
    ''' </summary>
    Private WithEvents MyFileMaintenanceTimer As New Timers.Timer
    Private WithEvents MyDemoTimer As New Timers.Timer
    ''' <summary>
    ''' Starts a year in the past, so the first check after enabling would pass at once.
    ''' RunMaintenanceNow moves it an hour ahead.
    ''' </summary>
    Private DateOfNextFileMaintenance As DateTime = Date.Now.AddYears(-1)
    Private MyHL7Controller As New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE)
    ''' <summary>
    ''' Must be assigned before Load, because both TCPIPListeners and EnabledProfilesDataTable
    ''' receive it there.
    ''' </summary>
    Friend MyProfilesToRun As List(Of ListenerProfile)

    Private MyDataTable As DataTable
    ''' <summary>
    ''' Same signature as ChangeControlText, so Invoke can call it again on the UI thread.
    ''' </summary>
    Delegate Sub ChangeControlTextDelegate(ByVal ctrl As System.Windows.Forms.RichTextBox, ByVal [text] As String)
    Private Sub MouseON()
        Try
            ' Change to Hourglass cursor
            Me.Cursor = Cursors.WaitCursor
            ' DoEvents lets the wait cursor paint before the blocking work that follows.
            My.Application.DoEvents()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub MouseOFF()


        Try

            ' Change Cursor back to normal
            Me.Cursor = Cursors.Default
            My.Application.DoEvents()

        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Called from other threads as well: listener events and System.Timers.Timer handlers. Invoke
    ''' marshals synchronously, so the caller waits until the UI thread has written the line. Errors
    ''' while writing are swallowed.
    ''' </summary>
    Private Sub ChangeControlText(ByVal ctrl As RichTextBox, ByVal strMessage As String)
        If Me.InvokeRequired Then
            Dim d As New ChangeControlTextDelegate(AddressOf ChangeControlText)
            Me.Invoke(d, New Object() {ctrl, strMessage})
        Else
            ' Checked only on the UI-thread pass, after marshalling, so messages queued during
            ' close are dropped.
            If IAMCLOSING Then Exit Sub
            Try
                Dim strString As String
                With Now
                    strString = .ToLongTimeString & " " & strMessage & Environment.NewLine
                End With
                With ctrl
                    ' Clears the whole log once it passes 150,000 characters rather than trimming
                    ' it, which keeps memory bounded.
                    If .TextLength > 150000 Then .Text = ""
                    ' Inserting at position 0 puts the newest entry at the top. Each entry is the
                    ' current long time, a space, the message and a newline.
                    .SelectionStart = 0
                    .SelectionLength = 0
                    .SelectedText = strString
                End With    ' CTRL
                Application.DoEvents()

            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub Trace(ByVal strMessage As String)
        ChangeControlText(RTF1, strMessage)
    End Sub

    Private Sub frmRunLocally_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        IAMCLOSING = False
        ' Starts from the menu item's designer check state, so the flag and the menu agree from
        ' the start.
        SHOWTHEHEARTBEAT = ShowHeartbeatToolStripMenuItem.Checked
        ' ____________________________________________________
        MyStatusTimer.Interval = 5000D    'Five seconds
        ' ____________________________________________________
        MyListeners = New TCPIPListeners(MyHL7Controller, MyProfilesToRun)
        ' ____________________________________________________
        ' Create a DataTable with all Enabled listeners
        Dim dt As DataTable = ListenerEXMain.MyListenerProfiles.EnabledProfilesDataTable(MyProfilesToRun)
        ' An empty table with the grid schema. The profile rows are copied into it so that the
        ' count and status columns exist alongside the profile data.
        MyDataTable = BlankListenersDataTable()
        ' ____________________________________________________
        ' Setup File Maintenance Timer
        ' ____________________________________________________
        MyFileMaintenance = MyHL7Controller.NewFileMaintenanceObject
        ' Only the interval is set here. The timer stays off until listeners start successfully.
        MyFileMaintenanceTimer.Interval = 60000D    'Check File Maintenance app setting every minute
        With MyFileMaintenance
            ' Converts days to hours, so a 7-day setting means files must be older than 168 hours
            ' to be purged.
            .MinimumFileAgeInHours = ListenerEXMain.MyListenerProfiles.KeepLogsForDays * 24
            ' Extensions are passed as one comma-separated string.
            .AddFolderAndFileExtension(MyHL7Controller.Utilities.InstallationFolder & "Logs\", "log,xml")
        End With
        ' ____________________________________________________
        ' Add every profile in the table as a row to the Data Table
        ' ____________________________________________________
        For R As Integer = 0 To dt.Rows.Count - 1
            Dim NewDataRow As DataRow = MyDataTable.NewRow
            NewDataRow("RECEIVED") = 0
            NewDataRow("ACKS") = 0
            NewDataRow("DISPLAYSTATUS") = "Offline"
            For c As Integer = 0 To dt.Columns.Count - 1
                ' Copies by column name, so every column of the profile table must also exist in
                ' BlankListenersDataTable or the indexer throws.
                NewDataRow(dt.Columns(c).ColumnName) = dt.Rows(R)(dt.Columns(c).ColumnName)
            Next
            MyDataTable.Rows.Add(NewDataRow)
        Next
        ' Marks the copied rows as unchanged, so the bound table starts with no pending edits.
        MyDataTable.AcceptChanges()
        DG1.DataSource = MyDataTable
        '--------------------------------------
        ' START THE TIMER
        '-------------------------------------
        MyStatusTimer.Enabled = True
        '--------------------------------------

    End Sub

    Private Sub ShowDemoMessage()
        Try
            ' Shows the demo deadline in long time format. Any display failure is ignored.
            MessageBox.Show("You currently are operating with a DEMO license which has restricted functionality. This window will only operate until " & DEMOShutDownTime.ToLongTimeString & ". After that you will have to close this window and reopen it to process for another 5 minutes. " & ModLicenseSupport.DoubleSpace & "Click the 'Start Listener(s)' button to begin.", "Demo License", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs one pass at once, then sets the next due time an hour out before enabling the minute
    ''' timer. Timer ticks during the following hour therefore return early.
    ''' </summary>
    Private Sub RunMaintenanceNow()
        Try
            MyFileMaintenance.StartMaintenance()
            DateOfNextFileMaintenance = Date.Now.AddHours(1D)
            MyFileMaintenanceTimer.Enabled = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StopMaintenanceNow()
        Try
            ' The timer is disabled first so that it cannot start a new pass while the current one
            ' is being stopped.
            MyFileMaintenanceTimer.Enabled = False
            MyFileMaintenance.StopMaintenance()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Defines the grid schema. Column names must cover the profile table's columns plus RECEIVED,
    ''' ACKS and DISPLAYSTATUS. On failure it shows the error and returns Nothing.
    ''' </summary>
    Friend Function BlankListenersDataTable() As DataTable
        Try
            Dim dt As New DataTable

            With dt
                With .Columns
                    .Add(New DataColumn("PROFILENAME", GetType(String)))
                    .Add(New DataColumn("SHORTNAME", GetType(String)))
                    .Add(New DataColumn("PORTNUMBER", GetType(Integer)))
                    .Add(New DataColumn("RECEIVED", GetType(Integer)))
                    .Add(New DataColumn("ACKS", GetType(Integer)))
                    .Add(New DataColumn("DISPLAYSTATUS", GetType(String)))
                    .Add(New DataColumn("FILEEXTENSION", GetType(String)))
                    .Add(New DataColumn("THROTTLE", GetType(Integer)))
                    .Add(New DataColumn("DATAFOLDER", GetType(String)))
                    .Add(New DataColumn("SERVICEINSTANCE", GetType(Integer)))
                    .Add(New DataColumn("ISENABLED", GetType(Boolean)))
                    .Add(New DataColumn("PROFILEID", GetType(String)))
                End With
                ' The grid displays the default view, so rows appear ordered by profile name.
                .DefaultView.Sort = "PROFILENAME"
            End With
            Return dt
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
            Return Nothing
        End Try

    End Function

    Private Sub frmRunLocally_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Only the maintenance timer is disposed here. The listeners were already stopped in
        ' FormClosing.
        MyFileMaintenanceTimer.Dispose()
        ' Show the parent form
        ParentFormObject.Show()

    End Sub

    Private Sub ToolStripButton1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripButton1.Click
        StartALLListeners()
    End Sub

    ''' <summary>
    ''' StartAllListeners blocks until all listeners have started or failed and returns success as a
    ''' Boolean. On failure the Start button keeps its current state and Stop is disabled. An
    ''' exception enables both buttons so either action can be retried.
    ''' </summary>
    Private Sub StartALLListeners()
        Try
            With MyListeners
                Trace("Issuing Listener Start Command")
                ' Start the listeners. Note that this is NOT asynchronous so will block until complete
                If Not .StartAllListeners Then
                    Trace(.LastError)
                    ToolStripButton2.Enabled = False
                Else
                    ToolStripButton1.Enabled = False
                    ToolStripButton2.Enabled = True
                    ' Start File Maintenance right away and then hourly
                    RunMaintenanceNow()
                End If
            End With
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error!")
            ToolStripButton1.Enabled = True
            ToolStripButton2.Enabled = True
        End Try
        ' The menu items always copy the final button states, whichever path was taken.
        StartListenersToolStripMenuItem.Enabled = ToolStripButton1.Enabled
        StopListenersToolStripMenuItem.Enabled = ToolStripButton2.Enabled
    End Sub

    ''' <summary>
    ''' On failure Stop stays enabled so the user can retry. Maintenance is stopped whatever the
    ''' result, unless an exception is thrown first.
    ''' </summary>
    Private Sub StopAllListeners()
        Try
            With MyListeners
                If Not .StopAllListeners Then
                    Trace("Stop command failed: " & .LastException.ExceptionMessage)
                    ToolStripButton2.Enabled = True
                    ToolStripButton1.Enabled = False
                Else
                    ToolStripButton2.Enabled = False
                    ToolStripButton1.Enabled = True
                End If
            End With
            StopMaintenanceNow()
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error!")
            ToolStripButton1.Enabled = True
            ToolStripButton2.Enabled = True
        End Try
        StartListenersToolStripMenuItem.Enabled = ToolStripButton1.Enabled
        StopListenersToolStripMenuItem.Enabled = ToolStripButton2.Enabled
    End Sub

    Private Sub ToolStripButton2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripButton2.Click
        MouseON()
        StopAllListeners()
        MouseOFF()
    End Sub

    ' Listener Events
    Private Sub MyListeners_AcknowledgementSent(ByVal sListenerHandle As String, ByVal AckSent As UltraPortHL7FW462.HL7Message) Handles MyListeners.AcknowledgementSent
        ' A LogLevel above 1 turns on verbose per-ACK and per-connection messages. Errors and
        ' received messages are always logged.
        If ListenerEXMain.MyListenerProfiles.LogLevel > 1 Then
            Trace("Listener [" & sListenerHandle & "] ACK successfully delivered to sender.")
        End If
    End Sub

    Private Sub MyListeners_CodeBlueEvent(ByVal sListenerHandle As String, ByVal nPortNumber As Integer) Handles MyListeners.CodeBlueEvent
        Trace("Listener [" & sListenerHandle & "] ---CODE BLUE on Port: " & nPortNumber.ToString)
    End Sub

    Private Sub MyListeners_ConnectionAccepted(ByVal sListenerHandle As String, ByVal intNumberOfConnections As Integer) Handles MyListeners.ConnectionAccepted
        If ListenerEXMain.MyListenerProfiles.LogLevel > 1 Then
            Trace("Listener [" & sListenerHandle & "] connection opened. Total = " & intNumberOfConnections.ToString)
        End If
    End Sub

    Private Sub MyListeners_ConnectionDropped(ByVal sListenerHandle As String, ByVal intNumberOfConnections As Integer) Handles MyListeners.ConnectionDropped
        If ListenerEXMain.MyListenerProfiles.LogLevel > 1 Then
            Trace("Listener [" & sListenerHandle & "] connection closed. Total = " & intNumberOfConnections.ToString)
        End If
    End Sub

    Private Sub MyListeners_FileAccessError(ByVal sListenerHandle As String, ByVal strErrorMessage As String) Handles MyListeners.FileAccessError
        Trace("Listener [" & sListenerHandle & "] File Access Error: " & strErrorMessage)
    End Sub

    Private Sub MyListeners_HL7MessageReceived(ByVal sListenerHandle As String, ByVal strMessageID As String, ByVal sAckType As String) Handles MyListeners.HL7MessageReceived
        Trace("Listener [" & sListenerHandle & "] Received Message, MessageID= " & strMessageID & " ACK TYPE= " & sAckType)
    End Sub

    Private Sub MyListeners_ListenerError(ByVal sListenerHandle As String, ByVal strErrorMessage As String) Handles MyListeners.ListenerError
        Trace("Listener [" & sListenerHandle & "] Listener Error:  " & strErrorMessage)
    End Sub

    Private Sub MyListeners_ListenerHeartbeat(ByVal sListenerHandle As String, ByVal nOpenConnections As Integer) Handles MyListeners.ListenerHeartbeat
        ' Heartbeats are only shown when the menu choice enables them.
        If SHOWTHEHEARTBEAT Then Trace("Listener [" & sListenerHandle & "] heartbeat. " & nOpenConnections.ToString & " open connections.")
    End Sub

    Private Sub MyListeners_ListenerStarted(ByVal sListenerHandle As String, ByVal nPortNumber As Integer) Handles MyListeners.ListenerStarted
        Trace("Listener [" & sListenerHandle & "] Started successfully. Bound to port number: " & nPortNumber.ToString)
    End Sub

    Private Sub MyListeners_ListenerStartError(ByVal sListenerHandle As String, ByVal strErrorMessage As String) Handles MyListeners.ListenerStartError
        Trace("Listener [" & sListenerHandle & "] START ERROR: " & strErrorMessage)
    End Sub

    Private Sub MyListeners_ListenerStoppedAbNormally(ByVal sListenerHandle As String, ByVal nPortNumber As Integer, ByVal strReasonForStopping As String) Handles MyListeners.ListenerStoppedAbNormally
        Dim nReason As String = strReasonForStopping
        ' Len returns 0 for both Nothing and an empty string, so either one becomes "Unknown
        ' Reason".
        If Len(nReason) = 0 Then nReason = "Unknown Reason"
        Trace("Listener [" & sListenerHandle & "] stopped ABNORMALLY on port number " & nPortNumber.ToString & ". Reason=" & nReason)
    End Sub

    Private Sub MyListeners_ListenerStoppedNormally(ByVal sListenerHandle As String, ByVal nPortNumber As Integer) Handles MyListeners.ListenerStoppedNormally
        Trace("Listener [" & sListenerHandle & "] stopped normally on port number " & nPortNumber.ToString & ".")
    End Sub

    Private Sub MyListeners_SystemError(ByVal sListenerHandle As String, ByVal sErrorMessage As String) Handles MyListeners.SystemError
        Trace("Listener [" & sListenerHandle & "] encountered a system error: " & sErrorMessage)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. The static bIsInEvent guard stops a second tick from re-entering the
    ''' loop while DoEvents inside Trace is pumping messages. Grid cells are addressed by the grid's
    ''' own column names, and each row's short name is the key used to query the listener set.
    ''' </summary>
    Private Sub MyStatusTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyStatusTimer.Tick
        ' UPDATE THE STATUS OF EACH LISTENER ITEM IN THE GRID.

        Static bIsInEvent As Boolean = False
        If bIsInEvent Then Exit Sub
        If IAMCLOSING Then Exit Sub
        Try
            bIsInEvent = True
            With DG1
                For R As Integer = 0 To .RowCount - 1
                    Dim sShortName As String = .Rows(R).Cells("colShortName").Value.ToString
                    .Rows(R).Cells("colReceived").Value = MyListeners.GetMessagesCount(sShortName)
                    .Rows(R).Cells("colACKSSent").Value = MyListeners.GetAcksCount(sShortName)
                    .Rows(R).Cells("colDisplayStatus").Value = MyListeners.GetDisplayStatus(sShortName)
                    ' Rechecked inside the loop so a close that starts mid-refresh stops further
                    ' listener queries.
                    If IAMCLOSING Then
                        bIsInEvent = False
                        Exit Sub
                    End If
                Next
            End With
            bIsInEvent = False

        Catch exError As Exception
            Trace("STATUS UPDATE ERROR: " & exError.Message)
            ' The error path clears the guard through ExitRoutine. The success path clears it
            ' above and leaves by Exit Sub.
            GoTo ExitRoutine
        End Try
        Exit Sub
ExitRoutine:
        bIsInEvent = False
    End Sub

    Private Sub frmRunLocally_TabIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.TabIndexChanged

    End Sub

    Private Sub frmRunLocally_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Set first so that cross-thread log calls and maintenance handlers stand down before
            ' the listeners are stopped.
            IAMCLOSING = True
            MyStatusTimer.Enabled = False
            MyDemoTimer.Enabled = False
            MyFileMaintenanceTimer.Enabled = False
            With MyListeners
                If .Running Then
                    .StopAllListeners()
                    ' The short sleep and DoEvents give events raised during the stop a chance to
                    ' be processed before the form closes. The close itself is never cancelled.
                    Thread.Sleep(5)
                    Application.DoEvents()
                End If
            End With
        Catch ExError As Exception

        End Try
    End Sub

    Private Sub ShowHeartbeatToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShowHeartbeatToolStripMenuItem.Click
        Try
            With ShowHeartbeatToolStripMenuItem
                ' Logs only when the state actually changes. The two menu items act as a radio
                ' pair.
                If Not .Checked Then Trace("Listener Heartbeat Display Enabled.")
                HideHeartbeatToolStripMenuItem.Checked = False
                .Checked = True
                SHOWTHEHEARTBEAT = True
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub HideHeartbeatToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles HideHeartbeatToolStripMenuItem.Click
        Try
            With ShowHeartbeatToolStripMenuItem
                If .Checked Then Trace("Listener Heartbeat Display Disabled.")
                .Checked = False
                HideHeartbeatToolStripMenuItem.Checked = True
                SHOWTHEHEARTBEAT = False
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' When listeners are running, answering No aborts the close. Answering Yes sets IAMCLOSING
    ''' before stopping, so events raised during the stop are not logged. Errors are ignored and the
    ''' form closes anyway.
    ''' </summary>
    Private Sub CloseMe()
        Try
            With MyListeners
                If .Running Then
                    If (MessageBox.Show("Stop all listeners and return to the main window?", "Exit Runtime Window", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes) Then Exit Sub
                    MouseON()
                    IAMCLOSING = True
                    .StopAllListeners()
                    Windows.Forms.Application.DoEvents()
                    MouseOFF()
                End If    ' Running
            End With    ' LISTENERS
        Catch ex As Exception
        End Try
        Me.Close()
    End Sub

    Private Sub ToolStripButton4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ToolStripButton4.Click
        CloseMe()
    End Sub

    Private Sub CloseWindowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloseWindowToolStripMenuItem.Click
        CloseMe()
    End Sub

    ''' <summary>
    ''' A System.Timers.Timer handler, so it runs off the UI thread. The due time is moved forward
    ''' before the pass so that ticks arriving during a long pass skip it. It is set again
    ''' afterwards so the hour counts from the end of the pass: a pass from 10:00 to 10:03 makes
    ''' 11:03 the next due time.
    ''' </summary>
    Private Sub MyFileMaintenanceTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles MyFileMaintenanceTimer.Elapsed
        Try
            If Date.Compare(Date.Now, DateOfNextFileMaintenance) < 0 Then Exit Sub
            ' Each time this is hit, advance the date by one hour
            DateOfNextFileMaintenance = Date.Now.AddHours(1D)
            MyFileMaintenance.StartMaintenance()
            DateOfNextFileMaintenance = Date.Now.AddHours(1D)
        Catch
            ' If for some reason this failed, wait five minutes before restarting
            DateOfNextFileMaintenance = Date.Now.AddMinutes(5D)
        End Try
    End Sub

    ''' <summary>
    ''' Every maintenance handler receives CancelMaintenance ByRef. Setting it while IAMCLOSING is
    ''' true asks the maintenance object to abandon the pass.
    ''' </summary>
    Private Sub MyFileMaintenance_FileMaintenanceError(ByVal sFolderPath As String, ByVal sMessage As String, ByRef CancelMaintenance As Boolean) Handles MyFileMaintenance.FileMaintenanceError
        Trace("File Maintenance Error In Path [" & sFolderPath & "] - " & sMessage)
        If IAMCLOSING Then CancelMaintenance = True
    End Sub

    Private Sub MyFileMaintenance_MaintenanceStarted(ByVal sFolder As String, ByRef CancelMaintenance As Boolean) Handles MyFileMaintenance.MaintenanceStarted
        Trace("File Maintenance Started in Folder: " & sFolder)
        If IAMCLOSING Then CancelMaintenance = True
    End Sub

    ''' <summary>
    ''' Progress, purge and ignore notifications log nothing. They only check for a close.
    ''' </summary>
    Private Sub MyFileMaintenance_Working(ByVal sFolder As String, ByVal strMessage As String, ByRef CancelMaintenance As Boolean) Handles MyFileMaintenance.Working
        If IAMCLOSING Then CancelMaintenance = True
    End Sub

    Private Sub MyFileMaintenance_PurgingFile(ByVal strFileName As String, ByRef CancelMaintenance As Boolean) Handles MyFileMaintenance.PurgingFile
        If IAMCLOSING Then CancelMaintenance = True
    End Sub

    Private Sub MyFileMaintenance_IgnoringFile(ByVal strFileName As String, ByRef CancelMaintenance As Boolean) Handles MyFileMaintenance.IgnoringFile
        If IAMCLOSING Then CancelMaintenance = True
    End Sub

    Private Sub MyFileMaintenance_MaintenanceCompleted(ByVal sFolder As String, ByVal NumberOfFilesPurged As Integer, ByRef CancelMaintenance As Boolean) Handles MyFileMaintenance.MaintenanceCompleted
        Trace("File Maintenance Completed [" & NumberOfFilesPurged.ToString & "] files purged from Folder: " & sFolder)
        If IAMCLOSING Then CancelMaintenance = True
    End Sub

    Private Sub StartListenersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StartListenersToolStripMenuItem.Click
        StartALLListeners()
    End Sub

    Private Sub StopListenersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StopListenersToolStripMenuItem.Click
        MouseON()
        StopAllListeners()
        MouseOFF()
    End Sub

    Private Sub ToolStripButton3_Click(sender As Object, e As EventArgs) Handles ToolStripButton3.Click
        Try
            MouseON()
            ' The cursor is restored on both the success and the failure path.
            MyHL7Controller.Utilities.OpenAnyFileOrURL("https://docs.example/Documentation/APIs/SqlListener/running_locally.html", "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    Private Sub MyListeners_ProxyError(strProfileID As String, strErrorMessage As String) Handles MyListeners.ProxyError
        Trace("Listener [" & strProfileID & "] PROXY-Error: " & strErrorMessage)
    End Sub

    Private Sub MyListeners_ProxyStarted(strProfileID As String, ProxyPortNumber As Integer, ProxySendToIP As String) Handles MyListeners.ProxyStarted
        ' The destination address is appended only when one was supplied.
        If Len(ProxySendToIP) > 0 Then
            Trace("Listener [" & strProfileID & "] PROXY-Started for destination Port#" & ProxyPortNumber.ToString & " @ " & ProxySendToIP)
        Else
            Trace("Listener [" & strProfileID & "] PROXY-Started for destination Port#" & ProxyPortNumber.ToString)
        End If
    End Sub

    Private Sub MyListeners_ProxyStopped(strProfileID As String) Handles MyListeners.ProxyStopped
        Trace("Listener [" & strProfileID & "] PROXY-STOPPED")
    End Sub

    Private Sub MyListeners_ProxyMessageDelivered(strProfileID As String, oMessage As HL7Message) Handles MyListeners.ProxyMessageDelivered
        ' Guards the MSH field access, so a Nothing message or a failed read drops the log line
        ' without raising an error.
        Try
            Dim strMsg As String = "Listener [" & strProfileID & "] PROXY-Message Delivered, Control ID [" & oMessage.MSH_MessageControlID & "]"
            Trace(strMsg)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Per-listener maintenance is reported by the listener set itself, separately from the form's
    ''' own log-folder maintenance.
    ''' </summary>
    Private Sub MyListeners_FileMaintenanceCompleted(strProfileID As String, sFolder As String, NumberOfFilesPurged As Integer) Handles MyListeners.FileMaintenanceCompleted
        Trace("Listener [" & strProfileID & "] Completed File Maintenance - " & NumberOfFilesPurged.ToString & " files were purged")
    End Sub

    Private Sub MyListeners_FileMaintenanceStarted(strProfileID As String, sFolder As String) Handles MyListeners.FileMaintenanceStarted
        Trace("Listener [" & strProfileID & "] Started File Maintenance in folder: " & sFolder)
    End Sub

    Private Sub MyListeners_FileMaintenancePurgingFile(strProfileID As String, strFileName As String) Handles MyListeners.FileMaintenancePurgingFile
        Trace("Listener [" & strProfileID & "] File Maintenance is Purging File: " & strFileName)
    End Sub

    ''' <summary>
    ''' Runs off the UI thread. Before the deadline it does nothing. After it, it disables itself,
    ''' stops every listener and disables the Start button, so only closing and reopening the window
    ''' starts another period.
    ''' </summary>
    Private Sub MyDemoTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyDemoTimer.Elapsed
        Try
            If IAMCLOSING Then
                MyDemoTimer.Enabled = False
                Exit Sub
            End If
            If Date.Now < DEMOShutDownTime Then Exit Sub
            With MyListeners
                MyDemoTimer.Enabled = False
                .StopAllListeners()
                Trace("Demo Time Limit Expired. Close this window and reopen it to get another 5 minutes")
                ToolStripButton1.Enabled = False
            End With
        Catch ex As Exception

        End Try
    End Sub


End Class
