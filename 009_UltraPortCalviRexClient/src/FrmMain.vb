' Runs as a hidden client form that takes HL7 message strings from the MySender controller, or
' from a test file in simulation, and folds them into an HL7StatusMessage. Completed messages are
' forwarded to an HL7 listener port. FrmMain_Load checks the command line and profile, starts a
' status listener, connects a status sender to the server, and then runs the controller on a
' background thread. Each parsed message goes into MyStatusMessage, whose DataChanged event queues
' copies in WaitingHL7Messages; RouterTimer_Tick drains that queue in order and removes a message
' only after it is acknowledged. Timer1 reports status every ten seconds, and most failures write
' to the error log and close the form.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO

Public Class FrmMain

  Private IAMCLOSING As Boolean = False ' // PREVENT INTERMEDIATE CALLS TO TRACEOUT
  Delegate Sub ChangeControlEnabledDelegate(ByVal ctrl As Control, ByVal blnEnabled As Boolean)
  Delegate Sub ChangeControlTextDelegate(ByVal ctrl As RichTextBox, ByVal text As String)
  Delegate Sub ChangeLabelTextDelegate(ByVal ctrl As Label, ByVal text As String)
  Delegate Sub ChangeLabelForeColorDelegate(ByVal ctrl As Label, ByVal oColor As Color)
  Delegate Sub CloseMyselfDelegate(ByVal ctrl As FrmMain)

  Private WithEvents MyStatusSender As UltraPortCalviRex472.SimpleSender = Nothing
  Private WithEvents MyNewListener As UltraPortCalviRex472.SimpleIPListener = Nothing
  Private MyProfile As New CalviRexProfile

  Private WithEvents MySender As UPMindRayHL7462.MindRayController = Nothing
  Private StartIt As Boolean = False
  Private StopIt As Boolean = False
  Private MyUtilities As New UltraPortCalviRex472.UltraPortHL7Controller.HL7Utilities
  Private MyHL7CTL As New UltraPortCalviRex472.UltraPortHL7Controller(ACTIVATIONHANDLE)

  Private MyHL7Message As UltraPortCalviRex472.HL7Message

  ''' <summary>
  ''' Set two years in the past so the first message that has its required values is queued at once;
  ''' after that, MyStatusMessage_DataChanged moves it PollingInterval seconds ahead of each queued
  ''' message.
  ''' </summary>
  Private NextCollectionDate As DateTime = Now.AddYears(-2)
  Private WithEvents MyStatusMessage As HL7StatusMessage
  ''' <summary>
  ''' Queue shared by MyStatusMessage_DataChanged, which adds at the end, and RouterTimer_Tick,
  ''' which reads and removes index 0; both lock the list around these calls.
  ''' </summary>
  Private WaitingHL7Messages As New List(Of UltraPortCalviRex472.HL7Message)


  ''' <summary>
  ''' Lets FrmMain_Activated hide the form only the first time it is activated.
  ''' </summary>
  Private IsLoaded As Boolean = False
  Private MyRouterThread As System.Threading.Thread = Nothing
  ''' <summary>
  ''' Starts at Now, so the first Timer1 tick sends a status line at once; each successful send then
  ''' sets it 10 seconds later.
  ''' </summary>
  Private NextStatusDate As DateTime = Now

  Private PATIENTID As String = ""
  Private PIDVALUE As String = ""

  Private nPart As Int32 = 0
  ''' <summary>
  ''' Marshals the close onto the UI thread. Socket events, the background controller thread and the
  ''' timers all call this to shut the client down after an error.
  ''' </summary>
  Private Sub CloseMyself(ByVal ctrl As FrmMain)
    If Me.InvokeRequired Then
      Me.Invoke(New CloseMyselfDelegate(AddressOf CloseMyself), New Object() {ctrl})
    Else
      ctrl.Close()
    End If
  End Sub

  Private Sub ChangeLabelForeColor(ByVal ctrl As Label, ByVal oColor As Color)
    If Me.InvokeRequired Then
      Me.Invoke(New ChangeLabelForeColorDelegate(AddressOf ChangeLabelForeColor), New Object() {ctrl, oColor})
    Else
      ' Once a closing handler has set IAMCLOSING, late calls from other threads are dropped
      ' rather than touching controls that are being disposed.
      If IAMCLOSING Then Exit Sub
      Try
        ctrl.ForeColor = oColor
      Catch ex As Exception

      End Try
    End If
  End Sub
  Private Sub ChangeLabelText(ByVal ctrl As Label, ByVal strMessage As String)
    If Me.InvokeRequired Then
      Me.Invoke(New ChangeLabelTextDelegate(AddressOf ChangeLabelText), New Object() {ctrl, strMessage})
    Else
      If IAMCLOSING Then Exit Sub
      Try
        ctrl.Text = strMessage
      Catch ex As Exception

      End Try
    End If
  End Sub
  Private Sub ChangeControlEnabled(ByVal ctrl As Control, ByVal blnEnabled As Boolean)
    If Me.InvokeRequired Then
      Me.Invoke(New ChangeControlEnabledDelegate(AddressOf ChangeControlEnabled), New Object() {ctrl, blnEnabled})
    Else
      ' Unlike the label and text helpers, this one does not check IAMCLOSING, so it still runs
      ' while the form is closing.
      Try
        ctrl.Enabled = blnEnabled
      Catch ex As Exception

      End Try
    End If
  End Sub

  Private Sub ChangeControlText(ByVal ctrl As RichTextBox, ByVal strMessage As String)
    If Me.InvokeRequired Then
      Me.Invoke(New ChangeControlTextDelegate(AddressOf ChangeControlText), New Object() {ctrl, strMessage})
    Else
      If IAMCLOSING Then Exit Sub
      Try

        Dim strTrace As String
        ' Each line starts with the local long time, for example "10:15:02 AM Data Packet
        ' Received....".
        strTrace = Date.Now.ToLongTimeString & " " & strMessage & Environment.NewLine
        With ctrl
          ' Stops the log from growing without bound: once it holds more than 150000 characters it
          ' is wiped, and then the new line is written.
          If .TextLength > 150000 Then .Text = ""
          .SelectionStart = 0
          .SelectionLength = 0
          ' Inserting at position 0 with an empty selection puts the newest line at the top of the
          ' box.
          .SelectedText = strTrace
        End With

        ' Lets the form repaint between rapid traces. It also pumps messages, so timer ticks can
        ' re-enter their handlers here; the Static Busy flags guard against that.
        Application.DoEvents()
      Catch ex As Exception

      End Try
    End If
  End Sub

  Private Sub TraceOut(ByVal strMessage As String)
    ChangeControlText(Me.RTF1, strMessage)

  End Sub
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

  Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Try

      ' The log is deleted on each start, so it only ever holds errors from the current run.
      ErrorLogFileName = MyUtilities.InstallationFolder & "ClientErrorLog.txt"
      If File.Exists(ErrorLogFileName) Then File.Delete(ErrorLogFileName)


      ' The process must be started with CLIENTCOMMANDLINE as its first argument; without it the
      ' form logs an error and closes before opening any sockets.
      If My.Application.CommandLineArgs.Count = 0 Then
        WriteToErrorLog("Invalid (missing) command line argument(s)")
        CloseMyself(Me)
        Exit Sub
      End If
      If My.Application.CommandLineArgs(0) <> CLIENTCOMMANDLINE Then
        WriteToErrorLog("Invalid command line argument(s)")
        CloseMyself(Me)
        Exit Sub
      End If

      If Not MyProfile.Validate() Then
        WriteToErrorLog(MyProfile.LastError)
        CloseMyself(Me)
        Exit Sub
      End If

      TextBox1.Text = MyProfile.IPAddress

      ' Create the status connection and send outgoing message
      MyStatusSender = MyHL7CTL.NewSimpleSender(SERVERSTATUSPORTNUMBER)
      ' The listener is started before connecting to the server, so this client can already
      ' receive the stop command when the server reacts to "STARTING".
      MyNewListener = MyHL7CTL.NewSimpleIPListener(CLIENTSTATUSPORTNUMBER, "mr2", "mindrayClient")
      If Not MyNewListener.Start() Then
        WriteToErrorLog("CLIENT STATUS ERROR: " & MyNewListener.LastError)
        CloseMyself(Me)
        Exit Sub
      End If
      With MyStatusSender
        ' Any failure from here on is fatal: the reason goes to the error log and the form closes,
        ' because there is no visible UI to report it.
        If Not .Connect(True) Then
          WriteToErrorLog("SERVERCONNECTION ERROR: " & .LastError)
          CloseMyself(Me)
          Exit Sub

        End If
        If Not .SendData("STARTING") Then
          WriteToErrorLog("SERVERSEND ERROR: " & .LastError)
          CloseMyself(Me)
          Exit Sub
        End If
      End With

      ' Kept for GetPatientID and MessageHasValues; incoming messages are parsed into fresh
      ' HL7Message objects in the message handler instead.
      MyHL7Message = MyHL7CTL.NewHL7Message

      ' Must be set before StartMyInterface, which sends SelectedIndex + 1 as WhichQueryString;
      ' index 7 gives 8.
      ComboBox1.SelectedIndex = 7
      MyStatusMessage = New HL7StatusMessage(MyHL7CTL, MyProfile)
      RouterTimer.Enabled = True
      RouterTimer.Start()
      ' The controller starts automatically; Button1 only restarts it by hand.
      StartMyInterface()
    Catch ex As Exception
      ErrorBox(ex.Message, "Directory  Error")
      CloseMyself(Me)
    End Try

  End Sub

  Private Sub FrmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

    Try
      If Not IsLoaded Then
        IsLoaded = True
        ' Hides the form on its first activation, so the client runs with no visible window once
        ' Load has finished.
        Me.Hide()
      End If

    Catch ex As Exception
    End Try

  End Sub
  Private Sub StartMyInterface()
    Try
      ' The first call builds the controller from the profile's IP address and locks the text box.
      ' Later calls disconnect the old controller and replace it with a new one, so only one
      ' controller instance exists at a time.
      If IsNothing(MySender) Then
        MySender = New UPMindRayHL7462.MindRayController(ACTIVATIONHANDLE, TextBox1.Text.Trim, 4601)
        TextBox1.ReadOnly = True
      Else
        If MySender.IsConnected Then
          MySender.DisconnectMindRay()
          Application.DoEvents()
        End If
        MySender = Nothing
        MySender = New UPMindRayHL7462.MindRayController(ACTIVATIONHANDLE, TextBox1.Text.Trim, 4601)

      End If

      MySender.CreateRawOutputFile = MyProfile.CreateRawOutputTxtFile
      MySender.WhichQueryString = ComboBox1.SelectedIndex + 1
      ' Any earlier thread running StartInterface is aborted before a new one is started, so only
      ' one interface loop is left running.
      If Not IsNothing(MyRouterThread) AndAlso MyRouterThread.IsAlive Then
        MyRouterThread.Abort()
        Application.DoEvents()
      End If
      MyRouterThread = New Threading.Thread(AddressOf MySender.StartInterface)
      ' A background thread does not keep the process alive after the form closes.
      MyRouterThread.IsBackground = True
      MyRouterThread.Start()
      Application.DoEvents()
      Button1.Enabled = False
      Button2.Enabled = True
      Timer1.Enabled = True
    Catch ex As Exception
      MessageBox.Show(ex.Message, "Error")
    End Try
  End Sub

  Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    StartMyInterface()
  End Sub
  Private Sub RunSender()

  End Sub
  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    Static Busy As Boolean = False

    Try
      Application.DoEvents()
      If Busy Then Exit Sub

      ' Builds a pipe-delimited line such as "STATUS|ONLINE|RUNNING|<now in
      ' UNIVERSALDATEFORMAT>|42|". RUNNING means MyStatusMessage was updated within the last 20
      ' seconds; otherwise it reports IDLE.
      If Now >= NextStatusDate Then
        Dim sStatus As String = "STATUS|"
        If MySender.IsRunning Then
          sStatus &= "ONLINE|"
        Else
          sStatus &= "OFFLINE|"
        End If
        With MyStatusMessage
          If (Now - .LastUpdated).TotalSeconds > 20 Then
            sStatus &= "IDLE|"
          Else
            sStatus &= "RUNNING|"


          End If
        End With

        sStatus &= Now.ToString(UNIVERSALDATEFORMAT) & "|" & TotalMessagesSent.ToString & "|"
        With MyStatusSender
          ' If the server can no longer be reached, the client closes instead of running on
          ' unreported.
          If Not .SendData(sStatus) Then
            WriteToErrorLog("SERVERSTATUSSEND ERROR: " & .LastError)
            Timer1.Enabled = False
            Busy = False
            CloseMyself(Me)
            Exit Sub

          End If
          NextStatusDate = Now.AddSeconds(10)

        End With
      End If

      If Not IsNothing(MySender) Then
        ' Once the controller stops running, the client shuts itself down; the buttons are reset
        ' first in case the close is delayed.
        If MySender.IsRunning Then
          Button1.Enabled = False
          Button2.Enabled = True
        Else
          Button1.Enabled = True
          Button2.Enabled = False
          Timer1.Enabled = False
          Busy = False
          CloseMyself(Me)
          Exit Sub

        End If

      End If
      Busy = True


      Busy = False
    Catch ex As Exception
      Busy = False
      MessageBox.Show(ex.Message, "Timer Error")

    End Try
  End Sub
  Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
    Try
      MouseON()
      If Not IsNothing(MyRouterThread) Then
        If MyRouterThread.IsAlive Then
          ' Asks the controller to stop cleanly, then polls for up to 3 seconds for its thread to
          ' end before aborting it.
          MySender.StopInterface()
          Application.DoEvents()
          Dim dt2 As Date = Now.AddSeconds(3)
          Do While dt2 > Now
            If Not MyRouterThread.IsAlive Then Exit Do
            MyUtilities.BlockAndWaitFor(5)
          Loop
          If MyRouterThread.IsAlive Then
            MyRouterThread.Abort()
            Application.DoEvents()
          End If
          ' The error box appears only if the thread is still alive after the abort; otherwise the
          ' buttons are set so Button1 can start it again.
          If MyRouterThread.IsAlive Then
            MouseOFF()
            ErrorBox("Error Closing Connection", "STOP Error")
          Else
            Button1.Enabled = True
            Button2.Enabled = False

          End If
        Else
          Button1.Enabled = True
          Button2.Enabled = False
        End If
      End If
      MouseOFF()
    Catch ex As Exception
      MouseOFF()
      ErrorBox(ex.Message, "Stop Error")
    End Try
  End Sub


  Private Sub FrmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    Try
      ' Raising the flag first makes the trace and label helpers ignore calls that arrive while
      ' the timers and sockets are being shut down.
      IAMCLOSING = True
      RouterTimer.Enabled = False
      SimuTimer.Enabled = False
      If Timer1.Enabled Then Timer1.Enabled = False
      If Not IsNothing(MyStatusSender) AndAlso MyStatusSender.IsConnected Then
        MyStatusSender.Disconnect()
      End If
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Searches for the first OBX segment whose field 3, first component, equals "2301" and takes its
  ''' field 5 value as the ID. The ID is written into PID field 4, and PIDVALUE keeps the rebuilt
  ''' PID text. An ID is returned only when a PID segment was found; otherwise, or on any exception,
  ''' the result is "".
  ''' </summary>
  Private Function GetPatientID() As String
    Try

      Dim sPID As String = ""
      PIDVALUE = ""

      With MyHL7Message
        Dim oOBXs As List(Of UltraPortCalviRex472.HL7Segment) = .GetAllSegments("OBX")
        For n As Integer = 0 To oOBXs.Count - 1
          If oOBXs(n).Field(3).ComponentValue(1, 1) = "2301" Then
            sPid = oOBXs(n).Field(5).ComponentValue(1, 1)
            Exit For
          End If
        Next
        If sPid.Length > 0 Then
          Dim oPID As UltraPortCalviRex472.HL7Segment = .GetSegment("PID", 1)
          If Not IsNothing(oPID) Then
            oPID.Field(4).Component(1, 1).Value = sPid
            PIDVALUE = oPID.Value
          End If
        End If

      End With
      If PIDVALUE.Length > 0 Then
        Return sPid

      Else
        Return ""

      End If
    Catch ex As Exception
      TraceOut("GETPATIENT ERROR: " & ex.Message)
      Return ""

    End Try

  End Function

  ''' <summary>
  ''' VB converts sVal to a number for the comparison. Values of zero or more give True; negative
  ''' numbers give False; text that cannot be converted throws, which is caught and gives False.
  ''' </summary>
  Private Function IsAValidNumber(ByVal sVal As String) As Boolean
    Try
      If sVal >= 0 Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Returns True at the first OBX field 5 value that is non-empty and either a non-negative number
  ''' or text that differs from nullValue, ignoring case. For example "12.5" returns True; "-100" is
  ''' skipped as the null marker; "-5" is not a valid number and does not match "-100", so it
  ''' returns True. It returns False when there are no OBX segments or every value is empty or the
  ''' null marker.
  ''' </summary>
  Private Function MessageHasValues(Optional ByVal nullValue As String = "-100") As Boolean
    Try
      ' DON'T CLEAR THE MESSAGE, USED THEN FOR MEASUREMENTS
      With MyHL7Message
        Dim oOBXs As List(Of UltraPortCalviRex472.HL7Segment) = .GetAllSegments("OBX")
        If oOBXs.Count = 0 Then Return False
        For n As Integer = 0 To oOBXs.Count - 1
          Dim sVal As String = oOBXs(n).Field(5).ComponentValue(1, 1)
          If sVal.Length > 0 Then
            If IsAValidNumber(sVal) Then
              Return True
            Else
              If sVal.ToUpper <> nullValue.ToUpper Then
                Return True

              End If
            End If
          End If
        Next
        Return False
      End With
    Catch ex As Exception
      TraceOut("GETPATIENT ERROR: " & ex.Message)
      Return False

    End Try

  End Function

  Private Sub ProcessHL7Message()
    Try
      Dim strTrace As String = "HL7 Message Received.."
      ' MSH-10 -  Message Control ID
      Dim strControlID As String

      strControlID = MyHL7Message.MSH_MessageControlID
      strTrace &= "TYPE=" & strControlID & "..."
      ' Only control ID "103" is acted on; its patient ID is stored in PATIENTID, while strTrace
      ' is only built up here.
      Select Case strControlID
        Case "103"
          PATIENTID = GetPatientID()
          If PATIENTID.Length > 0 Then
            strTrace &= "Patient ID Detected: " & PATIENTID
          End If
        Case Else
          strTrace &= "IGNORED -- Invalid Type"

      End Select


    Catch ex As Exception
      TraceOut("ERRPR: " & ex.Message)

    End Try
  End Sub
  ''' <summary>
  ''' The packet content is not used here; complete messages arrive through the MessageFromMindray
  ''' event instead.
  ''' </summary>
  Private Sub MySender_DataFromMindray(ByVal sMsgValue As String) Handles MySender.DataFromMindray
    Try
      TraceOut("Data Packet Received....")

    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Shared entry point for live messages from MySender and for simulated messages from SimuTimer,
  ''' so both follow the same path. A string that fails to parse is dropped without a trace, and
  ''' exceptions are swallowed.
  ''' </summary>
  Private Sub DoMindRayMessage(ByVal sMsgValue As String)
    Try
      If CheckBox1.Checked Then TraceOut(sMsgValue)

      Dim strTrace As String = ""

      Dim oHL7Message As UltraPortCalviRex472.HL7Message = MyHL7CTL.NewHL7Message()
      If oHL7Message.LoadHL7MessageString(sMsgValue) Then
        ' MSH-10 -  Message Control ID
        Dim strControlID As String = oHL7Message.MSH_MessageControlID
        Select Case strControlID
          ' A "103" message only updates the patient details in MyStatusMessage.
          Case "103"
            ' Get the patient data
            MyStatusMessage.GetPatientInfo(oHL7Message)
            strTrace = "Initializing HL7 Message Received.."
            If MyStatusMessage.PatientID.Length = 0 Then
              strTrace &= "NO PATIENT ID"
            Else
              strTrace &= "Patient ID: " & MyStatusMessage.PatientID

            End If
            TraceOut(strTrace)

          Case Else
            ' Other control IDs count only if their upper-cased value is a key in
            ' MSH10ItemsICareAbout. SetMessageValues merges the results and reports whether the
            ' message carried any.
            If MyStatusMessage.MSH10ItemsICareAbout.IndexOfKey(strControlID.ToUpper) >= 0 Then
              Dim blnHasValues As Boolean = MyStatusMessage.SetMessageValues(oHL7Message)
              strTrace = "Measurement Message Received.."
              If blnHasValues Then
                strTrace &= "Has Results!!"
              Else
                strTrace &= "No Results"

              End If
            Else
              strTrace = "HL7 Message Received...Ignored - Invalid Control ID (" & strControlID & ")"

            End If
            TraceOut(strTrace)
        End Select

      End If


    Catch ex As Exception
    End Try

  End Sub

  Private Sub MySender_MessageFromMindray(ByVal sMsgValue As String) Handles MySender.MessageFromMindray

    DoMindRayMessage(sMsgValue)


  End Sub

  Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
    RTF1.Clear()

  End Sub

  Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
    Try
      Dim lpath As String
      lpath = MyUtilities.InstallationFolder & "Data\"
      If Not Directory.Exists(lpath) Then
        ErrorBox("Path not found: " & lpath, "Error")
        Exit Sub
      End If
      MouseON()

      MyUtilities.OpenAnyFileOrURL(lpath, "")
      MouseOFF()


    Catch ex As Exception
      MouseOFF()
      ErrorBox(ex.Message, "Error")

    End Try
  End Sub

  Private Sub MySender_MindRayConnectionError(ByVal nErrorNumber As Integer, ByVal sErrorMessage As String) Handles MySender.MindRayConnectionError
    Try
      Dim sVal As String = "CONNECTION DROPPED-Code = " & nErrorNumber.ToString & " - " & sErrorMessage
      TraceOut(sVal)
      WriteToErrorLog(sVal)
      CloseMyself(Me)
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Builds the patient label as "ID - Last, First Gender: G DOB: D", leaving out empty parts; the
  ''' first name appears only when a last name exists. Each OBX value gets its own line in
  ''' ValuesLabel.
  ''' </summary>
  Private Sub ShowAllValues()
    Try
      With MyStatusMessage
        If .PatientID.Length = 0 Then
          ChangeLabelText(PatientLabel, "<Not Set>")
        Else

          Dim sVal As String = .PatientID
          If .PatientLastName.Length > 0 Then
            sVal &= " - " & .PatientLastName
            If .PatientFirstName.Length > 0 Then
              sVal &= ", " & .PatientFirstName
            End If
          End If
          If .PatientGender.Length > 0 Then sVal &= " Gender: " & .PatientGender
          If .PatientDOB.Length > 0 Then sVal &= " DOB: " & .PatientDOB

          ChangeLabelText(PatientLabel, sVal)


        End If
        If Not .HasValues Then
          ChangeLabelText(ValuesLabel, "<None>")
        Else
          Dim sInfo As String = ""
          For n As Integer = 0 To .OBXValues.Count - 1
            Dim oOBX As HL7OBXValue = .OBXValues.Values(n)
            sInfo &= oOBX.ParameterName & "  [" & oOBX.OBXStringValue & "] as of " & oOBX.ObservationDate & Environment.NewLine
          Next
          ChangeLabelText(ValuesLabel, sInfo)

        End If
      End With
    Catch ex As Exception
      TraceOut("Show Values: " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Raised when MyStatusMessage changes. Saves an interim file if the profile asks for one, and
  ''' queues a copy of the message once the required values are present and the collection interval
  ''' has passed. Any exception here is logged and closes the client.
  ''' </summary>
  Private Sub MyStatusMessage_DataChanged() Handles MyStatusMessage.DataChanged
    Try
      If IAMCLOSING Then Exit Sub
      With MyStatusMessage
        Dim oCurrentMessage As UltraPortCalviRex472.HL7Message = .StatusMessage

        If Not IsNothing(oCurrentMessage) Then

          If MyProfile.CreateInterimHL7Files AndAlso .HasValues Then
            ' HL7DateTimeStamp names the interim file, and the profile's folder value is joined to
            ' it without adding a separator.
            Dim sInterimFilename As String = MyProfile.InterimFilesFolder & MyUtilities.HL7DateTimeStamp & ".hl7"
            oCurrentMessage.SaveToFile(sInterimFilename, True)
          End If

          ' Throttles the queue. With PollingInterval = 60, a message queued at 10:00:00 blocks
          ' further queueing until LastUpdated reaches 10:01:00, even though every update is still
          ' shown and may be saved as an interim file.
          If .HasRequiredValues AndAlso .LastUpdated >= NextCollectionDate Then
            Dim oNewMessage As UltraPortCalviRex472.HL7Message
            oNewMessage = MyHL7CTL.NewHL7Message()
            ' Queues a new message parsed from the current message's text rather than the live
            ' StatusMessage object, which MyStatusMessage keeps updating.
            If oNewMessage.LoadHL7MessageString(oCurrentMessage.Value) Then
              SyncLock WaitingHL7Messages
                WaitingHL7Messages.Add(oNewMessage)
              End SyncLock
              ChangeLabelText(LabelMessageAdded, "Message Added (" & WaitingHL7Messages.Count.ToString & " waiting)")
              If Not RouterTimer.Enabled Then
                RouterTimer.Enabled = True
                RouterTimer.Start()
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
                TraceOut("Router Timer Enabled = " & RouterTimer.Enabled.ToString)
              End If
              NextCollectionDate = Now.AddSeconds(MyProfile.PollingInterval)

            End If
          End If

        End If

      End With
      ShowAllValues()
    Catch ex As Exception
      WriteToErrorLog("DATA CHANGED-Socket Error: " & ex.Message)
      CloseMyself(Me)
    End Try
  End Sub

  ''' <summary>
  ''' Simulation messages loaded by Button5 and used up from the front, one per SimuTimer tick.
  ''' </summary>
  Private oMessageList As New List(Of String)
  ''' <summary>
  ''' Counted only for acknowledged messages; reported in the status line and in LabelMessageAdded.
  ''' </summary>
  Private TotalMessagesSent As Int32 = 0
  Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
    Try
      SimuTimer.Enabled = False
      MouseON()
      oMessageList.Clear()
      Dim sFileName As String = MyUtilities.InstallationFolder & "TestMessages1.hl7"
      If Not File.Exists(sFileName) Then
        MouseOFF()
        ErrorBox("File Not Found: " & sFileName, "Error")
        Button6.Enabled = False
        Button7.Enabled = False
        SimuTimer.Enabled = False
        Exit Sub

      End If
      ' Reads the test file from the installation folder; an empty or missing file disables both
      ' simulation buttons.
      Dim oMsgManager As UltraPortCalviRex472.HL7FileAnalyzer = MyHL7CTL.NewHL7FileAnalyzer()
      oMsgManager.AnalyzeHL7File(sFileName)
      If oMsgManager.FileMessageCount = 0 Then
        oMsgManager.Clear()
        MouseOFF()
        ErrorBox("File Contains No Messasges: " & sFileName, "Error")
        Button6.Enabled = False
        Button7.Enabled = False
        SimuTimer.Enabled = False
        Exit Sub

      End If
      oMessageList = oMsgManager.GetHL7MessageStrings(0, 0)
      oMsgManager.Clear()
      oMsgManager = Nothing
      MouseOFF()
      With oMessageList
        SimuLabel.Text = .Count.ToString & " simulation messages loaded."
        If .Count > 0 Then
          Button6.Enabled = True
          Button7.Enabled = False
          InfoBox("Simulation Loaded", "Info")
        Else
          Button6.Enabled = False
          Button7.Enabled = False
          InfoBox("Simulation Disabled..No Messages", "Info")
        End If
      End With
    Catch ex As Exception
      SimuTimer.Enabled = False
      MouseOFF()
      ErrorBox(ex.Message, "Error")
    End Try
  End Sub

  Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
    Try
      TraceOut("Simulation Starting....")
      Button5.Enabled = False
      Button7.Enabled = True
      Button6.Enabled = False
      Button8.Enabled = True
      Button8.Visible = True
      SimuTimer.Enabled = True
      SimuTimer.Start()
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' The label refresh runs before the Busy check, so counts stay current even while a send is in
  ''' progress.
  ''' </summary>
  Private Sub RouterTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RouterTimer.Tick
    Static Busy As Boolean = False

    Try

      ChangeLabelText(LabelMessageAdded, "Messages Waiting [" & WaitingHL7Messages.Count.ToString & "] Messages Sent [" & TotalMessagesSent.ToString & "]")
      ' Busy stops a second tick from starting another send while this one is still waiting for
      ' acknowledgements, for example when TraceOut's DoEvents lets a new tick run.
      If Busy Then Exit Sub

      If IAMCLOSING Then
        Busy = False
        Exit Sub
      End If
      Busy = True

      If WaitingHL7Messages.Count = 0 Then
        Busy = False
        Exit Sub

      End If
      TraceOut("Sending " & WaitingHL7Messages.Count.ToString & " messages to listener")
      ' A new router is built on each tick that finds queued messages; it waits at most 500 ms to
      ' connect and 5000 ms for each acknowledgement.
      Dim oRouter As UltraPortCalviRex472.HL7Router = MyHL7CTL.NewHL7Router()
      oRouter.ConnectionTimeoutMS = 500
      oRouter.WaitForAcknowledgement = True
      oRouter.WaitForAcknowledgementTimeout = 5000 ' 5 SECONDS
      oRouter.KeepConnectionOpenAfterSending = True
      If Not oRouter.OpenConnectionToListener(MyProfile.ListenerPort, True) Then
        WriteToErrorLog("Error connecting to SQL Schema Engine HL7 listener on port #" & MyProfile.ListenerPort.ToString)
        RouterTimer.Enabled = False
        Busy = False
        CloseMyself(Me)
        Exit Sub

      End If
      ' Sends in queue order and keeps the connection open between messages. A message is removed
      ' only after its acknowledgement arrives, so after a send error or a missing acknowledgement
      ' it stays at the head of the queue and the client closes.
      Do While WaitingHL7Messages.Count > 0
        With oRouter
          Dim oMsg As UltraPortCalviRex472.HL7Message
          SyncLock WaitingHL7Messages
            oMsg = WaitingHL7Messages(0)
          End SyncLock
          ' Each message is aimed at the profile's listener port; the IP address is left empty.
          oMsg.SendToIPAddress = ""
          oMsg.SendToPortNumber = MyProfile.ListenerPort
          If Not .SendHL7Message(oMsg) Then
            RouterTimer.Enabled = False
            WriteToErrorLog("Send Error: " & .LastError)
            Busy = False
            CloseMyself(Me)
            Exit Sub

          End If
          If .AcknowledgementWasReceived Then
            TotalMessagesSent += 1
            SyncLock WaitingHL7Messages
              WaitingHL7Messages.RemoveAt(0) ' REMOVE THE FIST ITEM FROM THE ARRAY. IT'S BEEN MOVED 
            End SyncLock
          Else
            TraceOut("No ACK was received")
            RouterTimer.Enabled = False
            WriteToErrorLog("Send Error: No ACK was received")
            Busy = False
            CloseMyself(Me)
            Exit Sub

          End If

        End With
      Loop
      oRouter.CloseListenerConnection()
      oRouter.Clear()
      Busy = False

    Catch ex As Exception
      RouterTimer.Enabled = False
      WriteToErrorLog("Send Error: " & ex.Message)
      Busy = False
      CloseMyself(Me)

    End Try
  End Sub

  ''' <summary>
  ''' Plays one simulated message per tick, oldest first, through the same handler as live data.
  ''' When the list runs out, the timer stops and the buttons return to the state where a file can
  ''' be loaded again.
  ''' </summary>
  Private Sub SimuTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SimuTimer.Tick

    Static Busy As Boolean = False

    Try
      If Busy Then Exit Sub
      Busy = True
      If oMessageList.Count = 0 Then
        SimuTimer.Enabled = False
        ChangeControlEnabled(Button5, True)
        ChangeControlEnabled(Button6, False)
        ChangeControlEnabled(Button7, False)
        ChangeControlEnabled(Button8, False)
        Busy = False
        Exit Sub

      End If

      Dim sHL7String As String = oMessageList(0)
      oMessageList.RemoveAt(0)
      Dim sVal As String = oMessageList.Count.ToString & " Simulation Messages Remaining..."
      ChangeLabelText(SimuLabel, sVal)
      DoMindRayMessage(sHL7String)

      Busy = False
    Catch ex As Exception
      TraceOut(ex.Message)
      Busy = False
    End Try

  End Sub

  ''' <summary>
  ''' Only stops the timer; messages not yet played stay in oMessageList until Button5 clears it on
  ''' the next load.
  ''' </summary>
  Private Sub StopTheSimulation()
    Try
      SimuTimer.Enabled = False
      TraceOut("Simulation Ended....")
      Button5.Enabled = True
      Button7.Enabled = False
      Button6.Enabled = False
      Button8.Enabled = False
      Button8.Visible = False
    Catch ex As Exception
    End Try
  End Sub

  Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
    StopTheSimulation()

  End Sub

  ''' <summary>
  ''' Runs alongside FrmMain_FormClosing: this one stops the status listener, while the other
  ''' disconnects the status sender.
  ''' </summary>
  Private Sub FrmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    Try
      IAMCLOSING = True
      If RouterTimer.Enabled Then RouterTimer.Enabled = False
      If Timer1.Enabled Then Timer1.Enabled = False
      If SimuTimer.Enabled Then SimuTimer.Enabled = False

      If Not IsNothing(MyNewListener) Then
        MyNewListener.StopListener("")
      End If

    Catch ex As Exception

    End Try
  End Sub

  Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
    StopTheSimulation()
  End Sub

  Private Sub MyNewListener_ListenerHeartbeat(ByVal ListenerGUID As String, ByVal strSource As String, ByRef blnCodeBlue As Boolean) Handles MyNewListener.ListenerHeartbeat
    ' Sets blnCodeBlue to False on every heartbeat.
    blnCodeBlue = False
  End Sub

  Private Sub MyNewListener_DataArrival(ByVal ListenerGUID As String, ByVal SocketData As String, ByRef strReply As String) Handles MyNewListener.DataArrival
    Try
      ' The client closes only when the data is exactly "STOP" followed by CLIENTCOMMANDLINE;
      ' strReply is left as it was given.
      If SocketData = "STOP" & CLIENTCOMMANDLINE Then CloseMyself(Me)
    Catch ex As Exception

    End Try
  End Sub
End Class
