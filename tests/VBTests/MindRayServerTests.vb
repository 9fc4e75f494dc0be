Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports MindRayTORDENEX472
Imports UltraPortCalviRexServer
Imports UltraPortHL7FW462
Imports Xunit

''' <summary>
''' The MindRay server panel (005) and the interface control library (011). The panel's handlers are
''' private, so the tests call them by name, as the form's events would.
''' </summary>
Public Class MindRayServerTests
    ''' <summary>
    ''' Only non-public instance members, so Run reaches the panel's private and protected handlers
    ''' and overrides, not its public ones.
    ''' </summary>
    Private Const NP As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Private Shared Function Run(o As Object, name As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(name, NP).Invoke(o, args)
    End Function

    <Fact>
    Public Sub StatusMessagesDriveTheStatusBar()
        Using w As New MainWin
            Dim lbl = w.TSLabelStatusMsg
            ' The fields are STATUS, state, mode, time and count. This ONLINE message gives
            ' "RUNNING as of ... - 42 HL7 sent" in blue, while the OFFLINE one below starts with
            ' "Offline as of".
            Run(w, "ProcessStatusMessage", "STATUS|ONLINE|RUNNING|2026-01-01 10:00:00|42|")
            Assert.StartsWith("RUNNING as of", lbl.Text)
            Assert.EndsWith("- 42 HL7 sent", lbl.Text)
            Assert.Equal(Color.Blue, lbl.ForeColor)
            Run(w, "ProcessStatusMessage", "STATUS|OFFLINE|IDLE|x|7|")
            Assert.StartsWith("Offline as of", lbl.Text)
            ' Too few fields: the exception text is shown in red.
            Run(w, "ProcessStatusMessage", "STATUS|ONLINE")
            Assert.DoesNotContain("HL7 sent", lbl.Text)
            Assert.Equal(Color.Red, lbl.ForeColor)
            ' 20 s of silence with no client process: the timer reports OFFLINE and zeroes the count.
            w.GetType().GetField("LastStatusMessage", NP).SetValue(w, Now.AddSeconds(-20))
            ' Sender is Nothing; the handler is expected to act on LastStatusMessage alone.
            Run(w, "AppTimer_Tick", Nothing, EventArgs.Empty)
            Assert.StartsWith("OFFLINE as of", lbl.Text)
            Assert.EndsWith("- 0 HL7 sent", lbl.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ApiPortAnswersStatusAndCommands()
        Dim ctl As New UltraPortHL7Controller("")
        Using w As New MainWin
            ' The panel's two listeners, on free ports instead of 59032 and 59033.
            Dim api = ctl.NewSimpleIPListener(59132, "t1", "API")
            Dim cmd = ctl.NewSimpleIPListener(59133, "t2", "mindray")
            ' The listeners are set through the panel's non-public properties, so the panel
            ' answers on these test ports.
            w.GetType().GetProperty("MyAPIListener", NP).SetValue(w, api)
            w.GetType().GetProperty("MyNewListener", NP).SetValue(w, cmd)
            Assert.True(api.Start() AndAlso cmd.Start())
            Try
                ' The API port answers on connect without any message; the empty send argument
                ' makes Exchange return that first reply.
                Assert.StartsWith("STATUS|STOPPED|OFFLINE|0|", Exchange(ctl, 59132, Nothing))
                ' Note the space inside the brackets after BOGUS in the expected reply.
                Assert.Equal("ERROR: Invalid Command [BOGUS ]", Exchange(ctl, 59133, "COMMAND|BOGUS"))
                ' A command with no second field still gets an ERROR reply.
                Assert.StartsWith("ERROR: ", Exchange(ctl, 59133, "COMMAND"))
            Finally
                ' Stopping in Finally frees both ports even when an assertion above fails.
                api.StopListener("")
                cmd.StopListener("")
            End Try
        End Using
    End Sub

    ''' <summary>Connects as 011 does and returns the first reply (to the send, if any).</summary>
    Private Shared Function Exchange(ctl As UltraPortHL7Controller, port As Integer, msg As String) As String
        Dim reply As String = Nothing
        Dim s As SimpleSender = ctl.NewSimpleSender(port)
        ' Each arriving block overwrites reply, so the latest data wins.
        AddHandler s.DataArrived, Sub(id, data, p, ip) reply = data
        Assert.True(s.Connect(True))
        If msg IsNot Nothing Then
            ' Waits 300 ms after connecting, then clears reply, so a reply sent on connect is
            ' dropped and only the answer to msg is returned.
            ctl.Utilities.BlockAndWaitFor(300)
            reply = Nothing
            Assert.True(s.SendData(msg))
        End If
        ' Polls for up to 5 s in 50 ms steps; on timeout, Nothing is returned and the caller's
        ' assertion fails.
        Dim until As DateTime = Now.AddSeconds(5)
        Do While reply Is Nothing AndAlso Now < until
            ctl.Utilities.BlockAndWaitFor(50)
        Loop
        s.Disconnect()
        Return reply
    End Function

    <Fact>
    Public Sub PanelDragsAndKeepsItsDockPosition()
        Using w As New MainWin
            w.Location = New Point(100, 100)
            Run(w, "InitializeDrag")
            Dim drag = Sub()
                           ' A press at (10,10) and a move to (30,25) shift the window by (20,15):
                           ' from (100,100) to (120,115).
                           Run(w, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
                           Run(w, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 30, 25, 0))
                           Run(w, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 30, 25, 0))
                       End Sub
            drag()
            Assert.Equal(New Point(120, 115), w.Location)
            ' After this call, the same drag leaves the location at (120,115).
            Run(w, "AlternateDragEnabled", w)
            drag()
            Assert.Equal(New Point(120, 115), w.Location)

            w.TSComboDOCK.SelectedIndex = 4
            ' The dock index saved here is read back as 4 by GetDOCKSetting.
            Run(w, "SaveServerSettings")
            Assert.Equal(4, CInt(Run(w, "GetDOCKSetting")))
        End Using
    End Sub

    <Fact>
    Public Sub ControllerChecksTheInterfaceFolder()
        Assert.Contains("Invalid MindRay interface folder", New TORDENEXMindRayController(" ").LastError)
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mrctl" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Try
            Assert.Contains("Server interface application not installed", New TORDENEXMindRayController(dir).LastError)
            ' Empty files are enough: only the three program names are needed for
            ' InterfaceIsRunnable.
            For Each f In {"UltraPortCalviRexServer", "UltraPortCalviRexClient", "UPMindRayConfig"}
                IO.File.WriteAllText(IO.Path.Combine(dir, f & ".exe"), "")
            Next
            Dim c As New TORDENEXMindRayController(dir)
            Assert.True(c.InterfaceIsRunnable)
            ' Fails because the folder holds no MindRayConfig.xml.
            Assert.False(c.LaunchMindRayServer(True, True))
            Assert.Contains("has not been configured", c.LastError)
            Assert.False(c.StartHL7Interface())
            Assert.Contains("Server is not running", c.LastError)
            ' UpdateStatus succeeds even with no server, reporting an UNKNOWN client and the error
            ' in the status text.
            Assert.True(c.UpdateStatus())
            Dim st = c.GetStatus()
            Assert.Equal("UNKNOWN", st.ClientState)
            Assert.Contains("ERROR: Server application is not running", st.StatusMessageString)
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ProfileKeepsTheControllersErrorAndReloadsItsFile()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "mrprof" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Try
            ' Writes a full MindRayConfig.xml whose MSH10 list and ITEM elements vary per call;
            ' MSHVALUES is a comma-separated list, as in "503,204".
            Dim writeConfig = Sub(sMsh10 As String, sItems As String)
                                  IO.File.WriteAllText(IO.Path.Combine(dir, "MindRayConfig.xml"),
                                      "<UltraPortCalviRex IPADDRESS=""127.0.0.1"" PORT=""4601"" LISTENERPORT=""62801"" INTERVAL=""10"" RAWOUTPUT=""False"" INTERIMFILES=""False"" INTERIMFOLDER="""">" &
                                      "<API KEYFILE=""key.xml"" /><MSH10 MSHVALUES=""" & sMsh10 & """ /><MEASUREMENTS>" & sItems & "</MEASUREMENTS></UltraPortCalviRex>")
                              End Sub
            writeConfig("503,204", "<ITEM VALUE=""HR"" REQUIRED=""True"" />")
            ' The folder holds the configuration but not the programs.
            Dim p As New MindRayProfile(New TORDENEXMindRayController(dir))
            Assert.True(p.HasError)
            Assert.Contains("Server interface application not installed", p.LastError)
            Assert.Equal(1, p.RequiredMeasurementCount)
            writeConfig("503", "<ITEM VALUE=""HR"" REQUIRED=""False"" /><ITEM VALUE=""SpO2"" REQUIRED=""True"" />")
            ' LoadData rereads the file: items keep their file order, IsRequired follows REQUIRED,
            ' and only "503" remains.
            p.LoadData()
            Assert.Equal({"HR", "SpO2"}, p.GetMeasurementsList().Select(Function(m) m.MeasurementName))
            Assert.Equal({False, True}, p.GetMeasurementsList().Select(Function(m) m.IsRequired))
            Assert.Equal({"503"}, p.MSH10Values)
        Finally
            IO.Directory.Delete(dir, True)
        End Try
    End Sub
End Class
