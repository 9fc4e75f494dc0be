Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports UltraPortHL7FW462
Imports Xunit

''' <summary>
''' The EDAN interface: client (003), server panel (006), configuration (007). The tests share the
''' profile EdanConfig.xml and the Data folder beside the programs, so they run one at a time.
''' </summary>
Public Class EdanTests
    ''' <summary>
    ''' Data files are addressed as Folder &amp; "Data/...", so the installation folder is expected
    ''' to end with a separator.
    ''' </summary>
    Private Shared ReadOnly Folder As String = New UltraPortHL7Controller.HL7Utilities().InstallationFolder
    ''' <summary>
    ''' Used only to make HL7Message objects and to give XMLHL7Message its controller.
    ''' </summary>
    Private Shared ReadOnly Ctl As New UltraPortHL7Controller("TEST")
    ' MSH without applications, PID-7 all zeros, an OBX before the OBR (OBX-14 from MSH-7), an OBX after it (from OBR-7).
    Private Const Doc As String = "<ORU_R01><MSH><MSH.7><MSH.7.1>20240102030405</MSH.7.1></MSH.7></MSH>" &
        "<PID><PID.3><PID.3.1>1001</PID.3.1></PID.3><PID.7>00000000</PID.7></PID><PV1/>" &
        "<OBX><OBX.2><OBX.2.1>NM</OBX.2.1></OBX.2><OBX.3><OBX.3.1>HR</OBX.3.1></OBX.3><OBX.5><OBX.5.1>72</OBX.5.1></OBX.5></OBX>" &
        "<OBR><OBR.7><OBR.7.1>20240102030000</OBR.7.1></OBR.7></OBR>" &
        "<OBX><OBX.2><OBX.2.1>NM</OBX.2.1></OBX.2><OBX.3><OBX.3.1>T1</OBX.3.1></OBX.3><OBX.5><OBX.5.1>36.5</OBX.5.1></OBX.5></OBX>" &
        "<OBX><OBX.2><OBX.2.1>NM</OBX.2.1></OBX.2><OBX.3><OBX.3.1>SPO2</OBX.3.1></OBX.3><OBX.5><OBX.5.1>-1</OBX.5.1></OBX.5></OBX></ORU_R01>"

    ''' <summary>
    ''' The args array is handed to Invoke as it is, so ByRef parameters write back into it;
    ''' ProcessCommandMessage's reply is read that way below.
    ''' </summary>
    Private Shared Function CallPrivate(o As Object, name As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(o, args)
    End Function
    Private Shared Sub SetPrivate(o As Object, name As String, value As Object)
        o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(o, value)
    End Sub

    ''' <summary>Saves EdanConfig.xml through the configuration program's profile: HR required (shown as "Heart Rate").</summary>
    Private Shared Sub SaveProfile(monitorPort As Integer, listenerPort As Integer)
        Dim p As New UPEdanConfig.EdanProfile()
        p.IPAddress = "127.0.0.1" : p.PortNumber = monitorPort : p.ListenerPort = listenerPort
        p.SQLAPIKeyFile = "SQLAPIKey.xml" : p.ScrubHL7Measurements = True : p.PollingInterval = 60
        ' HR is the only required row; SPO2 and T1 are wanted but optional.
        Dim t As DataTable = UPEdanConfig.ModMain.BlankMeasurementsTable()
        t.Rows.Add("HR", "Heart Rate", True) : t.Rows.Add("SPO2", "", False) : t.Rows.Add("T1", "", False)
        p.SetListOfMeasurements(t)
        ' LastError is the assertion's message, so a failed save shows why.
        Assert.True(p.SaveConfiguration(True), p.LastError)
    End Sub

    ''' <summary>A monitor that pushes Doc to every connection.</summary>
    Private Shared Function StartMonitor() As TcpListener
        Dim l As New TcpListener(IPAddress.Loopback, 0) : l.Start()
        ' Each connection gets Doc unframed and is closed two seconds later without holding up the
        ' next accept; l.Stop makes AcceptTcpClient throw, which ends the loop through the empty
        ' Catch.
        Task.Run(Sub()
                     Try
                         Do
                             Dim c As TcpClient = l.AcceptTcpClient()
                             Dim b() As Byte = Encoding.UTF8.GetBytes(Doc)
                             c.GetStream().Write(b, 0, b.Length)
                             Task.Delay(2000).ContinueWith(Sub(x) c.Close())
                         Loop
                     Catch ex As Exception
                     End Try
                 End Sub)
        Return l
    End Function

    Private Shared Function PortOf(l As TcpListener) As Integer
        Return CType(l.LocalEndpoint, IPEndPoint).Port
    End Function

    <Fact>
    Public Sub Client_ConvertsTheMonitorsXmlAndWritesBothFiles_OrLogsTheFailure()
        Dim monitor As TcpListener = StartMonitor()
        ' Any listener port other than the monitor's will do, since the configuration rejects
        ' equal ports.
        SaveProfile(PortOf(monitor), PortOf(monitor) + 1)
        ' Deleted first so the later checks see only this run's errors.
        File.Delete(Folder & "Data/ClientErrorLog.txt")
        Dim f As New UPEdanClient.Form1()
        ' The timer's handler is called directly; the checks right after it expect the poll to
        ' have finished before it returned.
        CallPrivate(f, "Timer1_Tick", f, EventArgs.Empty)
        monitor.Stop()
        Assert.False(File.Exists(Folder & "Data/ClientErrorLog.txt"))
        Assert.Equal(Doc, File.ReadAllText(Folder & "Data/LastXMLMessage.xml"))
        Dim h As HL7Message = Ctl.NewHL7Message()
        Assert.True(h.LoadHL7MessageString(File.ReadAllText(Folder & "Data/LastHL7Message.hl7")))
        ' All three OBX segments of Doc survive the conversion.
        Assert.Equal(3, h.SegmentCount("OBX"))

        ' With the monitor stopped the connection fails, and that failure must reach the error
        ' log.
        f = New UPEdanClient.Form1()          ' the monitor is gone now
        CallPrivate(f, "Timer1_Tick", f, EventArgs.Empty)
        Assert.Contains("An error occurred in UltraPortEdanClient.exe", File.ReadAllText(Folder & "Data/ClientErrorLog.txt"))
    End Sub

    <Fact>
    Public Sub XmlToHL7_FillsBlankMSHFieldsAndObservationDates()
        Dim m As New UPEdanClient.XMLHL7Message(Doc, Ctl)
        Assert.True(m.BuildHL7(), m.LastError)
        Dim h As HL7Message = Ctl.NewHL7Message()
        Assert.True(h.LoadHL7MessageString(m.HL7String))
        Assert.Equal("EDAN", h.MSH_SendingApplication)
        Assert.Equal("UltraPort SQL", h.MSH_ReceivingApplication)
        Assert.Equal("ORU^R01^2.3.1", h.MSH_MessageType & "^" & h.MSH_MessageEvent & "^" & h.MSH_HL7Version)
        ' PID-7 of all zeros is left empty.
        Assert.Equal("", h.GetSegment("PID").Field(7).Value)
        Assert.Equal("20240102030405", h.GetSegment("OBX", 1).Field(14).ComponentValue(1))
        Assert.Equal("20240102030000", h.GetSegment("OBX", 2).Field(14).ComponentValue(1))

        ' A root other than ORU_R01, PID before MSH, and text that is not XML are flagged when the
        ' object is made; a bare MSH is accepted there but cannot be built.
        Assert.True(New UPEdanClient.XMLHL7Message("<ADT_A01><MSH/></ADT_A01>", Ctl).IsError)
        Assert.True(New UPEdanClient.XMLHL7Message("<ORU_R01><PID/><MSH/></ORU_R01>", Ctl).IsError)
        Assert.True(New UPEdanClient.XMLHL7Message("not xml", Ctl).IsError)
        Assert.False(New UPEdanClient.XMLHL7Message("<ORU_R01><MSH/></ORU_R01>", Ctl).BuildHL7())
    End Sub

    <Fact>
    Public Sub XmlToHL7_DelimitersInIndentedXml_LeaveOutTheWhitespace()
        ' &amp; becomes & when the XML is read, and the newlines and spaces around both delimiter
        ' values must not reach the HL7 string.
        Dim m As New UPEdanClient.XMLHL7Message(Doc.Replace("<MSH>", "<MSH>" & vbLf & "  <MSH.1>" & vbLf & "    |" & vbLf & "  </MSH.1>" & vbLf & "  <MSH.2> ^~\&amp; </MSH.2>"), Ctl)
        Assert.True(m.BuildHL7(), m.LastError)
        Assert.StartsWith("MSH|^~\&|EDAN|", m.HL7String)
        ' The OBX set ID stays empty here; the server numbers the segments later, as the filter
        ' test shows.
        Assert.Contains(vbCr & "OBX||NM|HR||72|", m.HL7String)
    End Sub

    <Fact>
    Public Sub Server_BehindTheKeyCheck_RunsTheClientAndSendsTheFilteredMessage()
        Dim monitor As TcpListener = StartMonitor()
        Dim sql As New TcpListener(IPAddress.Loopback, 0) : sql.Start()
        Dim received As New List(Of String)
        Task.Run(Sub()
                     Try
                         Do
                             Using c As TcpClient = sql.AcceptTcpClient()
                                 ' Reads until the end character arrives or the peer closes; a
                                 ' read of 0 bytes means a closed connection, which is skipped
                                 ' without an answer.
                                 Dim s As NetworkStream = c.GetStream(), sb As New StringBuilder, b(4095) As Byte, n As Integer
                                 Do
                                     n = s.Read(b, 0, b.Length)
                                     sb.Append(Encoding.ASCII.GetString(b, 0, n))
                                 Loop While n > 0 AndAlso Not sb.ToString.Contains(ChrW(28))
                                 If n = 0 Then Continue Do
                                 ' Each complete message is answered with an AA acknowledgement in
                                 ' the same framing before it is recorded.
                                 Dim ack() As Byte = Encoding.ASCII.GetBytes(ChrW(11) & "MSH|^~\&|SQL||EDAN||1||ACK|1|P|2.3.1" & vbCr & "MSA|AA|1" & vbCr & ChrW(28) & vbCr)
                                 s.Write(ack, 0, ack.Length)
                                 ' Locked because the test thread reads the list while this task
                                 ' adds to it.
                                 SyncLock received : received.Add(sb.ToString) : End SyncLock
                             End Using
                         Loop
                     Catch ex As Exception
                     End Try
                 End Sub)
        SaveProfile(PortOf(monitor), PortOf(sql))
        Dim w As New UltraPortEdanServer.MainWin()
        Dim p As New UltraPortEdanServer.EdanProfile()
        Assert.False(p.VerifyAPIKey())                       ' no key can be made: a run stops here
        ' Behind the check: what StartTheInterface and Load set up after it.
        SetPrivate(w, "MyProfile", p)
        SetPrivate(w, "LastMessageSentFileName", Folder & "Data/LastMessageSent.hl7")
        ' Both files are removed so the watcher and the last-sent file reflect only this run.
        File.Delete(p.HL7FileName) : File.Delete(Folder & "Data/LastMessageSent.hl7")
        Dim watcher As New UltraPortEdanServer.EdanFileInfo(p.HL7FileName)
        SetPrivate(w, "MyHL7Watcher", watcher)
        ' The runner loads the framework from a copy of its own: the client goes beside it, as in the installation folder.
        Dim built As String = Path.GetDirectoryName(New Uri(GetType(EdanTests).Assembly.CodeBase).LocalPath)
        For Each f As String In Directory.GetFiles(built, "*.dll").Concat({Path.Combine(built, "UltraPortEdanClient.exe")})
            ' Files already present are kept, not overwritten.
            If Not File.Exists(Folder & Path.GetFileName(f)) Then File.Copy(f, Folder & Path.GetFileName(f))
        Next
        UltraPortEdanServer.Module1.ClientApplicationFileName = Folder & "UltraPortEdanClient.exe"
        ' Enabled so the interface counts as running; ClientTimer_Tick is still called by hand
        ' below.
        w.ClientTimer.Enabled = True
        Dim till As Date = Now.AddSeconds(30)
        ' Each pass runs one tick and waits 200 ms, for up to 30 seconds, until the fake SQL
        ' listener has recorded a message.
        Do While received.Count = 0 AndAlso Now < till
            CallPrivate(w, "ClientTimer_Tick", w, EventArgs.Empty)
            Thread.Sleep(200)
        Loop
        monitor.Stop() : sql.Stop()
        Assert.Single(received)
        Dim sent As String = File.ReadAllText(Folder & "Data/LastMessageSent.hl7")
        ' HR is sent under its display name and numbered 1; T1, with no display name, keeps its ID
        ' as number 2.
        Assert.Contains("OBX|1|NM|Heart Rate||72", sent)
        Assert.Contains("OBX|2|NM|T1||36.5", sent)
        Assert.DoesNotContain("SPO2", sent)                   ' a negative value is dropped
        ' The saved file's text appears within what the listener received.
        Assert.Contains(sent, received(0))
        ' The watcher no longer reports a change once the message has been sent.
        Assert.False(watcher.IsDirty())

        Assert.True(CBool(CallPrivate(w, "StopTheInterface")))
        Assert.False(w.ClientTimer.Enabled)
    End Sub

    <Fact>
    Public Sub ObxFilter_KeepsWantedNumericReadings_AndNeedsEveryRequiredOne()
        Dim w As New UltraPortEdanServer.MainWin()
        Dim p As New UltraPortEdanServer.EdanProfile()
        ' Only HR (required, shown as Heart Rate) and SPO2 (optional) are wanted; T1 is not in the
        ' list.
        p.ListOfMeasurements.Clear()
        p.ListOfMeasurements.Add("HR", New UltraPortEdanServer.InterfaceMeasurement("HR", "Heart Rate", True))
        p.ListOfMeasurements.Add("SPO2", New UltraPortEdanServer.InterfaceMeasurement("SPO2", False))
        p.ScrubHL7Measurements = True
        SetPrivate(w, "MyProfile", p)
        Dim evaluate = Function(obx As String) As HL7Message
                           Dim m As HL7Message = Ctl.NewHL7Message()
                           ' Each / in obx becomes a segment break.
                           m.LoadHL7MessageString("MSH|^~\&|EDAN||UltraPort SQL||20240102||ORU^R01|1|P|2.3.1" & vbCr & "PID|||1001" & vbCr & obx.Replace("/", vbCr))
                           Return If(CBool(CallPrivate(w, "EvaluateHL7Message", m)), m, Nothing)
                       End Function
        ' Of the six OBX lines, 7 is kept and renamed, 8 is ST, 9 is not a number, 10 is negative,
        ' 11 is not wanted, and 12 matches SPO2 despite its case, so two remain.
        Dim kept As HL7Message = evaluate("OBX|7|NM|HR||72/OBX|8|ST|SPO2||98/OBX|9|NM|SPO2||x/OBX|10|NM|SPO2||-2/OBX|11|NM|T1||36/OBX|12|NM|spo2||97")
        Assert.Equal(2, kept.SegmentCount("OBX"))
        ' Substring(4) skips "OBX|"; set IDs are renumbered from 1, and the lowercase spo2 comes
        ' back as SPO2.
        Assert.Equal("1|NM|Heart Rate||72", kept.GetSegment("OBX", 1).Value.Substring(4))
        Assert.Equal("2|NM|SPO2||97", kept.GetSegment("OBX", 2).Value.Substring(4))
        Assert.Equal(1, kept.SegmentCount("PID"))

        ' A message lacking a required reading, or with nothing wanted at all, is refused and the
        ' helper returns Nothing.
        Assert.Null(evaluate("OBX|1|NM|SPO2||98"))              ' the required HR is missing
        Assert.Null(evaluate("OBX|1|NM|T1||36"))                ' nothing wanted at all
        p.ScrubHL7Measurements = False
        ' With scrubbing off, the unwanted T1 passes through as it was.
        Assert.Equal("T1", evaluate("OBX|1|NM|HR||72/OBX|2|NM|T1||36").GetSegment("OBX", 2).Field(3).Value)
    End Sub

    <Fact>
    Public Sub Api_AnswersWithTheStatusString_AndTakesCommands()
        Dim w As New UltraPortEdanServer.MainWin()
        Assert.StartsWith("STATUS|STOPPED|OFFLINE|0|", CStr(CallPrivate(w, "MakeStatusString")))
        w.ClientTimer.Enabled = True
        ' Enabling ClientTimer alone turns the second field to RUNNING; the fifth field parses as
        ' today's date.
        Dim parts() As String = CStr(CallPrivate(w, "MakeStatusString")).Split("|"c)
        Assert.Equal(5, parts.Length)
        Assert.Equal("RUNNING", parts(1))
        Assert.Equal(Now.Date, CDate(parts(4)).Date)
        ' The reply comes back through args(1), written by the ByRef second parameter.
        Dim args() As Object = {"COMMAND|BOGUS", ""}
        CallPrivate(w, "ProcessCommandMessage", args)
        Assert.Equal("ERROR: Invalid Command [BOGUS ]", args(1))
        ' STOP answers OK and switches the interface off, as the disabled timer shows.
        args = {"COMMAND|STOP", ""}
        CallPrivate(w, "ProcessCommandMessage", args)
        Assert.Equal("OK", args(1))
        Assert.False(w.ClientTimer.Enabled)
    End Sub

    <Fact>
    Public Sub Config_ValidatesThenSavesAndLoadsTheProfile()
        Dim p As New UPEdanConfig.EdanProfile()
        ' Blank fields and a list whose only row is not required, so Validate must fail on all
        ' four points checked below.
        p.IPAddress = "" : p.PortNumber = 0 : p.ListenerPort = 0 : p.SQLAPIKeyFile = ""
        Dim t As DataTable = UPEdanConfig.ModMain.BlankMeasurementsTable()
        t.Rows.Add("hr", "Heart Rate", False)
        p.SetListOfMeasurements(t)
        Assert.False(p.Validate())
        For Each s In {"API Key file is required", "IP address", "cannot be the same", "REQUIRED measurement"}
            Assert.Contains(s, p.LastError)
        Next
        ' Overwrites the shared EdanConfig.xml; a new EdanProfile then reads it back.
        SaveProfile(4601, 62801)
        Dim q As New UPEdanConfig.EdanProfile()
        Assert.Equal("127.0.0.1|4601|62801|60|True", String.Join("|", q.IPAddress, q.PortNumber, q.ListenerPort, q.PollingInterval, q.ScrubHL7Measurements))
        ' Looked up by HR, the key it was saved under, returning the display name.
        Assert.Equal("Heart Rate", q.ListOfMeasurements("HR").DisplayValue)
        Assert.Equal(1, q.RequiredMeasurementCount)
        Assert.True(q.Validate())
    End Sub
End Class
