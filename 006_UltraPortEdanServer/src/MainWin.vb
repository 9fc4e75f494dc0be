Imports UltraPortCalviRex472
Imports System.Text
Imports System.IO
Imports System.Xml
Imports UltraPortCalviRex472.UltraPortHL7Controller

Public Class MainWin
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set while the form is shutting down; once it is True, the label and rich-text helpers skip
    ''' their updates and ClientTimer_Tick returns at once.
    ''' </summary>
    Private IAMCLOSING As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so the handlers in the API Listener region receive its connection, data
    ''' and heartbeat events; it is created in MainWin_Load and stopped in MainWin_Closing if it is
    ''' online.
    ''' </summary>
    Private WithEvents MyAPIListener As SimpleIPListener = Nothing
    Private MyUtilities As New UltraPortHL7Controller.HL7Utilities
    ''' <summary>
    ''' Factory for the listener, the routers and the HL7 message objects used throughout the form.
    ''' </summary>
    Private MyController As New UltraPortHL7Controller(ACTIVATIONHANDLE)
    ''' <summary>
    ''' Created in MainWin_Load to read the error log name, and created again by every
    ''' StartTheInterface call, so each start picks up the settings currently stored by the
    ''' configuration program.
    ''' </summary>
    Private MyProfile As EdanProfile
    Private IsFormBeingDragged As Boolean = False
    Private MouseDownX As Integer
    Private MouseDownY As Integer
    ''' <summary>
    ''' Replaced with a real dragger by InitializeDrag once the form is shown; EnableDrag and
    ''' AlternateDragEnabled look up this form's entry in it.
    ''' </summary>
    Private myFormDragger As FormDragger = FormDragger.Empty
    ''' <summary>
    ''' Copied from the profile at load; AppTimer and the OFFLINE and STOPPED status handlers show
    ''' TSButtonError only while this file exists.
    ''' </summary>
    Private ClientErrorLogFileName As String = ""
    ''' <summary>
    ''' One-shot flag so the saved DOCK position is restored on the first activation only.
    ''' </summary>
    Private IsLoaded As Boolean = False

    ''' <summary>
    ''' Parsed from the command line in MainWin_Load; the auto-start values start the interface
    ''' there, and the hide values are applied in the Shown handler.
    ''' </summary>
    Private MyStartupOptions As ENStartupOptions = ENStartupOptions.SUONormal
    Private MyCommandLineArgs As String = ""
    ''' <summary>
    ''' Sits in the Data subfolder; it is deleted at each start and overwritten with the text of
    ''' every message that is forwarded successfully.
    ''' </summary>
    Private LastMessageSentFileName As String
    ''' <summary>
    ''' Cached reachability of the listener, written by every test and send; ClientTimer_Tick only
    ''' retests the connection while this is False.
    ''' </summary>
    Private SQLListenerIsOnline As Boolean = False
    Private MyHL7Watcher As EdanFileInfo = Nothing
    ''' <summary>
    ''' Refreshed by every ProcessStatusMessage call; MakeStatusString reports IDLE once it is more
    ''' than 15 seconds old.
    ''' </summary>
    Private LastStatusMessage As DateTime = Now
    ''' <summary>
    ''' Counts successful sends for the status strip and for the API status string; it is never
    ''' reset while the form is open.
    ''' </summary>
    Private TotalClientMessages As Integer = 0
    Private LastClientStateDate As DateTime = Now.AddDays(-1)
    Private LastClientStateString As String = "On Demand"
    ''' <summary>
    ''' Starts as DateTime.MinValue; StartTheInterface sets it one second in the past, so the first
    ''' ClientTimer tick launches the client immediately.
    ''' </summary>
    Private NextPollingDate As DateTime = Nothing
    Private ClientCommandLine As String = ""

#Region "WinAPI"


    ''' <summary>
    ''' Each delegate matches the signature of one helper below, so the helper can call itself again
    ''' on the UI thread through Invoke.
    ''' </summary>
    Delegate Sub ShowMyselfDelegate(ByVal ctrl As MainWin)
    Delegate Sub HideMyselfDelegate(ByVal ctrl As MainWin)
    Delegate Sub CloseMyselfDelegate(ByVal ctrl As MainWin)
    Delegate Sub ChangeLabelTextDelegate(ByVal ctrl As Label, ByVal text As String)
    Delegate Sub ChangeLabelForeColorDelegate(ByVal ctrl As Label, ByVal oColor As Color)
    Delegate Sub ChangeControlEnabledDelegate(ByVal ctrl As Control, ByVal blnEnabled As Boolean)
    Delegate Sub ChangeTSButtonVisibleDelegate(ByVal ctrl As ToolStripButton, ByVal blnVisible As Boolean)
    Delegate Sub ChangeTSButtonEnabledDelegate(ByVal ctrl As ToolStripButton, ByVal blnEnabled As Boolean)
    Delegate Sub ChangeControlTextDelegate(ByVal ctrl As RichTextBox, ByVal text As String)

    Delegate Sub ChangeSSLabelImageDelegate(ByVal ctrl As ToolStripStatusLabel, ByVal oImage As Image)
    Delegate Sub ChangeSSLabelColorDelegate(ByVal ctrl As ToolStripStatusLabel, ByVal oColor As Color)
    Delegate Sub ChangeSSLabelTextDelegate(ByVal ctrl As ToolStripStatusLabel, ByVal strText As String)

    ''' <summary>
    ''' Invoke is synchronous, so a caller on another thread waits until the UI thread has made the
    ''' form visible and restored it from a minimized state.
    ''' </summary>
    Private Sub ShowMyself(ByVal ctrl As MainWin)
        If Me.InvokeRequired Then
            Me.Invoke(New ShowMyselfDelegate(AddressOf ShowMyself), New Object() {ctrl})
        Else
            ctrl.Visible = True
            ctrl.WindowState = FormWindowState.Normal
        End If
    End Sub
    Private Sub HideMyself(ByVal ctrl As MainWin)
        If Me.InvokeRequired Then
            Me.Invoke(New HideMyselfDelegate(AddressOf HideMyself), New Object() {ctrl})
        Else
            ctrl.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' IAMCLOSING is raised before Close, so helper calls still queued on the UI thread stop
    ''' writing to controls that are being torn down.
    ''' </summary>
    Private Sub CloseMyself(ByVal ctrl As MainWin)
        If Me.InvokeRequired Then
            Me.Invoke(New CloseMyselfDelegate(AddressOf CloseMyself), New Object() {ctrl})
        Else
            IAMCLOSING = True
            ctrl.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each status-strip helper below follows the same pattern: off the UI thread it re-invokes
    ''' itself with the same arguments; on the UI thread it writes the property.
    ''' </summary>
    Private Sub ChangeSSLabelImage(ByVal ctrl As ToolStripStatusLabel, ByVal oImage As Image)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeSSLabelImageDelegate(AddressOf ChangeSSLabelImage), New Object() {ctrl, oImage})
        Else
            ctrl.Image = oImage
        End If
    End Sub
    Private Sub ChangeSSLabelColor(ByVal ctrl As ToolStripStatusLabel, ByVal oColor As Color)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeSSLabelColorDelegate(AddressOf ChangeSSLabelColor), New Object() {ctrl, oColor})
        Else
            ctrl.ForeColor = oColor
        End If
    End Sub
    Private Sub ChangeSSLabelText(ByVal ctrl As ToolStripStatusLabel, ByVal strText As String)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeSSLabelTextDelegate(AddressOf ChangeSSLabelText), New Object() {ctrl, strText})
        Else
            ctrl.Text = strText
        End If
    End Sub
    ''' <summary>
    ''' During shutdown the write is skipped, and any exception from the control is swallowed, so a
    ''' failed update never reaches the caller.
    ''' </summary>
    Private Sub ChangeLabelForeColor(ByVal ctrl As Label, ByVal oColor As Color)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeLabelForeColorDelegate(AddressOf ChangeLabelForeColor), New Object() {ctrl, oColor})
        Else
            If IAMCLOSING = False Then
                Try
                    ctrl.ForeColor = oColor
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    Private Sub ChangeLabelText(ByVal ctrl As Label, ByVal strMessage As String)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeLabelTextDelegate(AddressOf ChangeLabelText), New Object() {ctrl, strMessage})
        Else
            If IAMCLOSING = False Then
                Try
                    ctrl.Text = strMessage
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike the label helpers, this one does not check IAMCLOSING; it relies only on the empty
    ''' Catch.
    ''' </summary>
    Private Sub ChangeControlEnabled(ByVal ctrl As Control, ByVal blnEnabled As Boolean)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeControlEnabledDelegate(AddressOf ChangeControlEnabled), New Object() {ctrl, blnEnabled})
        Else
            Try
                ctrl.Enabled = blnEnabled
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub ChangeTSButtonVisible(ByVal ctrl As ToolStripButton, ByVal blnVisible As Boolean)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeTSButtonVisibleDelegate(AddressOf ChangeTSButtonVisible), New Object() {ctrl, blnVisible})
        Else
            Try
                ctrl.Visible = blnVisible
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub ChangeTSButtonEnabled(ByVal ctrl As ToolStripButton, ByVal blnEnabled As Boolean)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeTSButtonEnabledDelegate(AddressOf ChangeTSButtonEnabled), New Object() {ctrl, blnEnabled})
        Else
            Try
                ctrl.Enabled = blnEnabled
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Each message is prefixed with the current long time and inserted at position 0, so the
    ''' newest entry is at the top; for example "Started" becomes "10:15:02 Started" on a new first
    ''' line, depending on the culture's time format.
    ''' </summary>
    Private Sub ChangeControlText(ByVal ctrl As RichTextBox, ByVal strMessage As String)
        'write a value to the window in thread safe mode
        If Me.InvokeRequired Then
            Me.Invoke(New ChangeControlTextDelegate(AddressOf ChangeControlText), New Object() {ctrl, strMessage})
        Else
            If IAMCLOSING = False Then
                Try
                    Dim aNowString As String
                    Dim aNow As DateTime = DateTime.Now
                    aNowString = aNow.ToLongTimeString & " " & strMessage & Environment.NewLine
                    With ctrl
                        ' Once the box holds more than 150000 characters it is emptied completely
                        ' before the new line goes in, which keeps the log bounded.
                        If .TextLength > 150000 Then
                            .Text = ""
                        End If
                        .SelectionStart = 0
                        .SelectionLength = 0
                        .SelectedText = aNowString
                    End With
                    ' DoEvents lets the box repaint at once, but it also processes other pending
                    ' messages, including timer ticks.
                    Application.DoEvents()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Sends a line to the RTF1 log through the thread-marshalled text helper.
    ''' </summary>
    Private Sub TraceOut(ByVal strMessage As String)
        ChangeControlText(RTF1, strMessage)
    End Sub

    ''' <summary>
    ''' DoEvents here lets the wait cursor appear before the possibly slow call that follows;
    ''' MouseOFF restores the default cursor the same way.
    ''' </summary>
    Private Sub MouseON()
        Try
            Me.Cursor = Cursors.WaitCursor
            My.Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub MouseOFF()
        Try
            Me.Cursor = Cursors.Default
            My.Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Draws the title straight onto the form surface at (1,1) in white with a temporary Graphics
    ''' object. Text drawn this way does not persist, so MainWin_Paint calls this method on every
    ''' repaint. All four GDI objects are disposed at the end.
    ''' </summary>
    Public Sub DrawString()
        Dim formGraphics As System.Drawing.Graphics = Me.CreateGraphics()
        Dim drawText As String = "UltraPort EDAN Monitor HL7 Interface"
        Dim drawFont As New System.Drawing.Font("Segoe UI", 10)
        Dim drawBrush As New System.Drawing.SolidBrush(System.Drawing.Color.White)
        Dim x As Single = 1.0F
        Dim y As Single = 1.0F
        Dim drawFormat As New System.Drawing.StringFormat()
        formGraphics.DrawString(drawText, drawFont, drawBrush, x, y, drawFormat)
        drawFormat.Dispose()
        drawFont.Dispose()
        drawBrush.Dispose()
        formGraphics.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the Data path by plain concatenation, so InstallationFolder is expected to end with a
    ''' separator. After creating the folder, it waits briefly and checks again, so a creation that
    ''' silently failed is reported as False with a message box.
    ''' </summary>
    Private Function VerifyFolders() As Boolean
        Try
            Dim sFolder = MyUtilities.InstallationFolder & "Data\"
            If Directory.Exists(sFolder) = False Then
                Directory.CreateDirectory(sFolder)
                MyUtilities.BlockAndWaitFor(10)
                If Directory.Exists(sFolder) = False Then
                    ErrorBox("Error creating the 'Data' subfolder in the installation folder. This is a required folder and the current user must have rights to create, alter and delete it.", "VerifyFolders()")
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ErrorBox(ex.Message, "VerifyFolders()")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The load sequence runs in a fixed order: folders, command line, default dock, removing any
    ''' running client, profile, checks that the client and configuration executables exist, the API
    ''' listener, optional auto-start, then AppTimer. Any failure that closes the form exits before
    ''' the listener is created. Exceptions are swallowed silently.
    ''' </summary>
    Private Sub MainWin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try


            VerifyFolders()
            LastMessageSentFileName = MyUtilities.InstallationFolder & "Data\LastMessageSent.hl7"
            DrawString()

            ' Command() returns everything after the executable name, and it is matched whole and
            ' case-insensitively; "autohide" selects SUOAutoHide, while "AUTOSTART X" or an
            ' unknown word falls back to SUONormal.
            Dim strCommand As String = Command()

            MyCommandLineArgs = strCommand
            If strCommand.Length > 0 Then
                Select Case strCommand.ToUpper
                    Case "AUTOSTART"
                        MyStartupOptions = ENStartupOptions.SUOAutoStart
                    Case "AUTOHIDE"
                        MyStartupOptions = ENStartupOptions.SUOAutoHide
                    Case "AUTOHIDDEN"
                        MyStartupOptions = ENStartupOptions.SUOAutoStartAndHide
                    Case Else
                        MyStartupOptions = ENStartupOptions.SUONormal
                End Select
            Else
                MyStartupOptions = ENStartupOptions.SUONormal
            End If

            ' Index 0 is the non-topmost layout; the saved position is applied later in
            ' MainWin_Activated.
            TSComboDOCK.SelectedIndex = 0

            'We can't support the legacy client, so shut it down always.
            If KillTheClient() = False Then
                ErrorBox("The MindRay Client Application ( " & ClientApplicationName & ".exe ) is running. Kill it in the task manager and try again.", "Error")
                Me.Close()
                Exit Sub
            End If
            MyProfile = New EdanProfile()

            ClientErrorLogFileName = MyProfile.ClientErrorLogFileName

            ConfigApplicationFileName = MyUtilities.InstallationFolder & "UPEdanConfig.exe"
            ClientApplicationFileName = MyUtilities.InstallationFolder & ClientApplicationName & ".exe"

            If File.Exists(ClientApplicationFileName) = False Then
                ErrorBox("The UltraPort EDAN Client application (" & ClientApplicationName & ".exe) is not installed.", "Error")
                Me.Close()
                Exit Sub
            End If

            If File.Exists(ConfigApplicationFileName) = False Then
                ErrorBox("The MindRay Configuration application (UPMindRayConfig.exe) is not installed.", "Error")
                Me.Close()
                Exit Sub
            End If

            ' If the port cannot be opened, the listener's LastError is shown and the form closes,
            ' because remote control depends on this listener.
            MyAPIListener = MyController.NewSimpleIPListener(SERVERAPIPORTNUMBER, "mr2", "API")

            If MyAPIListener.Start() = False Then
                ErrorBox(MyAPIListener.LastError, "Error")
                CloseMyself(Me)
                Exit Sub
            End If

            ' Both auto-start options start the interface here; hiding the window is left to the
            ' Shown handler.
            Select Case MyStartupOptions
                Case ENStartupOptions.SUOAutoStart
                    StartTheInterface()

                Case ENStartupOptions.SUOAutoStartAndHide
                    StartTheInterface()
            End Select

            ' AppTimer runs even when the interface is not started, so the status strip keeps
            ' showing OFFLINE while ClientTimer is disabled.
            AppTimer.Enabled = True
            AppTimer.Start()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Activated fires each time the form regains focus, so IsLoaded limits the DOCK restore to the
    ''' first activation. Changing SelectedIndex raises TSComboDOCK_SelectedIndexChanged, which
    ''' moves the window.
    ''' </summary>
    Private Sub MainWin_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            If IsLoaded = False Then
                IsLoaded = True
                Dim n As Integer = GetDOCKSetting()
                If n <> TSComboDOCK.SelectedIndex Then
                    TSComboDOCK.SelectedIndex = n
                End If
                Application.DoEvents()
            End If
        Catch ex As Exception
            ErrorBox(ex.Message, "Form:Activated")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the form is first displayed; the form is hidden only after Load has finished and
    ''' the window has appeared, and drag support is attached here.
    ''' </summary>
    Private Sub Test() Handles Me.Shown
        InitializeDrag()
        Try
            Select Case MyStartupOptions
                Case ENStartupOptions.SUOAutoHide
                    Me.Hide()
                Case ENStartupOptions.SUOAutoStartAndHide
                    Me.Hide()
            End Select
        Catch ex As Exception

        End Try
    End Sub

    Private Sub InitializeDrag()
        myFormDragger = New FormDragger(Me, True, Cursors.SizeAll)
    End Sub

    Private Sub AlternateDragEnabled(ByVal form As MainWin)
        Dim info As FormDragger.FormDragInfo = _
            myFormDragger.FindFormDragInfo(form)
        info.Enabled = Not info.Enabled
    End Sub

    ''' <summary>
    ''' Called on every click of the form, so a click always turns dragging back on for this form.
    ''' </summary>
    Private Sub EnableDrag(ByVal form As MainWin)
        Dim info As FormDragger.FormDragInfo = _
            myFormDragger.FindFormDragInfo(form)
        info.Enabled = True
    End Sub

    ''' <summary>
    ''' Any failure while checking is reported as "not running".
    ''' </summary>
    Private Function ClientIsRunning() As Boolean
        Try

            Dim sClient As New clsApplicationIsRunning
            Return sClient.IsApplicationRunning(ClientApplicationName)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True at once if no instance is found. Otherwise it kills the process, pauses, and
    ''' checks again for up to 1.5 seconds, returning True as soon as the process is gone. A final
    ''' check after the deadline decides the result. An exception shows a message box and returns
    ''' False.
    ''' </summary>
    Private Function KillTheClient() As Boolean
        Try
            If ClientIsRunning() = False Then
                Return True
            End If
            Dim tillTime As DateTime = Now.AddSeconds(1.5)
            Do While Now < tillTime
                UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ClientApplicationName).Kill()
                MyUtilities.BlockAndWaitFor(25)
                If ClientIsRunning() = False Then
                    Return True
                End If
            Loop
            If ClientIsRunning() Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            ErrorBox(ex.Message, "Stop Client Application")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses a new router for each call with a 1000 ms connection timeout and tests the listener
    ''' port first. An unreachable listener marks SQLListenerIsOnline False, writes the error log
    ''' and sets the status strip to red without sending. Only a successful send increments
    ''' TotalClientMessages.
    ''' </summary>
    Private Function SendToSQLListener(ByVal oMsg As HL7Message) As Boolean
        Try

            Dim sRouter As HL7Router = MyController.NewHL7Router()
            With sRouter

                .ConnectionTimeoutMS = 1000
                If .TestConnection(MyProfile.ListenerPort) = False Then
                    SQLListenerIsOnline = False

                    Dim strMessage As String = "SQL HL7 Listener is offline [" & MyProfile.IPAddress & ":" & MyProfile.PortNumber.ToString & "]"
                    ProcessStatusMessage("ERROR|" & strMessage)
                    ErrorOut(strMessage)

                    Return False
                End If
                oMsg.SendToIPAddress = ""
                oMsg.SendToPortNumber = MyProfile.ListenerPort
                ' The listener connection is closed on both the success and the failure branch, so
                ' every call opens its own connection.
                If sRouter.SendHL7Message(oMsg) Then
                    TotalClientMessages += 1
                    .CloseListenerConnection()
                    SQLListenerIsOnline = True
                    Return True
                Else
                    .CloseListenerConnection()
                    Dim e As String = sRouter.LastError
                    SQLListenerIsOnline = False
                    ProcessStatusMessage(sRouter.LastException.ExceptionMessage)

                    Return False
                End If
            End With

        Catch ex As Exception
            SQLListenerIsOnline = False
            ErrorOut(ex.Message)
            ProcessStatusMessage("ERROR|" + ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Interactive callers use the default verbose mode and get a message box. ClientTimer_Tick
    ''' passes False, so a failure goes to the status strip and the error log instead of blocking on
    ''' a dialog. Both modes update SQLListenerIsOnline.
    ''' </summary>
    Private Function SQLListenerIsRunning(Optional ByVal blnVerbose As Boolean = True) As Boolean
        Try
            Dim sRouter As HL7Router = MyController.NewHL7Router()
            With sRouter
                .ConnectionTimeoutMS = 1000
                If .TestConnection(MyProfile.ListenerPort) = False Then
                    If blnVerbose Then
                        ErrorBox("Unable to verify that the SQL Schema Engine HL7 Listener is running on port #" & MyProfile.ListenerPort.ToString, "Error")
                    Else
                        Dim strMessage As String = "SQL HL7 Listener is offline [" & MyProfile.IPAddress & ":" & MyProfile.PortNumber.ToString & "]"
                        ProcessStatusMessage("ERROR|" & strMessage)
                        ErrorOut(strMessage)
                    End If
                    SQLListenerIsOnline = False
                    Return False
                Else
                    SQLListenerIsOnline = True
                    Return True
                End If
            End With
        Catch ex As Exception
            SQLListenerIsOnline = False
            ErrorOut(ex.Message)
            If blnVerbose Then
                ErrorBox(ex.Message, "Check SQL Listener")
            Else

                ProcessStatusMessage("ERROR|" & ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' File.WriteAllText replaces the whole file, so the log holds only the most recent error;
    ''' whether the file exists is what makes TSButtonError visible. If the profile or path is
    ''' unusable, the error is dropped.
    ''' </summary>
    Private Sub ErrorOut(ByVal sErrorMessage As String)
        Try
            Dim sFileName As String = MyProfile.ClientErrorLogFileName
            Dim sContent As String = "An error occurred in UltraPortEdanClient.exe at " & Now.ToLongDateString & " " & Now.ToLongTimeString & "...." & Environment.NewLine & Environment.NewLine & sErrorMessage
            File.WriteAllText(sFileName, sContent)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' When called from another thread, such as the START command handled in ProcessCommandMessage,
    ''' this method re-enters itself on the UI thread, so the timers and toolbar buttons are changed
    ''' only there.
    ''' </summary>
    Private Sub StartTheInterface()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf StartTheInterface))
            Exit Sub
        End If
        Try
            If KillTheClient() = False Then
                ErrorBox("The EDAN Client Application ( " & ClientApplicationName & ".exe ) is running. Kill it in the task manager and try again.", "Error")
                Me.Close()
                Exit Sub
            End If
            ' The profile is read again, then validated, then its API key is checked. Either
            ' failure opens the configuration program and returns with the timers and buttons
            ' unchanged.
            MyProfile = New EdanProfile()
            'Validate the profile
            If MyProfile.Validate() = False Then
                ErrorBox(MyProfile.LastError, "Error")
                MyUtilities.OpenAnyFileOrURL(ConfigApplicationFileName, "")
                Exit Sub
            End If

            If MyProfile.VerifyAPIKey() = False Then
                ErrorBox(MyProfile.LastError, "Error")
                MyUtilities.OpenAnyFileOrURL(ConfigApplicationFileName, "")
                Exit Sub
            End If


            ' Deleting the last-sent copy, the error log, the HL7 file and the XML data file means
            ' this session starts without leftovers; with the error log gone, the error button is
            ' hidden again.
            Dim sFileName As String = LastMessageSentFileName
            'Delete the last message sent
            If File.Exists(sFileName) Then
                File.Delete(sFileName)
            End If
            sFileName = MyProfile.ClientErrorLogFileName
            If File.Exists(sFileName) Then
                File.Delete(sFileName)
            End If
            sFileName = MyProfile.HL7FileName
            If File.Exists(sFileName) Then
                File.Delete(sFileName)
            End If
            sFileName = MyProfile.XMLDataFilename
            If File.Exists(sFileName) Then
                File.Delete(sFileName)
            End If

            'Make sure we can talk to the SQL Listener
            If SQLListenerIsRunning() = False Then
                Exit Sub
            End If

            ' The watcher is created only after the old HL7 file has been deleted above.
            MyHL7Watcher = New EdanFileInfo(MyProfile.HL7FileName)

            ChangeTSButtonEnabled(TSButtonStart, False)
            ChangeTSButtonEnabled(TSButtonStop, True)
            ChangeTSButtonVisible(TSButtonError, False)

            ProcessStatusMessage("STATUS|ONLINE")

            ' Setting the polling date one second in the past makes the next ClientTimer tick
            ' launch the client without waiting a full interval.
            NextPollingDate = Now.AddSeconds(-1)

            AppTimer.Enabled = True
            ClientTimer.Enabled = True
            AppTimer.Start()
            ClientTimer.Start()


        Catch ex As Exception
            ErrorBox(ex.Message, "Start Interface")
        End Try
    End Sub

    ''' <summary>
    ''' Stops AppTimer, shuts the API listener down only if it reports online, and stops the
    ''' interface if it is running, which is when TSButtonStop is enabled. Errors are ignored so
    ''' closing always proceeds.
    ''' </summary>
    Private Sub MainWin_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            AppTimer.Enabled = False
            If Not IsNothing(MyAPIListener) Then
                Dim blnIsRunning As Boolean = False
                If MyAPIListener.ListenerState = SimpleIPListener.IPListenerState.EDListenerIsOnline Then
                    blnIsRunning = True
                End If
                If blnIsRunning Then
                    MyAPIListener.StopListener("")
                End If
            End If

            If TSButtonStop.Enabled = True Then
                StopTheInterface()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Raises IAMCLOSING and halts both timers, so no tick and no helper touches the form while it
    ''' is disposed.
    ''' </summary>
    Private Sub MainWin_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        IAMCLOSING = True
        AppTimer.Stop()
        ClientTimer.Stop()
        AppTimer.Enabled = False
        ClientTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Reads the DOCK attribute from the root element of ServerSettings.dat, passing "0" as the
    ''' default. A missing or unreadable file, or a non-numeric value, gives 0; for example DOCK="5"
    ''' restores the lower-right position.
    ''' </summary>
    Private Function GetDOCKSetting() As Integer
        Try
            Dim _TargetFileName As String = MyUtilities.InstallationFolder & "ServerSettings.dat"

            If File.Exists(_TargetFileName) = False Then
                Return 0
            End If
            Dim sXML As New HTXML
            If sXML.OpenFromFile(_TargetFileName, True) = False Then
                Return 0
            End If
            Dim oRoot As XmlElement = sXML.GetRootElement()
            Return CInt(sXML.GetAttribute(oRoot, "DOCK", "0"))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds a new one-element document and overwrites ServerSettings.dat, keeping only DOCK; only
    ''' ButtonExit_Click calls this.
    ''' </summary>
    Private Sub SaveServerSettings()
        'Stick the current settings in a file and restore the next time

        Try
            Dim _TargetFileName As String = MyUtilities.InstallationFolder & "ServerSettings.dat"
            Dim sXML As New HTXML
            Dim sContent As String = "<MRAYSERVER></MRAYSERVER>"
            sXML.OpenFromString(sContent)

            Dim oRoot As XmlElement = sXML.GetRootElement()
            sXML.SetAttribute(oRoot, "DOCK", TSComboDOCK.SelectedIndex.ToString)

            sXML.Save(_TargetFileName, True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MainWin_Click(sender As Object, e As EventArgs) Handles Me.Click
        EnableDrag(Me)
    End Sub

    Private Sub TSButtonStart_Click(sender As Object, e As EventArgs) Handles TSButtonStart.Click
        StartTheInterface()
    End Sub

    ''' <summary>
    ''' Index 0 only clears TopMost and leaves the window where it is. Indexes 1 to 6 move the form
    ''' inside the primary working area and keep it on top. For example, with a 1920x1040 area and a
    ''' 400x120 form, index 5 gives (1520, 920) and index 3 gives (760, bounds.Y).
    ''' </summary>
    Private Sub TSComboDOCK_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TSComboDOCK.SelectedIndexChanged
        Try
            Dim bounds As System.Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
            Select Case TSComboDOCK.SelectedIndex
                Case 0
                    Me.TopMost = False
                Case 1
                    ' TL
                    Dim locn As New System.Drawing.Point(0, 0)
                    Me.Location = locn
                    Me.TopMost = True
                Case 2
                    'TR
                    Dim locn As New System.Drawing.Point(bounds.Width - Me.Width, bounds.Y)
                    Me.Location = locn
                    Me.TopMost = True
                Case 3
                    'TC
                    Dim locn As New System.Drawing.Point(CInt((bounds.Width / 2) - (Me.Width / 2)), bounds.Y)
                    Me.Location = locn
                    Me.TopMost = True
                Case 4
                    'within the working area, move the form to the lower left hand side and then set it to be always on top
                    Dim locn As New System.Drawing.Point(0, bounds.Height - Me.Height)
                    Me.Location = locn
                    Me.TopMost = True
                Case 5
                    'within the working area, move the form such that it will be in the lower right hand corner
                    Dim locn As New System.Drawing.Point(bounds.Width - Me.Width, bounds.Height - Me.Height)
                    Me.Location = locn
                    Me.TopMost = True
                Case 6
                    'within the working area, move the form such that it will be in the lower center corner
                    Dim locn As New System.Drawing.Point(CInt((bounds.Width / 2) - (Me.Width / 2)), bounds.Height - Me.Height)
                    Me.Location = locn
                    Me.TopMost = True
            End Select
        Catch ex As Exception

        End Try

    End Sub

    Private Sub TSButtonHelp_Click(sender As Object, e As EventArgs) Handles TSButtonHelp.Click
        'Open the HELP file
        Try
            Dim sFileName As String = MyUtilities.InstallationFolder & "UPEdanHelp.pdf"

            If File.Exists(sFileName) = False Then
                ErrorBox("UPEdanHelp.pdf is not installed.", "Error")
                Exit Sub
            End If
            MouseON()
            MyUtilities.OpenAnyFileOrURL(sFileName, "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    Private Function WaitForClientToStop(ByVal nSecs As Integer) As Boolean
        Try
            Dim sTime As DateTime = Now.AddSeconds(nSecs)
            Do While Now <= sTime
                If ClientIsRunning() = False Then

                    Return True
                End If
                MyUtilities.BlockAndWaitFor(50)
                Application.DoEvents()
            Loop
            If ClientIsRunning() Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ClientTimer is stopped first so the client is not relaunched while it is being killed. If it
    ''' survives, the method returns False and leaves the buttons as they were. On success the
    ''' status becomes OFFLINE.
    ''' </summary>
    Private Function StopTheInterface() As Boolean
        Try
            ClientTimer.Stop()
            ClientTimer.Enabled = False

            MouseON()
            KillTheClient()
            MouseOFF()
            If ClientIsRunning() Then
                Return False
            Else
                ChangeTSButtonEnabled(TSButtonStart, True)
                ChangeTSButtonEnabled(TSButtonStop, False)
                ProcessStatusMessage("OFFLINE")
                Return True
            End If
        Catch ex As Exception
            MouseOFF()
            ErrorBox(ex.Message, "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The buttons are switched even when StopTheInterface returned False.
    ''' </summary>
    Private Sub TSButtonStop_Click(sender As Object, e As EventArgs) Handles TSButtonStop.Click
        StopTheInterface()
        TSButtonStop.Enabled = False
        TSButtonStart.Enabled = True
    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs)

    End Sub


    ''' <summary>
    ''' Expects "COMMAND|VERB", and the verb is matched case-sensitively; "COMMAND|HIDE" hides the
    ''' window and replies "OK". A message with no second field throws, and the reply becomes
    ''' "ERROR: " plus the exception text. For CLOSE, the reply is set before the form starts
    ''' closing.
    ''' </summary>
    Private Sub ProcessCommandMessage(ByVal strCommand As String, ByRef strReply As String)
        Try
            Dim innerParts() As String = strCommand.Split("|"c)
            Select Case innerParts(1)
                Case "CLOSE"
                    strReply = "OK"
                    CloseMyself(Me)

                Case "SHOW"
                    strReply = "OK"
                    ShowMyself(Me)

                Case "HIDE"
                    HideMyself(Me)
                    strReply = "OK"

                Case "START"
                    strReply = "OK"
                    StartTheInterface()

                Case "STOP"
                    strReply = "OK"
                    StopTheInterface()

                Case Else
                    strReply = "ERROR: Invalid Command [" & innerParts(1) & " ]"

            End Select

        Catch ex As Exception
            strReply = "ERROR: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Handles the fixed keywords OFFLINE, STOPPED, ERRORSTOPPING, DROPPED and STARTING, plus the
    ''' prefixed forms "STATUS|…" and "ERROR|…". Every message, recognised or not, refreshes
    ''' LastStatusMessage first; that timestamp is what MakeStatusString uses for ACTIVE and IDLE.
    ''' </summary>
    Private Sub ProcessStatusMessage(ByVal strMessage As String)
        Try
            LastStatusMessage = Now
            If strMessage = "OFFLINE" Then
                LastStatusMessage = Now
                LastClientStateDate = Now
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "OFFLINE as of " & Now.ToLongTimeString & " - " & TotalClientMessages.ToString & " HL7 sent")
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)

                ChangeTSButtonEnabled(TSButtonStart, True)
                ChangeTSButtonEnabled(TSButtonStop, False)

                ChangeTSButtonVisible(TSButtonError, File.Exists(ClientErrorLogFileName))

            ElseIf strMessage = "STOPPED" Then
                LastClientStateDate = Now
                LastStatusMessage = Now
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "STOPPED as of " & Now.ToLongTimeString & " - " & TotalClientMessages.ToString & " HL7 sent")
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)

                ChangeTSButtonEnabled(TSButtonStart, True)
                ChangeTSButtonEnabled(TSButtonStop, False)

                ChangeTSButtonVisible(TSButtonError, File.Exists(ClientErrorLogFileName))


            ElseIf strMessage = "ERRORSTOPPING" Then
                LastStatusMessage = Now
                LastClientStateDate = Now

                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "ERROR stopping interface as of " & Now.ToLongTimeString)
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)

                ChangeTSButtonEnabled(TSButtonStart, True)
                ChangeTSButtonEnabled(TSButtonStop, False)

            ElseIf strMessage = "DROPPED" Then
                LastClientStateDate = Now
                LastClientStateString = "OFFLINE"
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)

                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "No Status Messages since " & LastStatusMessage.ToLongTimeString)
            ElseIf strMessage = "STARTING" Then
                LastClientStateDate = Now
                LastStatusMessage = Now
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Black)
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_REDBULLET)
                ChangeSSLabelText(TSLabelStatusMsg, "Starting at " & Now.ToLongTimeString & " - " & TotalClientMessages.ToString & " HL7 sent")

            ElseIf strMessage.IndexOf("STATUS|") = 0 Then
                LastStatusMessage = Now
                Dim Parts() As String = strMessage.Split("|"c)
                If Parts(1) = "ONLINE" Then

                    LastClientStateDate = Now
                    ChangeSSLabelColor(TSLabelStatusMsg, Color.Black)
                    ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_BLUEBULLET)
                    ChangeSSLabelText(TSLabelStatusMsg, "Working as of " & Now.ToLongTimeString & " - " & TotalClientMessages.ToString & " HL7 sent")


                End If
            ElseIf strMessage.IndexOf("ERROR|") = 0 Then
                Dim Parts() As String = strMessage.Split("|"c)
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, Parts(1))

            End If

        Catch ex As Exception

            ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
            ChangeSSLabelText(TSLabelStatusMsg, ex.Message)
            ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
        End Try
    End Sub

    ''' <summary>
    ''' Every tick syncs the error button with the log file, and while ClientTimer is disabled it
    ''' reasserts OFFLINE, which also re-enables Start and disables Stop.
    ''' </summary>
    Private Sub AppTimer_Tick(sender As Object, e As EventArgs) Handles AppTimer.Tick
        Try
            ChangeTSButtonVisible(TSButtonError, File.Exists(ClientErrorLogFileName))
            If ClientTimer.Enabled = False Then

                ProcessStatusMessage("OFFLINE")
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub TSButtonConfig_Click(sender As Object, e As EventArgs) Handles TSButtonConfig.Click
        'Run the executable. let it do its own thing.
        Try
            If File.Exists(ConfigApplicationFileName) = False Then
                ErrorBox("Configuration program not installed.", "Error")
                Exit Sub
            End If
            MouseON()
            MyUtilities.OpenAnyFileOrURL(ConfigApplicationFileName, "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try


    End Sub

    Private Sub TSButtonError_Click(sender As Object, e As EventArgs) Handles TSButtonError.Click
        Try
            If File.Exists(ClientErrorLogFileName) = False Then
                ErrorBox("Client Error Log File not found!", "Error")
                Exit Sub
            End If
            MouseON()
            MyUtilities.OpenAnyFileOrURL(ClientErrorLogFileName, "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try

    End Sub

    Private Sub MainWin_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        DrawString()
    End Sub

    Private Sub ButtonExit_Click(sender As Object, e As EventArgs) Handles ButtonExit.Click
        SaveServerSettings()
        CloseMyself(Me)
    End Sub

    Private Sub ButtonMiniMe_Click(sender As Object, e As EventArgs) Handles ButtonMiniMe.Click
        Try
            Me.WindowState = FormWindowState.Minimized
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The Static InProcess flag makes a nested tick return at once while one is still working. A
    ''' nested tick can occur, for example, through the DoEvents calls in the helpers. Every exit
    ''' path resets the flag.
    ''' </summary>
    Private Sub ClientTimer_Tick(sender As Object, e As EventArgs) Handles ClientTimer.Tick
        Static InProcess As Boolean = False
        If InProcess Then Exit Sub
        InProcess = True

        Dim ClientIsOnline As Boolean = False
        Dim sCommandString As String = ""


        Try

            If IAMCLOSING Then
                ClientTimer.Enabled = False
                InProcess = False
                Exit Sub
            End If

            ClientCommandLine = ClientApplicationFileName

            'STEP 1: make sure the SQL Listener is running and reachable
            If SQLListenerIsOnline = False Then
                If SQLListenerIsRunning(False) = False Then
                    Dim tillTime As DateTime = Now.AddSeconds(3)
                    Do While Now < tillTime
                        MyUtilities.BlockAndWaitFor(10)
                        If IAMCLOSING Then
                            InProcess = False
                            Exit Sub
                        End If
                    Loop
                End If
                If SQLListenerIsOnline = False Then
                    InProcess = False
                    Exit Sub
                End If
            End If

            ' The client is launched once the polling date has passed. The next launch is
            ' scheduled PollingInterval seconds later, or at the first tick after that; with an
            ' interval of 30, launches at t, then about t+30.
            If Now >= NextPollingDate Then
                MyUtilities.OpenAnyFileOrURL(ClientCommandLine, "")
                NextPollingDate = Now.AddSeconds(MyProfile.PollingInterval)
            End If

            ' Forwarding happens in the same tick as the launch check, but only when the watcher
            ' reports the HL7 file as changed.
            If MyHL7Watcher.IsDirty Then
                SendTheHL7Message()
            End If

            InProcess = False
            Exit Sub

        Catch ex As Exception
            ' After an exception the next client launch is pushed 5 seconds out, rather than
            ' waiting the full polling interval.
            InProcess = False
            NextPollingDate = Now.AddSeconds(5)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the whole HL7 file. An empty file counts as success and nothing is sent. The text is
    ''' parsed, filtered in place by EvaluateHL7Message, and forwarded. Only a successful send
    ''' refreshes the watcher and saves a copy as the last message sent. A failed send leaves the
    ''' watcher untouched, so whatever IsDirty reported is still in place on the next tick.
    ''' </summary>
    Private Function SendTheHL7Message() As Boolean
        Try

            Dim HL7String As String = File.ReadAllText(MyProfile.HL7FileName)
            If HL7String.Length = 0 Then Return True

            Dim sMsg As HL7Message = MyController.NewHL7Message()
            If sMsg.LoadHL7MessageString(HL7String) = False Then
                ErrorOut(sMsg.LastError)
                ProcessStatusMessage("ERROR|" & sMsg.LastException.ExceptionMessage)
                Return False
            End If
            If EvaluateHL7Message(sMsg) = False Then Return False

            If SendToSQLListener(sMsg) Then
                ProcessStatusMessage("STATUS|ONLINE")
                MyHL7Watcher.Refresh(MyHL7Watcher.FileName)
                File.WriteAllText(LastMessageSentFileName, sMsg.Value)
                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            SQLListenerIsOnline = False
            Dim strMssg As String = "Error in SendHL7Message() - " & ex.Message
            ErrorOut(strMssg)
            ProcessStatusMessage("ERROR|" + strMssg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the message segment by segment; segments are 1-based. Non-OBX segments are copied
    ''' unchanged. An OBX is kept only when OBX-2 is "NM" and OBX-5 is a non-negative number, and,
    ''' with scrubbing on, only when OBX-3 names a profile measurement. Kept OBX segments get
    ''' sequential set IDs in OBX-1 and the profile's DisplayValue in OBX-3. Dropped ones leave no
    ''' gap in the numbering.
    ''' </summary>
    Private Function EvaluateHL7Message(ByVal oMsg As HL7Message) As Boolean
        Try
            Dim OurHL7 As New StringBuilder("")
            Dim counterG As Integer = 0
            Dim lineNo As Integer = 0
            Dim measurementCount As Integer = 0
            Dim reqdMeasurements As New SortedList(Of String, String)
            With oMsg
                For counterG = 1 To .SegmentCount("")
                    Dim seg As HL7Segment = .GetSegment(counterG)
                    Select Case seg.SegmentName
                        Case "OBX"
                            'Value check: if it isn't a number, ignore it
                            Dim OxType As String = seg.Field(2).ComponentValue(1, 1).ToUpper
                            Dim OBXPart As String = seg.Field(3).ComponentValue(1, 1).ToUpper
                            Dim OBXVal As String = seg.Field(5).ComponentValue(1, 1)
                            If OxType = "NM" AndAlso IsAValidNumber(OBXVal) Then
                                Dim reportThisOBX As Boolean = True
                                If MyProfile.ScrubHL7Measurements Then
                                    'Make sure we want to report it in the HL7 file.
                                    If MyProfile.MeasurementExists(OBXPart) = False Then
                                        reportThisOBX = False
                                    End If

                                End If
                                If reportThisOBX Then
                                    If MyProfile.MeasurementIsRequired(OBXPart) = True Then
                                        ' Required codes are collected once each, keyed in upper
                                        ' case, so a measurement repeated in several OBX segments
                                        ' is counted once toward the required total.
                                        If reqdMeasurements.IndexOfKey(OBXPart.ToUpper) < 0 Then
                                            reqdMeasurements.Add(OBXPart.ToUpper, OBXPart)
                                        End If
                                    End If
                                    Dim msr As InterfaceMeasurement = MyProfile.GetMeasurement(OBXPart)
                                    measurementCount += 1
                                    lineNo += 1
                                    seg.Field(1).Value = lineNo.ToString
                                    seg.Field(3).ComponentValue(1, 1) = msr.DisplayValue
                                    OurHL7.Append(seg.Value & oMsg.SegmentDelimiter)
                                End If
                            End If
                        Case Else
                            OurHL7.Append(seg.Value & oMsg.SegmentDelimiter)
                    End Select
                Next
            End With
            ' If every OBX was dropped, the message is rejected here before the
            ' required-measurement check.
            If measurementCount = 0 Then
                ProcessStatusMessage("ERROR|HL7 Ignored - No Measurements")
                Return False
            End If
            ' Passes only when the number of distinct required codes found equals the profile's
            ' required count; for example, with two required and only one seen, the message is
            ' rejected.
            If reqdMeasurements.Count <> MyProfile.RequiredMeasurements.Count Then
                ProcessStatusMessage("ERROR|HL7 Ignored - No Required Measurements")
                Return False
            End If
            ' The filtered text is loaded back into the caller's message object, so
            ' SendTheHL7Message forwards the rebuilt version and not the original file contents.
            If oMsg.LoadHL7MessageString(OurHL7.ToString) = False Then
                ProcessStatusMessage("ERROR|HL7 Error " & oMsg.LastException.ExceptionNumber.ToString)
                Return False
            End If
        Catch ex As Exception
            Dim strMsg As String = "Error in EvaluateHL7Message() - " & ex.Message
            ErrorOut(strMsg)
            ProcessStatusMessage("ERROR|" + ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Trims the value and rejects an empty string. CDbl converts using the current culture and
    ''' throws on text that is not a number, which returns False. Negatives are rejected: " 98.6 "
    ''' gives True, while "-1" and "abc" give False.
    ''' </summary>
    Private Function IsAValidNumber(ByVal sValue As String) As Boolean
        Try
            Dim OBXVal As String = sValue.Trim
            If OBXVal.Length = 0 Then Return False
            If CDbl(OBXVal) >= 0 Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A stopped interface returns "STATUS|STOPPED|OFFLINE|count|time". A running one returns
    ''' "STATUS|RUNNING|ACTIVE|count|time", or IDLE when no status message has arrived for more than
    ''' 15 seconds. The stopped form has one more field than the running one.
    ''' </summary>
    Private Function MakeStatusString() As String
        Try
            Dim strStatus As String = "STATUS|"
            If ClientTimer.Enabled Then
                strStatus &= "RUNNING|"
            Else
                strStatus &= "STOPPED|OFFLINE|" & TotalClientMessages.ToString & "|" & Now.ToString(UNIVERSALDATEFORMAT)
                Return strStatus
            End If

            If (Now - LastStatusMessage).TotalSeconds > 15 Then
                strStatus &= "IDLE|" & TotalClientMessages.ToString & "|" & Now.ToString(UNIVERSALDATEFORMAT)
            Else
                strStatus &= "ACTIVE|" & TotalClientMessages.ToString & "|" & Now.ToString(UNIVERSALDATEFORMAT)
            End If
            Return strStatus
        Catch ex As Exception
            Return "STATUS|ERROR|" & ex.Message
        End Try
    End Function

#Region "API Listener"

    ''' <summary>
    ''' Every new API connection first receives the current status string, before it sends anything.
    ''' </summary>
    Private Sub MyAPIListener_ConnectionAccepted(ListenerGUID As String, intNumberofConnections As Integer, strSocketID As String, ByRef strInitialResponse As String) Handles MyAPIListener.ConnectionAccepted
        strInitialResponse = MakeStatusString()
    End Sub

    ''' <summary>
    ''' Empty data is ignored. Data starting with "COMMAND" at position 0 goes to
    ''' ProcessCommandMessage, which fills the reply. Everything else is treated as a status message
    ''' and leaves the reply unchanged.
    ''' </summary>
    Private Sub MyAPIListener_DataArrival(ByVal ListenerGUID As String, ByVal SocketData As String, ByRef strReply As String) Handles MyAPIListener.DataArrival

        If SocketData.Length > 0 Then
            If SocketData.IndexOf("COMMAND") = 0 Then
                ProcessCommandMessage(SocketData, strReply)
            Else
                ProcessStatusMessage(SocketData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always answers the listener heartbeat with blnCodeBlue set to False.
    ''' </summary>
    Private Sub MyAPIListener_ListenerHeartbeat(ListenerGUID As String, strSource As String, ByRef blnCodeBlue As Boolean) Handles MyAPIListener.ListenerHeartbeat
        blnCodeBlue = False
    End Sub

#End Region

End Class
