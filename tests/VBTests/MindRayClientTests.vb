Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports UltraPortHL7FW462
Imports UltraPortCalviRexClient
Imports Xunit

''' <summary>MindRay client (009), its monitor controller and UPMindRayConfig. Run under xvfb-run.</summary>
Public Class MindRayClientTests
    ''' <summary>
    ''' The minimal lower layer protocol framing of HL7: a vertical tab opens each message, and a
    ''' file separator followed by a carriage return closes it. The fake monitor and the fake
    ''' listener below frame their bytes with these two values.
    ''' </summary>
    Private Const BOM As String = ChrW(11)
    Private Const EOM As String = ChrW(28) & ChrW(13)
    ''' <summary>
    ''' Covers public and non-public instance members, so the helpers below can reach the forms'
    ''' private fields, properties and handlers. Shared members are not found with these flags.
    ''' </summary>
    Private Const AnyMember As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    ''' <summary>
    ''' File names are appended straight to this value, as in Folder &amp; "Rawoutput.txt", so every
    ''' file the tests read, write or delete lives in the installation folder.
    ''' </summary>
    Private Shared ReadOnly Folder As String = New UltraPortHL7Controller.HL7Utilities().InstallationFolder

    ''' <summary>
    ''' Looks for a property first and falls back to a field of that name. If neither exists,
    ''' GetField returns Nothing, and the call then fails with a NullReferenceException.
    ''' </summary>
    Private Shared Function GetMember(o As Object, sName As String) As Object
        Dim p = o.GetType().GetProperty(sName, AnyMember)
        Return If(p IsNot Nothing, p.GetValue(o), o.GetType().GetField(sName, AnyMember).GetValue(o))
    End Function
    ''' <summary>Sets through the property where there is one, so WithEvents handlers are wired.</summary>
    Private Shared Sub SetMember(o As Object, sName As String, value As Object)
        Dim p = o.GetType().GetProperty(sName, AnyMember)
        If p IsNot Nothing Then p.SetValue(o, value) Else o.GetType().GetField(sName, AnyMember).SetValue(o, value)
    End Sub
    ''' <summary>
    ''' Looks the method up by name alone, so an overloaded name makes GetMethod throw. Any
    ''' exception the method itself raises comes back wrapped in a TargetInvocationException.
    ''' </summary>
    Private Shared Function CallMember(o As Object, sName As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(sName, AnyMember).Invoke(o, args)
    End Function
    ''' <summary>Runs the action while a timer closes any modal message box it opens.</summary>
    Private Shared Sub ClosingDialogs(action As Action)
        ' This is the Windows Forms timer, so Tick is raised by the message loop that a modal
        ' dialog runs; the handler therefore gets to run while action is still blocked inside that
        ' dialog.
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   ' ToList copies the open forms first, because closing one
                                   ' changes Application.OpenForms during the loop.
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.Modal Then f.Close()
                                   Next
                               End Sub
            ' The timer is started before action so it is already ticking when a dialog opens;
            ' leaving the Using block disposes it afterwards.
            t.Start()
            action()
        End Using
    End Sub
    ''' <summary>A client form with the state its Load gives it, past the command line check.</summary>
    Private Shared Function LoadedClient(nListenerPort As Integer) As FrmMain
        ' The form is never shown, so its Load and the command-line check inside it never run; the
        ' state that Load would give is built by hand instead.
        Dim frm As New FrmMain
        Dim profile As CalviRexProfile = GetMember(frm, "MyProfile")
        profile.ListOfMeasurements.Clear()
        ' The second argument marks whether a measurement is required: HR is required and SpO2 is
        ' not. The Rules test relies on this when a message carrying only SpO2 is not queued.
        profile.ListOfMeasurements.Add("HR", New MindRayMeasurement("HR", True))
        profile.ListOfMeasurements.Add("SPO2", New MindRayMeasurement("SpO2", False))
        ' Only messages whose MSH-10 control ID is 503 count as measurement messages; the Rules
        ' test delivers 204 and nothing is queued.
        profile.SetMSH10Values("503")
        ' Set large enough that a second HR reading in the same test falls inside the interval,
        ' and is therefore shown but not queued.
        profile.PollingInterval = 3600
        ' The port the queued ORU is sent to; tests that never send pass 1.
        profile.ListenerPort = nListenerPort
        profile.CreateInterimHL7Files = False
        Dim ctl As UltraPortHL7Controller = GetMember(frm, "MyHL7CTL")
        SetMember(frm, "MyHL7Message", ctl.NewHL7Message)
        SetMember(frm, "MyStatusMessage", New HL7StatusMessage(ctl, profile))
        frm.RouterTimer.Interval = 600000 ' the test sends with RouterTimer_Tick itself
        Return frm
    End Function
    ''' <summary>
    ''' Builds one unframed message, as the controller raises it without BOM or EOM. For example,
    ''' Deliver(frm, "503", "OBX|1|NM|1^HR||72") passes
    ''' "MSH|^~\&amp;|MR||||20260101||ORU^R01|503|P|2.3.1" &amp; vbCr &amp; "OBX|1|NM|1^HR||72".
    ''' </summary>
    Private Shared Sub Deliver(frm As FrmMain, sControlID As String, sSegments As String)
        CallMember(frm, "DoMindRayMessage", "MSH|^~\&|MR||||20260101||ORU^R01|" & sControlID & "|P|2.3.1" & vbCr & sSegments)
    End Sub
    Private Shared Function FreePort() As Integer
        ' Port 0 lets the operating system choose a free port; the number is read and the port is
        ' released for the client's listener.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start() : Dim n = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Return n
    End Function

    <Fact>
    Public Sub Controller_SendsTheQuery_RaisesEachMessage_AndReportsTheDrop()
        Dim server As New TcpListener(IPAddress.Loopback, 0) : server.Start()
        Dim sQuery As String = ""
        Dim monitor As New Threading.Thread(Sub()
                                                Using c = server.AcceptTcpClient()
                                                    Dim ns = c.GetStream(), buf(4095) As Byte
                                                    sQuery = Text.Encoding.ASCII.GetString(buf, 0, ns.Read(buf, 0, buf.Length))
                                                    ' Two writes 200 ms apart, where the second message
                                                    ' is split across them ("MSH|" ends the first write
                                                    ' and "B" & EOM starts the second), so the
                                                    ' controller must hold a partial message until its
                                                    ' end arrives. Leaving the Using block closes the
                                                    ' socket, and that drop is what the single
                                                    ' connection error reports.
                                                    For Each sPart In {BOM & "MSH|A" & EOM & BOM & "MSH|", "B" & EOM}
                                                        ' sPart.Length equals the byte count only because
                                                        ' ASCII encodes one byte per character.
                                                        ns.Write(Text.Encoding.ASCII.GetBytes(sPart), 0, sPart.Length)
                                                        Threading.Thread.Sleep(200)
                                                    Next
                                                End Using
                                            End Sub)
        monitor.Start()
        Dim ctl As New UPMindRayHL7462.MindRayController("h", "127.0.0.1", CType(server.LocalEndpoint, IPEndPoint).Port)
        ' The assertion that the query contains "|ALL|103|" depends on this query choice.
        ctl.WhichQueryString = 1
        ctl.CreateRawOutputFile = True
        ' Deleted first so that the later check reads only this run's raw output.
        File.Delete(Folder & "Rawoutput.txt")
        Dim messages As New List(Of String), errors As New List(Of Integer)
        ' The handlers are attached before StartInterface because that call blocks until the
        ' monitor drops the connection.
        AddHandler ctl.MessageFromMindray, Sub(m) messages.Add(m)
        AddHandler ctl.MindRayConnectionError, Sub(n, m) errors.Add(n)
        ctl.StartInterface() ' returns when the monitor drops the connection
        server.Stop()
        Assert.StartsWith(BOM & "MSH|", sQuery)
        Assert.Contains("|ALL|103|", sQuery)
        ' Framing is stripped: "MSH|A" and "MSH|B" arrive without BOM or EOM.
        Assert.Equal({"MSH|A", "MSH|B"}, messages)
        Assert.Single(errors)
        Assert.False(ctl.IsRunning)
        Assert.Contains("MSH|A", File.ReadAllText(Folder & "Rawoutput.txt"))
    End Sub

    <Fact>
    Public Sub Client_ShowsThePatient_AndSendsTheORUToTheListenerForItsACK()
        Dim listener As New TcpListener(IPAddress.Loopback, 0) : listener.Start()
        Dim sReceived As String = ""
        Dim ackThread As New Threading.Thread(Sub()
                                                  Using c = listener.AcceptTcpClient()
                                                      Dim ns = c.GetStream(), buf(65535) As Byte
                                                      Do
                                                          ' Reads until EOM so that an ORU arriving in several
                                                          ' reads is gathered whole before the ACK is sent.
                                                          sReceived &= Text.Encoding.ASCII.GetString(buf, 0, ns.Read(buf, 0, buf.Length))
                                                      Loop Until sReceived.Contains(EOM)
                                                      ' An accepting ACK framed like any other message;
                                                      ' its MSA|AA tells the client that the send
                                                      ' succeeded.
                                                      Dim sAck = BOM & "MSH|^~\&|L||||20260101||ACK|1|P|2.3.1" & vbCr & "MSA|AA|1" & vbCr & EOM
                                                      ns.Write(Text.Encoding.ASCII.GetBytes(sAck), 0, sAck.Length)
                                                      ns.Read(buf, 0, buf.Length) ' until the client closes
                                                  End Using
                                              End Sub)
        ackThread.Start()
        Using frm = LoadedClient(CType(listener.LocalEndpoint, IPEndPoint).Port)
            ' Control ID 103 carries the patient. The ID 12345 comes from the 2301^ID OBX, because
            ' PID-3 is empty, and PID-5 "Doe^Jane" is shown as "Doe, Jane".
            Deliver(frm, "103", "PID|1||||Doe^Jane||19800101|F" & vbCr & "OBX|1|ST|2301^ID||12345")
            Assert.Equal("12345 - Doe, Jane Gender: F DOB: 19800101", frm.PatientLabel.Text)
            Deliver(frm, "503", "OBX|1|NM|1^HR||72")
            Assert.Equal("Message Added (1 waiting)", frm.LabelMessageAdded.Text)
            Assert.Single(frm.RTF1.Lines.Where(Function(l) l.Contains("Measurement Message Received")))
            ' Called directly, because the timer's interval was pushed out of reach. It sends the
            ' one waiting ORU; after the ACK, the sent count is 1 and the queue is empty.
            CallMember(frm, "RouterTimer_Tick", frm, EventArgs.Empty)
            Assert.Equal(1, GetMember(frm, "TotalMessagesSent"))
            Assert.Equal(0, CType(GetMember(frm, "WaitingHL7Messages"), IList).Count)
        End Using
        ' Disposing the form closes the client's connection, which ends the listener thread's last
        ' Read; Join then makes sReceived final before it is checked.
        ackThread.Join(5000) : listener.Stop()
        Assert.Contains("|ORU^R01|", sReceived)
        ' The sent ORU carries the ID taken from the OBX as the field just before the name:
        ' "|12345|Doe^Jane".
        Assert.Contains("|12345|Doe^Jane", sReceived)
        Assert.Contains("1^HR||72", sReceived)
    End Sub

    <Fact>
    Public Sub Rules_RequiredMeasurements_CountingMSH10Values_AndThePollingInterval()
        ' Port 1 is passed because nothing in this test is sent.
        Using frm = LoadedClient(1)
            Dim waiting As IList = GetMember(frm, "WaitingHL7Messages")
            Dim status As HL7StatusMessage = GetMember(frm, "MyStatusMessage")
            Deliver(frm, "503", "OBX|1|NM|1^SpO2||98")  ' the required HR is missing
            Deliver(frm, "204", "OBX|1|NM|1^HR||72")    ' 204 is not in the profile's MSH-10 values
            Deliver(frm, "503", "OBX|1|NM|1^HR||-5")    ' a negative reading is no value
            Assert.Equal(0, waiting.Count)
            Assert.False(status.HasRequiredValues)
            Deliver(frm, "503", "OBX|1|NM|1^hr||72")    ' names count without regard to case
            Assert.Equal(1, waiting.Count)
            Deliver(frm, "503", "OBX|1|NM|1^HR||75")    ' within the polling interval: shown, not queued
            Assert.Equal(1, waiting.Count)
            ' The status message still takes the new reading: HR moves from 72 to 75 even though
            ' the queue stays at one.
            Assert.Equal("75", status.OBXValues("HR").OBXStringValue)
        End Using
    End Sub

    <Fact>
    Public Sub Client_ReportsItsStatus_AndClosesOnStop()
        Dim statusServer As New TcpListener(IPAddress.Loopback, 0) : statusServer.Start()
        Dim sStatus As String = ""
        Dim t As New Threading.Thread(Sub()
                                          Using c = statusServer.AcceptTcpClient()
                                              Dim buf(4095) As Byte
                                              sStatus = Text.Encoding.ASCII.GetString(buf, 0, c.GetStream().Read(buf, 0, buf.Length))
                                          End Using
                                      End Sub)
        t.Start()
        ' Not wrapped in Using, because Timer1_Tick is expected to dispose the form itself.
        Dim frm = LoadedClient(1)
        Dim ctl As UltraPortHL7Controller = GetMember(frm, "MyHL7CTL")
        Dim statusSender = ctl.NewSimpleSender(CType(statusServer.LocalEndpoint, IPEndPoint).Port)
        Assert.True(statusSender.Connect(True))
        SetMember(frm, "MyStatusSender", statusSender)
        ' A controller aimed at port 1 that is never started, so it is not running when the timer
        ' checks it.
        SetMember(frm, "MySender", New UPMindRayHL7462.MindRayController("h", "127.0.0.1", 1))
        CallMember(frm, "Timer1_Tick", frm, EventArgs.Empty)
        ' Join before the check, because sStatus is written on the listener thread.
        t.Join(5000) : statusServer.Stop()
        Assert.StartsWith("STATUS|OFFLINE|IDLE|", sStatus)
        Assert.True(frm.IsDisposed) ' a controller that is not running ends the client

        Dim frm2 = LoadedClient(1)
        Dim nPort = FreePort()
        Dim statusListener = ctl.NewSimpleIPListener(nPort, "t", "test")
        SetMember(frm2, "MyNewListener", statusListener)
        Assert.True(statusListener.Start())
        Using c As New TcpClient("127.0.0.1", nPort)
            ' The command is "STOP" immediately followed by the client's command-line value.
            Dim sStop = "STOP" & UltraPortCalviRexClient.ModMain.CLIENTCOMMANDLINE
            c.GetStream().Write(Text.Encoding.ASCII.GetBytes(sStop), 0, sStop.Length)
            Dim dtEnd = Now.AddSeconds(5)
            ' Polls for up to 5 s. Application.DoEvents lets any work waiting on this thread's
            ' message queue run while the loop waits.
            Do Until frm2.IsDisposed OrElse Now > dtEnd
                Threading.Thread.Sleep(50) : Application.DoEvents()
            Loop
        End Using
        statusListener.StopListener("")
        Assert.True(frm2.IsDisposed)
    End Sub

    <Fact>
    Public Sub Client_RefusesAWrongCommandLine_AndEndsWhenTheMonitorDrops()
        Dim frm As New FrmMain
        Record.Exception(Sub() frm.Show()) ' Mono throws ObjectDisposedException when Load closes the form
        Assert.Contains("command line", File.ReadAllText(Folder & "ClientErrorLog.txt"))
        Assert.True(frm.IsDisposed)

        ' This form is never shown; calling the connection-error handler alone logs the drop and
        ' disposes the form.
        Dim frm2 As New FrmMain
        CallMember(frm2, "MySender_MindRayConnectionError", 10054, "The monitor closed the connection.")
        Assert.Contains("CONNECTION DROPPED-Code = 10054", File.ReadAllText(Folder & "ClientErrorLog.txt"))
        Assert.True(frm2.IsDisposed)
    End Sub

    <Fact>
    Public Sub Client_ReplaysTestMessages_ClearsTheTrace_AndLooksForTheDataFolder()
        ' Two messages separated only by the carriage return before each MSH, which is why the
        ' label reports 2.
        File.WriteAllText(Folder & "TestMessages1.hl7",
            "MSH|^~\&|MR||||20260101||ORU^R01|103|P|2.3.1" & vbCr & "PID|1||||Roe^Ann||19700101|F" & vbCr & "OBX|1|ST|2301^ID||777" & vbCr &
            "MSH|^~\&|MR||||20260101||ORU^R01|503|P|2.3.1" & vbCr & "OBX|1|NM|1^HR||66" & vbCr)
        Using frm = LoadedClient(1)
            ' Loading may open a message box, so it runs while ClosingDialogs closes any modal
            ' form.
            ClosingDialogs(Sub() CallMember(frm, "Button5_Click", frm, EventArgs.Empty))
            Assert.Equal("2 simulation messages loaded.", frm.SimuLabel.Text)
            CallMember(frm, "Button6_Click", frm, EventArgs.Empty)
            ' Three ticks are given for two messages; afterwards the patient from 103 and the HR
            ' from 503 are shown, and Button5 is enabled again.
            For i = 1 To 3
                CallMember(frm, "SimuTimer_Tick", frm, EventArgs.Empty)
            Next
            Assert.Equal("777 - Roe, Ann Gender: F DOB: 19700101", frm.PatientLabel.Text)
            ' The value is shown as the name, two spaces, and the reading in brackets.
            Assert.Contains("HR  [66]", frm.ValuesLabel.Text)
            Assert.True(frm.Button5.Enabled)
            Assert.NotEqual("", frm.RTF1.Text)
            CallMember(frm, "Button3_Click", frm, EventArgs.Empty)
            Assert.Equal("", frm.RTF1.Text)
            ' Points the error log at the file read below, so Button4's error lands there.
            UltraPortCalviRexClient.ModMain.ErrorLogFileName = Folder & "ClientErrorLog.txt"
            ' Removing the Data folder makes Button4's path check fail with "Path not found".
            If Directory.Exists(Folder & "Data") Then Directory.Delete(Folder & "Data", True)
            ClosingDialogs(Sub() CallMember(frm, "Button4_Click", frm, EventArgs.Empty))
            Assert.Contains("Path not found: " & Folder & "Data", File.ReadAllText(Folder & "ClientErrorLog.txt"))
        End Using
        File.Delete(Folder & "TestMessages1.hl7")
    End Sub

    <Fact>
    Public Sub ConfigProgram_ShowsErrors_ThenSavesAValidProfile()
        File.Delete(Folder & "MindRayConfig.xml")
        Using frm As New UPMindRayConfig.FrmConfig
            frm.Show()
            ' Three parts, one above 255: an invalid address for the validation step.
            frm.TextIPAddress.Text = "300.1.1"
            frm.NumPort.Value = 0
            ClosingDialogs(Sub() frm.ButtonValidate.PerformClick())
            ' Validation reports all three problems together in LabelStatus rather than stopping
            ' at the first.
            Assert.Contains("API Key file is required", frm.LabelStatus.Text)
            Assert.Contains("Invalid TCP/IP address", frm.LabelStatus.Text)
            Assert.Contains("Invalid MindRay Monitor port #", frm.LabelStatus.Text)
            frm.TextIPAddress.Text = "127.0.0.1"
            frm.NumPort.Value = 4601
            frm.TextKeyFile.Text = "key.xml"
            ' With this row ticked, the saved file holds exactly one ITEM with REQUIRED='True', as
            ' the last assertion checks.
            frm.Measurements.Rows(0)("ISENABLED") = True
            frm.ButtonSave.PerformClick()
            Assert.StartsWith("Saved", frm.LabelStatus.Text)
        End Using
        ' Read after the form is disposed: IPADDRESS sits on the root element and KEYFILE on its
        ' API child.
        Dim saved As New Xml.XmlDocument
        saved.Load(Folder & "MindRayConfig.xml")
        File.Delete(Folder & "MindRayConfig.xml")
        Assert.Equal("127.0.0.1", saved.DocumentElement.GetAttribute("IPADDRESS"))
        Assert.Equal("key.xml", saved.DocumentElement("API").GetAttribute("KEYFILE"))
        Assert.Equal(1, saved.SelectNodes("//ITEM[@REQUIRED='True']").Count)
    End Sub
End Class
