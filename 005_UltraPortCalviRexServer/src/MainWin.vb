' Supervises an external HL7 client program from a small desktop window: it launches the client,
' follows its progress through status text the client sends in, and stops or kills it on request.
' On load it clears any leftover client process, checks that the client and configuration
' executables exist, and opens two IP listeners: one takes status and COMMAND messages, and the
' other hands a status summary to each new connection. Status text flows through
' ProcessStatusMessage into LastStatusMessage, LastClientStateDate, LastClientStateString and
' TotalClientMessages, which AppTimer_Tick and MakeStatusString read back. The status path changes
' the UI only through the Change* helpers, which move the work onto the form's thread first.
Imports UltraPortCalviRex472

Public Class MainWin
    ''' <summary>
    ''' Set by CloseMyself just before the form closes; the label and rich-text setters check it, so
    ''' late updates are dropped instead of touching controls that are being torn down.
    ''' </summary>
    Private IAMCLOSING As Boolean = False
    Private MyUtilities As New UltraPortHL7Controller.HL7Utilities
    Private MyController As New UltraPortHL7Controller(ACTIVATIONHANDLE)
    Private MyProfile As CalviRexProfile

    Private WithEvents MyNewListener As SimpleIPListener = Nothing
    Private WithEvents MyAPIListener As SimpleIPListener = Nothing

    Private IsFormBeingDragged As Boolean = False
    Private MouseDownX As Integer
    Private MouseDownY As Integer
    Private MyDragger As FormDragger = FormDragger.Empty
    Private ClientErrorLogFileName As String = ""
    Private IsLoaded As Boolean = False

    Private MyStartupOptions As ENStartupOptions = ENStartupOptions.SUONormal
    Private MyCommandLineArgs As String = ""
    ''' <summary>
    ''' Time of the last status-bearing message. AppTimer_Tick and MakeStatusString treat more than
    ''' 15 seconds since this time as silence from the client.
    ''' </summary>
    Private LastStatusMessage As DateTime = Now
    ''' <summary>
    ''' HL7 message count reported by the client, taken from the fifth field of STATUS text; OFFLINE
    ''' and STARTING reset it to zero.
    ''' </summary>
    Private TotalClientMessages As Integer = 0
    ''' <summary>
    ''' Starts one day in the past so that, until a real state arrives, MakeStatusString finds it
    ''' outside its ten-hour window and judges activity from LastStatusMessage instead.
    ''' </summary>
    Private LastClientStateDate As DateTime = Now.AddDays(-1)
    Private LastClientStateString As String = "OFFLINE"

    Public Delegate Sub ShowMyselfDelegate(ctrl As MainWin)
    Public Delegate Sub HideMyselfDelegate(ctrl As MainWin)
    Public Delegate Sub CloseMyselfDelegate(ctrl As MainWin)

    Public Delegate Sub ChangeLabelTextDelegate(ctrl As Label, text As String)
    Public Delegate Sub ChangeControlTextDelegate(ctrl As RichTextBox, text As String)
    Public Delegate Sub ChangeLabelForeColorDelegate(ctrl As Label, oColor As Color)
    Public Delegate Sub ChangeSSLabelColorDelegate(ctrl As ToolStripStatusLabel, oColor As Color)
    Public Delegate Sub ChangeSSLabelTextDelegate(ctrl As ToolStripStatusLabel, strText As String)
    Public Delegate Sub ChangeSSLabelImageDelegate(ctrl As ToolStripStatusLabel, oImage As Image)
    Public Delegate Sub ChangeControlEnabledDelegate(ctrl As Control, blnEnabled As Boolean)
    Public Delegate Sub ChangeTSButtonVisibleDelegate(ctrl As ToolStripButton, blnVisible As Boolean)
    Public Delegate Sub ChangeTSButtonEnabledDelegate(ctrl As ToolStripButton, blnEnabled As Boolean)

    ''' <summary>
    ''' Each of these helpers follows one pattern: called off the UI thread, it wraps itself in its
    ''' matching delegate and re-enters through Invoke, which blocks the caller until the UI thread
    ''' has applied the change; on the UI thread it applies the change directly.
    ''' </summary>
    Private Sub ShowMyself(ctrl As MainWin)
        If Me.InvokeRequired Then
            Dim d As New ShowMyselfDelegate(AddressOf ShowMyself)
            Me.Invoke(d, New Object() {ctrl})
        Else
            ' Restores the normal window state as well as making the form visible, so a SHOW
            ' command brings back a window hidden by HideMyself or minimized by ButtonMiniMe.
            ctrl.Visible = True
            ctrl.WindowState = FormWindowState.Normal
        End If
    End Sub
    Private Sub HideMyself(ctrl As MainWin)
        If Me.InvokeRequired Then
            Dim d As New HideMyselfDelegate(AddressOf HideMyself)
            Me.Invoke(d, New Object() {ctrl})
        Else
            ctrl.Visible = False
        End If
    End Sub
    Private Sub CloseMyself(ctrl As MainWin)
        If Me.InvokeRequired Then
            Dim d As New CloseMyselfDelegate(AddressOf CloseMyself)
            Me.Invoke(d, New Object() {ctrl})
        Else
            ' Raised before Close so that handlers running during shutdown, including the label
            ' and log setters, already see the form as closing.
            IAMCLOSING = True
            ctrl.Close()
        End If
    End Sub
    Private Sub ChangeSSLabelImage(ctrl As ToolStripStatusLabel, oImage As Image)
        If Me.InvokeRequired Then
            Dim d As New ChangeSSLabelImageDelegate(AddressOf ChangeSSLabelImage)
            Me.Invoke(d, New Object() {ctrl, oImage})
        Else
            ctrl.Image = oImage
        End If
    End Sub
    Private Sub ChangeSSLabelColor(ctrl As ToolStripStatusLabel, oColor As Color)
        If Me.InvokeRequired Then
            Dim d As New ChangeSSLabelColorDelegate(AddressOf ChangeSSLabelColor)
            Me.Invoke(d, New Object() {ctrl, oColor})
        Else
            ctrl.ForeColor = oColor
        End If
    End Sub
    Private Sub ChangeSSLabelText(ctrl As ToolStripStatusLabel, strText As String)
        If Me.InvokeRequired Then
            Dim d As New ChangeSSLabelTextDelegate(AddressOf ChangeSSLabelText)
            Me.Invoke(d, New Object() {ctrl, strText})
        Else
            ctrl.Text = strText
        End If
    End Sub
    Private Sub ChangeLabelForeColor(ctrl As Label, oColor As Color)
        If Me.InvokeRequired Then
            Dim d As New ChangeLabelForeColorDelegate(AddressOf ChangeLabelForeColor)
            Me.Invoke(d, New Object() {ctrl, oColor})
        Else
            If Not IAMCLOSING Then
                Try
                    ctrl.ForeColor = oColor
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    Private Sub ChangeLabelText(ctrl As Label, strMessage As String)
        If Me.InvokeRequired Then
            Dim d As New ChangeLabelTextDelegate(AddressOf ChangeLabelText)
            Me.Invoke(d, New Object() {ctrl, strMessage})
        Else
            If Not IAMCLOSING Then
                Try
                    ctrl.Text = strMessage
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    Private Sub ChangeControlEnabled(ctrl As Control, blnEnabled As Boolean)
        If Me.InvokeRequired Then
            Dim d As New ChangeControlEnabledDelegate(AddressOf ChangeControlEnabled)
            Me.Invoke(d, New Object() {ctrl, blnEnabled})
        Else
            Try
                ctrl.Enabled = blnEnabled
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub ChangeTSButtonVisible(ctrl As ToolStripButton, blnVisible As Boolean)
        If Me.InvokeRequired Then
            Dim d As New ChangeTSButtonVisibleDelegate(AddressOf ChangeTSButtonVisible)
            Me.Invoke(d, New Object() {ctrl, blnVisible})
        Else
            Try
                ctrl.Visible = blnVisible
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub ChangeTSButtonEnabled(ctrl As ToolStripButton, blnEnabled As Boolean)
        If Me.InvokeRequired Then
            Dim d As New ChangeTSButtonEnabledDelegate(AddressOf ChangeTSButtonEnabled)
            Me.Invoke(d, New Object() {ctrl, blnEnabled})
        Else
            Try
                ctrl.Enabled = blnEnabled
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Inserts a time-stamped line at the top of the rich-text log, so the newest entry is always
    ''' first; for example, with an en-US culture at 2:05:07 PM, "Connected" becomes "2:05:07 PM
    ''' Connected" plus a newline.
    ''' </summary>
    Private Sub ChangeControlText(ctrl As RichTextBox, strMessage As String)
        If Me.InvokeRequired Then
            Dim d As New ChangeControlTextDelegate(AddressOf ChangeControlText)
            Me.Invoke(d, New Object() {ctrl, strMessage})
        Else
            If Not IAMCLOSING Then
                Try
                    Dim strTemp As String
                    Dim dNow As DateTime = DateTime.Now
                    strTemp = dNow.ToLongTimeString + " " + strMessage + Environment.NewLine
                    With ctrl
                        ' Once the log passes 150,000 characters it is wiped entirely, not
                        ' trimmed, which bounds the log for a window left running; the new line
                        ' then becomes the only text.
                        If .TextLength > 150000 Then
                            .Text = "" 'Reset the Message
                        End If

                        ' A zero-length selection at position 0 makes the SelectedText assignment
                        ' an insertion at the start instead of a replacement of existing text.
                        .SelectionStart = 0
                        .SelectionLength = 0
                        .SelectedText = strTemp
                    End With
                    ' Pumps messages so the control repaints at once even when the caller is busy
                    ' on the UI thread.
                    Application.DoEvents()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends trace text to the RTF1 log through the thread-marshalling setter, so it may be called
    ''' from any thread.
    ''' </summary>
    Private Sub TraceOut(strMessage As String)
        ChangeControlText(RTF1, strMessage)
    End Sub
    ''' <summary>
    ''' The wait cursor brackets calls that launch external files; DoEvents makes the cursor change
    ''' visible before the launch call blocks.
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
    ''' Paints a fixed caption in white at (1, 1) directly onto the form's surface. That drawing is
    ''' not retained, so MainWin_Paint calls this again on every repaint. Each drawing object
    ''' created here is disposed before returning.
    ''' </summary>
    Public Sub DrawString()
        Dim formGraphics As System.Drawing.Graphics
        formGraphics = Me.CreateGraphics()
        Dim drawText As String = "UltraPort MindRay Monitor HL7 Interface"
        Dim drawFont As New System.Drawing.Font("Segoe UI", 10)
        Dim drawBrush As New System.Drawing.SolidBrush(System.Drawing.Color.White)
        Dim x As Single = 1.0
        Dim y As Single = 1.0
        Dim drawFormat As New System.Drawing.StringFormat
        formGraphics.DrawString(drawText, drawFont, drawBrush, x, y, drawFormat)
        drawFormat.Dispose()
        drawFont.Dispose()
        drawBrush.Dispose()
        formGraphics.Dispose()
    End Sub

    Private Sub MainWin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            DrawString()
            ' Command() returns the whole argument string, so a mode is chosen only when that
            ' string matches AUTOSTART, AUTOHIDE or AUTOHIDDEN in any letter case; "autostart x"
            ' or any other text falls to SUONormal.
            Dim strThis As String = Command()
            MyCommandLineArgs = strThis
            If strThis.Length > 0 Then
                Select Case strThis.ToUpper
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
            ' Selecting index 0 runs TSComboDOCK_SelectedIndexChanged and leaves the form not
            ' topmost; MainWin_Activated applies the saved dock position later.
            TSComboDOCK.SelectedIndex = 0
            ' A client left over from an earlier run is killed before anything else; if it cannot
            ' be removed, the window closes without opening the listeners.
            If Not KillTheClient() Then
                ErrorBox("The MindRay Client Application ( " + ClientApplicationName + ".exe ) is running. Kill it in the task manager and try again.", "Error")
                Me.Close()
                Exit Sub
            End If
            ' These paths all hang off the installation folder and are reused later by
            ' StartTheInterface, the toolbar buttons and AppTimer_Tick.
            ClientErrorLogFileName = MyUtilities.InstallationFolder + "ClientErrorLog.txt"
            ConfigApplicationFileName = MyUtilities.InstallationFolder + "UPMindRayConfig.exe"
            ClientApplicationFileName = MyUtilities.InstallationFolder + ClientApplicationName + ".exe"
            If Not IO.File.Exists(ClientApplicationFileName) Then
                ErrorBox("The MindRay Client application (" + ClientApplicationName + ".exe) is not installed.", "Error")
                Me.Close()
                Exit Sub
            End If
            If Not IO.File.Exists(ConfigApplicationFileName) Then
                ErrorBox("The MindRay Configuration application (UPMindRayConfig.exe) is not installed.", "Error")
                Me.Close()
                Exit Sub
            End If

            ' This listener receives both client status text and COMMAND requests (see
            ' MyNewListener_DataArrival); if it fails to start, for instance because its port is
            ' taken, the listener's error is shown and the window closes.
            MyNewListener = MyController.NewSimpleIPListener(SERVERSTATUSPORTNUMBER, "mr1", "mindray")
            If Not MyNewListener.Start Then
                ErrorBox(MyNewListener.LastError, "Error")
                CloseMyself(Me)
                Exit Sub
            End If
            ' The API listener greets each connection with MakeStatusString's summary; it too must
            ' start, or the window closes.
            MyAPIListener = MyController.NewSimpleIPListener(SERVERAPIPORTNUMBER, "mr2", "API")
            If Not MyAPIListener.Start Then
                ErrorBox(MyAPIListener.LastError, "Error")
                CloseMyself(Me)
                Exit Sub
            End If

            ' Both auto-start modes launch the client here, while Load runs; hiding for AUTOHIDE
            ' and AUTOHIDDEN waits for the Shown event handled in Test.
            Select Case MyStartupOptions
                Case ENStartupOptions.SUOAutoStart
                    StartTheInterface()
                Case ENStartupOptions.SUOAutoStartAndHide
                    StartTheInterface()
            End Select
        Catch ex As Exception

        End Try

    End Sub

    Private Sub MainWin_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        Try

            ' Activated fires on every focus change, so IsLoaded limits this block to the first
            ' activation. Assigning SelectedIndex moves the form through
            ' TSComboDOCK_SelectedIndexChanged; a stored index the combo does not hold makes the
            ' assignment throw, and the Catch below reports it.
            If Not IsLoaded Then
                IsLoaded = True
                Dim nDock As Integer = GetDOCKSetting()
                If nDock <> TSComboDOCK.SelectedIndex Then
                    TSComboDOCK.SelectedIndex = nDock
                End If

                Application.DoEvents()
            End If
        Catch ex As Exception
            ErrorBox(ex.Message, "Form:Activated")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on Shown, after the form is first displayed: this is where the drag helper is attached
    ''' and where the window is hidden for the two hidden start modes.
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
        MyDragger = New FormDragger(Me, True, Cursors.SizeAll)
    End Sub

    ''' <summary>
    ''' Flips the enabled flag on the drag record that MyDragger keeps for the given form;
    ''' EnableDrag below forces the flag on instead, and MainWin_Click calls it.
    ''' </summary>
    Private Sub AlternateDragEnabled(frm As MainWin)

        Dim dragInfo As FormDragger.FormDragInfo = MyDragger.FindFormDragInfo(frm)
        dragInfo.Enabled = Not dragInfo.Enabled

    End Sub
    Private Sub EnableDrag(frm As MainWin)
        Dim dragInfo As FormDragger.FormDragInfo = MyDragger.FindFormDragInfo(frm)
        dragInfo.Enabled = True
    End Sub


    ''' <summary>
    ''' Any exception from the process check is read as the client not running.
    ''' </summary>
    Private Function ClientIsRunning() As Boolean
        Try
            Dim oAppChecker As New clsApplicationIsRunning()
            Return oAppChecker.IsApplicationRunning(ClientApplicationName)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True as soon as no client process is found. Otherwise it kills and rechecks in a
    ''' loop for up to 1.5 seconds, pausing briefly between attempts, and returns False if the
    ''' process survives. An exception shows an error box and also returns False.
    ''' </summary>
    Private Function KillTheClient() As Boolean
        Try
            If ClientIsRunning() = False Then Return True
            Dim TimeOut As DateTime = Now.AddSeconds(1.5)
            Do While Now < TimeOut
                UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ClientApplicationName).Kill()
                MyUtilities.BlockAndWaitFor(25)
                If ClientIsRunning() = False Then Return True
            Loop
            If ClientIsRunning() Then Return False
            Return True
        Catch ex As Exception
            ErrorBox(ex.Message, "Stop Client Application")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires MyProfile to be set, which StartTheInterface does just before calling it. The
    ''' one-second connection timeout keeps a start from hanging when nothing answers on
    ''' ListenerPort; on failure the user sees the port number and the start is abandoned.
    ''' </summary>
    Private Function SQLListenerIsRunning() As Boolean
        Try
            'Check to see if the SQL Listener is running
            Dim MyRouter As HL7Router = MyController.NewHL7Router()
            MyRouter.ConnectionTimeoutMS = 1000
            If MyRouter.TestConnection(MyProfile.ListenerPort) = False Then
                ErrorBox("Unable to verify that the SQL Schema Engine HL7 Listener is running on port #" & MyProfile.ListenerPort.ToString, "Error")
                Return False
            End If
            Return True
        Catch ex As Exception
            ErrorBox(ex.Message, "Check SQL Listener")
            Return False
        End Try
    End Function

    Private Sub StartTheInterface()
        ' Can be reached from the listener's COMMAND path, and it touches toolbar buttons
        ' directly, so it first re-runs itself on the UI thread through MethodInvoker.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf StartTheInterface))
            Exit Sub
        End If
        Try
            If Not KillTheClient() Then
                ErrorBox("The MindRay Client Application ( " + ClientApplicationName + ".exe ) is running. Kill it in the task manager and try again.", "Error")
                Me.Close()
                Exit Sub
            End If

            ' Deleting the raw output and the error log before each start means TSButtonError,
            ' shown only while ClientErrorLog.txt exists, reflects errors from this run alone.
            Dim strFilename As String = MyUtilities.InstallationFolder + "Rawoutput.txt"
            If IO.File.Exists(strFilename) Then IO.File.Delete(strFilename)
            strFilename = MyUtilities.InstallationFolder + "ClientErrorLog.txt"
            If IO.File.Exists(strFilename) Then IO.File.Delete(strFilename)

            ' A new profile object is built and validated on every start. On validation failure
            ' the configuration application is opened for the user, and the toolbar and timer stay
            ' as they were.
            MyProfile = New CalviRexProfile
            If Not MyProfile.Validate Then
                ErrorBox(MyProfile.LastError, "Configuration Error")
                MyUtilities.OpenAnyFileOrURL(ConfigApplicationFileName, "")
                Exit Sub
            End If
            If SQLListenerIsRunning() = False Then Exit Sub
            ' The buttons are switched only after every precondition has passed, so a failed start
            ' leaves the toolbar unchanged.
            TSButtonStart.Enabled = False
            TSButtonStop.Enabled = True
            TSButtonError.Visible = False
            ' The client is launched with CLIENTCOMMANDLINE, the same text StopTheInterface
            ' appends to "STOP"; AppTimer then begins watching for status silence.
            MyUtilities.OpenAnyFileOrURL(ClientApplicationFileName, CLIENTCOMMANDLINE)
            AppTimer.Enabled = True
        Catch ex As Exception
            ErrorBox(ex.Message, "Start Interface")
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped first so that no tick reports OFFLINE or DROPPED during shutdown. A
    ''' running interface, judged by an enabled Stop button, is stopped before the listeners are
    ''' closed. Each listener is stopped only while it is in the listening state. Exceptions are
    ''' swallowed.
    ''' </summary>
    Private Sub MainWin_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            AppTimer.Enabled = False
            If TSButtonStop.Enabled Then
                StopTheInterface()
            End If
            If Not IsNothing(MyNewListener) Then
                Dim blnNeedStop As Boolean = False
                If MyNewListener.ListenerState = SimpleIPListener.IPListenerState.ISListen Then
                    blnNeedStop = True
                End If
                If blnNeedStop Then
                    MyNewListener.StopListener("")
                End If
            End If

            If Not IsNothing(MyAPIListener) Then
                Dim blnNeedStop As Boolean = False
                If MyAPIListener.ListenerState = SimpleIPListener.IPListenerState.ISListen Then
                    blnNeedStop = True
                End If
                If blnNeedStop Then
                    MyAPIListener.StopListener("")
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub MainWin_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub MainWin_BindingContextChanged(sender As Object, e As EventArgs) Handles Me.BindingContextChanged

    End Sub


    Private Sub MyNewListener_ListenerError(ListenerGUID As String, strSource As String, strMessage As String) Handles MyNewListener.ListenerError
        Try
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MyNewListener_ListenerStopped(ListenerGUID As String, strErrorMessage As String, enStatusWhenStopped As SimpleIPListener.IPListenerState) Handles MyNewListener.ListenerStopped
        ' An empty message shows nothing; any other text is shown as the reason the status
        ' listener stopped.
        If strErrorMessage.Length > 0 Then
            ErrorBox("Listener Stopped: " + strErrorMessage, "Error")
        End If
    End Sub

    Private Sub MyNewListener_ListenerHeartbeat(ListenerGUID As String, strSource As String, ByRef blnCodeBlue As Boolean) Handles MyNewListener.ListenerHeartbeat
        ' Always answers the heartbeat with blnCodeBlue set to False.
        blnCodeBlue = False
    End Sub

    ''' <summary>
    ''' Reads the DOCK attribute from ServerSettings.dat in the installation folder. A missing file,
    ''' a file that fails to open, a missing attribute (default "0"), a non-numeric value or any
    ''' other exception all yield 0, the undocked choice.
    ''' </summary>
    Private Function GetDOCKSetting() As Integer
        Try
            Dim strFilename As String = MyUtilities.InstallationFolder + "ServerSettings.dat"
            If IO.File.Exists(strFilename) = False Then Return 0
            Dim oXML As New HTXML
            If oXML.OpenFromFile(strFilename, True) = False Then Return 0
            Dim xTheRoot As Xml.XmlElement = oXML.GetRootElement
            Return CInt(oXML.GetAttribute(xTheRoot, "DOCK", "0"))
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Rewrites ServerSettings.dat from scratch with a single MRAYSERVER root whose DOCK attribute
    ''' holds the combo index. ButtonExit_Click is the only caller in this class, so closing the
    ''' window any other way does not save the position. Errors are ignored.
    ''' </summary>
    Private Sub SaveServerSettings()
        Try
            Dim strFilename As String = MyUtilities.InstallationFolder + "ServerSettings.dat"
            Dim oXML As New HTXML
            Dim strXML As String = "<MRAYSERVER></MRAYSERVER>"
            oXML.OpenFromString(strXML)
            Dim xTheRoot As Xml.XmlElement = oXML.GetRootElement
            oXML.SetAttribute(xTheRoot, "DOCK", TSComboDOCK.SelectedIndex.ToString)
            oXML.Save(strFilename, True)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MainWin_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown

    End Sub

    Private Sub MainWin_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp

    End Sub

    Private Sub MainWin_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove

    End Sub


    Private Sub ToolStripLabel1_MouseDown(sender As Object, e As MouseEventArgs)

    End Sub

    Private Sub ToolStripLabel1_MouseUp(sender As Object, e As MouseEventArgs)

    End Sub

    Private Sub ToolStripLabel1_MouseMove(sender As Object, e As MouseEventArgs)

    End Sub

    Private Sub ToolStripLabel1_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub MainWin_Click(sender As Object, e As EventArgs) Handles Me.Click
        EnableDrag(Me)
    End Sub

    Private Sub TSButtonStart_Click(sender As Object, e As EventArgs) Handles TSButtonStart.Click
        StartTheInterface()
    End Sub

    Private Sub TSComboDOCK_Click(sender As Object, e As EventArgs) Handles TSComboDOCK.Click

    End Sub

    ''' <summary>
    ''' Each index from 1 to 6 pins the form at an edge or corner of the primary screen's working
    ''' area and makes it topmost; 0 only clears TopMost. Example with a 1920×1040 working area at Y
    ''' 0 and a 400×100 form: index 2 gives (1520, 0), 3 gives (760, 0), 5 gives (1520, 940) and 6
    ''' gives (760, 940). Index 1 uses the screen origin (0, 0).
    ''' </summary>
    Private Sub TSComboDOCK_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TSComboDOCK.SelectedIndexChanged
        Try
            Dim s As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
            Select Case TSComboDOCK.SelectedIndex
                Case 0
                    Me.TopMost = False
                Case 1
                    Dim loc As New Point(0, 0)
                    Me.Location = loc
                    Me.TopMost = True
                Case 2
                    Dim loc As New Point((s.Width - Me.Width), s.Y)
                    Me.Location = loc
                    Me.TopMost = True
                Case 3
                    Dim loc As New Point(CInt((s.Width / 2) - (Me.Width / 2)), s.Y)
                    Me.Location = loc
                    Me.TopMost = True
                Case 4
                    Dim loc As New Point(0, s.Height - Me.Height)
                    Me.Location = loc
                    Me.TopMost = True
                Case 5
                    Dim loc As New Point(s.Width - Me.Width, s.Height - Me.Height)
                    Me.Location = loc
                    Me.TopMost = True
                Case 6
                    Dim loc As New Point(CInt((s.Width / 2) - (Me.Width / 2)), s.Height - Me.Height)
                    Me.Location = loc
                    Me.TopMost = True
            End Select
        Catch ex As Exception

        End Try

    End Sub

    Private Sub TSButtonHelp_Click(sender As Object, e As EventArgs) Handles TSButtonHelp.Click
        Try
            ' Opens the help PDF through OpenAnyFileOrURL. If the file is missing, an error is
            ' shown and the cursor is left unchanged.
            Dim strFilename As String = MyUtilities.InstallationFolder + "UPMindrayHelp.pdf"
            If Not IO.File.Exists(strFilename) Then
                ErrorBox("UPMindrayHelp.pdf is not installed.", "Error")
                Exit Sub
            End If
            MouseON()
            MyUtilities.OpenAnyFileOrURL(strFilename, "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    ''' <summary>
    ''' Polls the process list at short intervals until the client is gone or nSecs have elapsed;
    ''' DoEvents keeps the window responsive while this runs on the UI thread. A final check after
    ''' the deadline decides the result, and an exception counts as failure.
    ''' </summary>
    Private Function WaitForClientToStop(nSecs As Integer) As Boolean
        Try
            Dim dtEndTime As DateTime = Now.AddSeconds(nSecs)
            Do While Now <= dtEndTime
                If ClientIsRunning() = False Then Return True
                MyUtilities.BlockAndWaitFor(50)
                Application.DoEvents()
            Loop
            If ClientIsRunning() Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends "STOP" followed by CLIENTCOMMANDLINE to CLIENTSTATUSPORTNUMBER and waits two seconds;
    ''' if the send fails or the client lingers, the client is killed. Returns True when no client
    ''' remains. If no client is running, it returns at once without touching the status bar, and
    ''' only the kill path ends by posting OFFLINE.
    ''' </summary>
    Private Function StopTheInterface() As Boolean
        Try
            If ClientIsRunning() = False Then Return True
            MouseON()
            Dim MySocket As SimpleSender = MyController.NewSimpleSender(CLIENTSTATUSPORTNUMBER)
            If MySocket.SendData("STOP" + CLIENTCOMMANDLINE) Then
                If WaitForClientToStop(2) Then
                    MouseOFF()
                    Return True
                End If
                KillTheClient()
            Else
                KillTheClient()
            End If
            MouseOFF()
            If ClientIsRunning() Then Return False
            ProcessStatusMessage("OFFLINE")
            Return True
        Catch ex As Exception
            MouseOFF()
            ErrorBox(ex.Message, "Error")
            Return False
        End Try
    End Function

    Private Sub TSButtonStop_Click(sender As Object, e As EventArgs) Handles TSButtonStop.Click
        ' The toolbar is reset and the timer halted whatever the stop attempt returned. The final
        ' status comes from the process check below: ERRORSTOPPING if the client survived, STOPPED
        ' otherwise.
        StopTheInterface()
        TSButtonStop.Enabled = False
        TSButtonStart.Enabled = True
        AppTimer.Enabled = False
        If ClientIsRunning() Then
            ProcessStatusMessage("ERRORSTOPPING")
        Else
            ProcessStatusMessage("STOPPED")
        End If
    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Expects "COMMAND|&lt;verb&gt;", where field 1 selects the action; for example,
    ''' "COMMAND|HIDE" hides the window and replies OK. Text with no second field throws on
    ''' strArray(1) and gets "ERROR: " plus the exception text, and an unknown verb gets the Invalid
    ''' Command reply. For CLOSE, START and STOP the reply is set before acting, and STOP's result
    ''' is not checked.
    ''' </summary>
    Private Sub ProcessCommandMessage(strCommand As String, ByRef strReply As String)
        Try
            Dim strArray As String() = strCommand.Split("|"c)
            Select Case strArray(1)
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
                    strReply = "ERROR: Invalid Command [" + strArray(1) + " ]"
            End Select
        Catch ex As Exception
            strReply = "ERROR: " + ex.Message
        End Try
    End Sub


    Private Sub MyNewListener_DataArrival(ListenerGUID As String, SocketData As String, ByRef strReply As String) Handles MyNewListener.DataArrival
        ' strReply is ByRef, so the listener gets back whatever ProcessCommandMessage sets; status
        ' text leaves it untouched. Only text that begins with "COMMAND" is treated as a command,
        ' everything else as status, and empty data is ignored.
        If SocketData.Length > 0 Then
            If SocketData.IndexOf("COMMAND") = 0 Then
                ProcessCommandMessage(SocketData, strReply)
            Else
                ProcessStatusMessage(SocketData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps each status word to field updates and to a status-bar image, text and colour;
    ''' unrecognised text changes nothing. DROPPED leaves LastStatusMessage unchanged, so its text
    ''' shows when the client was last heard from.
    ''' </summary>
    Private Sub ProcessStatusMessage(strMessage As String)
        Try
            If strMessage = "OFFLINE" Then
                LastStatusMessage = Now
                TotalClientMessages = 0
                LastClientStateDate = Now
                LastClientStateString = "OFFLINE"

                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "OFFLINE as of " + Now.ToLongTimeString() + " - " + TotalClientMessages.ToString + " HL7 sent")
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
                ChangeTSButtonEnabled(TSButtonStart, True)
                ChangeTSButtonEnabled(TSButtonStop, False)
                ' The error button stays visible only while the client's error log file exists.
                ChangeTSButtonVisible(TSButtonError, IO.File.Exists(ClientErrorLogFileName))

            ElseIf strMessage = "STOPPED" Then
                LastClientStateDate = Now
                LastClientStateString = "STOPPED"
                LastStatusMessage = Now
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "STOPPED as of " + Now.ToLongTimeString() + " - " + TotalClientMessages.ToString + " HL7 sent")
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
                ChangeTSButtonEnabled(TSButtonStart, True)
                ChangeTSButtonEnabled(TSButtonStop, False)
                ChangeTSButtonVisible(TSButtonError, IO.File.Exists(ClientErrorLogFileName))

            ElseIf strMessage = "ERRORSTOPPING" Then
                LastStatusMessage = Now
                LastClientStateDate = Now
                ' ERRORSTOPPING is recorded as OFFLINE, so MakeStatusString reports OFFLINE while
                ' a surviving client still runs.
                LastClientStateString = "OFFLINE"
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "ERROR stopping interface as of " + Now.ToLongTimeString)
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
                ChangeTSButtonEnabled(TSButtonStart, True)
                ChangeTSButtonEnabled(TSButtonStop, False)

            ElseIf strMessage = "DROPPED" Then
                LastClientStateDate = Now
                LastClientStateString = "OFFLINE"
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                ChangeSSLabelText(TSLabelStatusMsg, "No Status Messages since " + LastStatusMessage.ToLongTimeString)

            ElseIf strMessage = "STARTING" Then
                LastClientStateDate = Now
                LastClientStateString = "STARTING"
                TotalClientMessages = 0
                LastStatusMessage = Now
                ChangeSSLabelColor(TSLabelStatusMsg, Color.Black)
                ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_REDBULLET)
                ChangeSSLabelText(TSLabelStatusMsg, "Starting at " + Now.ToLongTimeString + " - " + TotalClientMessages.ToString + " HL7 sent")

            ElseIf strMessage.IndexOf("STATUS|") = 0 Then
                LastStatusMessage = Now
                Dim strArray As String() = strMessage.Split("|"c)
                TotalClientMessages = CInt(strArray(4))
                ' An ONLINE message whose state is neither IDLE nor RUNNING only updates the count
                ' and the last-heard time.
                If strArray(1) <> "ONLINE" Then
                    LastClientStateDate = Now
                    LastClientStateString = "OFFLINE"
                    ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
                    ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
                    ChangeSSLabelText(TSLabelStatusMsg, "Offline as of " + Now.ToLongTimeString + " - " + TotalClientMessages.ToString + " HL7 sent")
                ElseIf strArray(2) = "IDLE" Then
                    LastClientStateDate = Now
                    LastClientStateString = "IDLE"
                    ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)
                    ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_REDBULLET)
                    ChangeSSLabelText(TSLabelStatusMsg, "IDLE as of " + Now.ToLongTimeString + " - " + TotalClientMessages.ToString + " HL7 sent")
                ElseIf strArray(2) = "RUNNING" Then
                    LastClientStateDate = Now
                    ' Recorded as ACTIVE, the word MakeStatusString hands out, while the status
                    ' bar shows RUNNING.
                    LastClientStateString = "ACTIVE"
                    ChangeSSLabelColor(TSLabelStatusMsg, Color.Blue)
                    ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_LISTENER)
                    ChangeSSLabelText(TSLabelStatusMsg, "RUNNING as of " + Now.ToLongTimeString + " - " + TotalClientMessages.ToString + " HL7 sent")
                End If

            End If


        Catch ex As Exception
            ChangeSSLabelImage(TSLabelStatusImage, My.Resources.IMAGELIST_WARNING)
            ChangeSSLabelText(TSLabelStatusMsg, ex.Message)
            ChangeSSLabelColor(TSLabelStatusMsg, Color.Red)

        End Try
    End Sub

    ''' <summary>
    ''' StartTheInterface enables this timer, and the Stop button and form closing disable it. More
    ''' than 15 seconds of silence is reported as OFFLINE if the process is gone, otherwise as
    ''' DROPPED. OFFLINE resets LastStatusMessage, so it repeats at most every 15 seconds; DROPPED
    ''' does not, so it repeats on every tick until status arrives.
    ''' </summary>
    Private Sub AppTimer_Tick(sender As Object, e As EventArgs) Handles AppTimer.Tick
        Try
            ChangeTSButtonVisible(TSButtonError, IO.File.Exists(ClientErrorLogFileName))

            Dim nSecs As Double = (Now - LastStatusMessage).TotalSeconds
            If nSecs > 15 Then
                If ClientIsRunning() = False Then
                    ProcessStatusMessage("OFFLINE")
                Else
                    ProcessStatusMessage("DROPPED")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TSButtonConfig_Click(sender As Object, e As EventArgs) Handles TSButtonConfig.Click
        Try
            ' Opens the configuration application through OpenAnyFileOrURL; if the file is
            ' missing, only an error box is shown.
            If IO.File.Exists(ConfigApplicationFileName) = False Then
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
            ' Opens the client's error log through OpenAnyFileOrURL; if the file is missing, an
            ' error is shown instead.
            If IO.File.Exists(ClientErrorLogFileName) = False Then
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

    ''' <summary>
    ''' Builds the summary for API connections. With no client running it is
    ''' "STATUS|STOPPED|OFFLINE|0|&lt;now&gt;". With a client running, the last recorded state and
    ''' count are used if that state is under ten hours old (0 to 36000 seconds); otherwise IDLE or
    ''' ACTIVE is chosen by whether any status arrived in the last 15 seconds.
    ''' </summary>
    Private Function MakeStatusString() As String
        Try
            Dim strMessage As String = "STATUS|"
            If ClientIsRunning() Then
                strMessage += "RUNNING|"
            Else
                strMessage += "STOPPED|OFFLINE|0|" + Now.ToString(UNIVERSALDATEFORMAT)
                Return strMessage
            End If
            ' Example: client running, "IDLE" recorded 60 seconds ago, count 42 gives
            ' "STATUS|RUNNING|IDLE|42|<now>". A recorded time later than now fails the >= 0 test
            ' and takes the fallback, as does the initial value set one day back.
            Dim nState As Double = (Now - LastClientStateDate).TotalSeconds
            If nState >= 0.0 And nState < 36000.0 Then   'Only valid for 10 hours
                strMessage += LastClientStateString + "|" + TotalClientMessages.ToString + "|" + Now.ToString(UNIVERSALDATEFORMAT)
            Else
                Dim nSecs As Double = (Now - LastStatusMessage).TotalSeconds
                If nSecs > 15 Then
                    strMessage += "IDLE|" + TotalClientMessages.ToString + "|" + Now.ToString(UNIVERSALDATEFORMAT)
                Else
                    strMessage += "ACTIVE|" + TotalClientMessages.ToString + "|" + Now.ToString(UNIVERSALDATEFORMAT)
                End If
            End If
            Return strMessage
        Catch ex As Exception
            ' Any exception yields "STATUS|ERROR|" followed by the exception message.
            Return "STATUS|ERROR|" + ex.Message
        End Try
    End Function
    Private Sub MyAPIListener_ConnectionAccepted(ListenerGUID As String, intNumberofConnections As Integer, strSocketID As String, ByRef strInitialResponse As String) Handles MyAPIListener.ConnectionAccepted
        Try
            ' Each accepted API connection is greeted with the current status string; if building
            ' it throws, strInitialResponse keeps the value it came in with.
            strInitialResponse = MakeStatusString()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MyAPIListener_ListenerHeartbeat(ListenerGUID As String, strSource As String, ByRef blnCodeBlue As Boolean) Handles MyAPIListener.ListenerHeartbeat
        blnCodeBlue = False
    End Sub


    Private Sub MainWin_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        DrawString()
    End Sub

    Private Sub ButtonExit_Click(sender As Object, e As EventArgs) Handles ButtonExit.Click
        ' Exit saves the dock choice first, then closes through CloseMyself so IAMCLOSING is
        ' raised before the form goes away.
        SaveServerSettings()
        CloseMyself(Me)
    End Sub

    Private Sub ButtonMiniMe_Click(sender As Object, e As EventArgs) Handles ButtonMiniMe.Click
        Try
            ' A minimized window can be brought back by a SHOW command, since ShowMyself restores
            ' the normal state.
            Me.WindowState = FormWindowState.Minimized
        Catch ex As Exception

        End Try
    End Sub


End Class
