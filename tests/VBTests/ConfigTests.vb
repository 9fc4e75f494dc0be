Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports HL7SQL_ListenerConfig
Imports UltraPortHL7FW462
Imports Xunit

''' <summary>The listener configuration program (010): its windows as a user drives them (run under xvfb-run).</summary>
Public Class ConfigTests

    ''' <summary>Points the program at a new, empty profiles file in a folder of its own.</summary>
    Private Shared Function UseNewProfilesFile() As String
        ' A new GUID-named folder per call keeps each test's profiles file apart from every other
        ' run.
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "ConfigTests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        Dim strFile As String = Path.Combine(strFolder, "HL7SQL.Listener.Profiles.xml")
        ' The windows under test work on this shared object, so each test replaces it first; the
        ' assertions then reload the file through a fresh ListenerProfiles to see what was saved.
        ListenerEXMain.MyListenerProfiles = New ListenerProfiles(strFile)
        Return strFile
    End Function

    ''' <summary>Creates a profile in frmEditProfile, as File -> New Listener Profile does, and returns its ID.</summary>
    Private Shared Function CreateProfile(strName As String, intPort As Integer, Optional intInstance As Integer = 1) As String
        Using frm As New frmEditProfile
            ' Showing the form runs its Load handler before the fields are filled in.
            frm.Show()
            frm.txtProfileName.Text = strName
            frm.nudPort.Value = intPort
            ' Instances are numbered from 1 in the combo's order, so instance N is index N - 1.
            frm.cboServiceInstance.SelectedIndex = intInstance - 1
            frm.OK_Button.PerformClick()
            ' Asserted here so a form that refuses the values fails at creation instead of at a
            ' later lookup.
            Assert.Equal(DialogResult.OK, frm.DialogResult)
            Return frm.ProfileID
        End Using
    End Function

    <Fact>
    Public Sub ProfilesAreCreatedEditedAndDeletedInTheProfilesFile()
        Dim strFile As String = UseNewProfilesFile()
        Dim strID As String = CreateProfile("ADT Feed", 6661)
        CreateProfile("RIS Feed", 6662)
        ' Setting ProfileID before Show makes the form open the saved profile, which the name
        ' check confirms.
        Using frm As New frmEditProfile With {.ProfileID = strID}
            frm.Show()
            Assert.Equal("ADT Feed", frm.txtProfileName.Text)
            frm.nudPort.Value = 7001
            frm.chkEnabled.Checked = False
            frm.OK_Button.PerformClick()
        End Using
        Dim oSaved As New ListenerProfiles(strFile)
        Assert.Equal(2, oSaved.ProfilesCount)
        ' The default member at 0 is expected to be 1 here, with one of the two profiles disabled;
        ' after Disable All in MultiProfileToolsChangeEveryProfile it is expected to be 0.
        Assert.Equal(1, oSaved(0))
        Assert.Equal(7001, oSaved.GetProfileByGUID(strID).HL7PortNumber)
        ' The second profile created gets the short name rp2 and a default end-of-message string
        ' in the same form frmChooseAscii returns.
        Assert.Equal("rp2", oSaved.GetProfileByName("RIS Feed").ProfileShortName)
        Assert.Equal("1C-0D", oSaved.GetProfileByName("RIS Feed").EOMString)
        ' Deleted as the grid's Delete button does it.
        With ListenerEXMain.MyListenerProfiles
            Assert.True(.DeleteAProfile(.GetProfileByGUID(strID)))
            Assert.True(.SaveSettingsToFile(""))
        End With
        ' Single fails unless exactly one profile is left in the reloaded file.
        Assert.Equal("RIS Feed", New ListenerProfiles(strFile).GetAllProfiles.Single.ProfileName)
    End Sub

    <Fact>
    Public Sub GlobalSettingsAreSavedToTheProfilesFile()
        Dim strFile As String = UseNewProfilesFile()
        ' The traffic folder does not exist yet; the last assertion checks that saving the
        ' settings created it.
        Dim strTraffic As String = Path.Combine(Path.GetDirectoryName(strFile), "traffic")
        Using frm As New frmGlobalSettings
            frm.Show()
            frm.chkKeepTrafficLog.Checked = True
            frm.txtTrafficLogFolder.Text = strTraffic
            frm.chkSaveAcks.Checked = True
            frm.nudKeepLogs.Value = 7
            frm.cboLogLevel.SelectedIndex = 2
            frm.cboPriority.SelectedIndex = 1
            frm.OK_Button.PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
        Dim oSaved As New ListenerProfiles(strFile)
        Assert.True(oSaved.KeepTrafficLog AndAlso oSaved.SaveAcks)
        ' The folder comes back with a backslash appended, whatever this system's separator is.
        Assert.Equal(strTraffic & "\", oSaved.TrafficLogFolder)
        ' The combo indexes are stored as they stand: log level index 2 is saved as 2 and priority
        ' index 1 as 1.
        Assert.Equal({7, 2, 1}, {oSaved.KeepLogsForDays, oSaved.LogLevel, oSaved.IntProcessPriority})
        Assert.True(Directory.Exists(strTraffic))
    End Sub

    <Fact>
    Public Sub MshRulesAndDelimitersChosenAreTheOnesTheListenerApplies()
        Dim strRules As String
        Using frm As New frmMSHValidation With {.ProfileName = "ADT Feed"}
            frm.Show()
            frm.RadioButton3.Checked = True          ' MSH.3 required, in the list
            ' Items added here form the list that RadioButton3's rule checks MSH.3 against.
            frm.ComboBox1.Items.AddRange({"LAB", "RIS"})
            frm.RadioButton19.Checked = True         ' MSH.7 required
            frm.Button9.PerformClick()
            strRules = frm.ValidationXML
        End Using
        Dim oController As New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE)
        For Each strApp As String In {"lab", "XYZ"}
            ' The message is framed with the same start and end characters passed to
            ' FromReceivedMessage, so the parser sees one whole message.
            Dim oMsg As ListenerHL7Message = ListenerHL7Message.FromReceivedMessage(oController,
                ChrW(11) & "MSH|^~\&|" & strApp & "|HOSP|UP|SQL|20240101120000||ADT^A01|CTRL1|P|2.3" & vbCr & ChrW(28) & vbCr, ChrW(11), ChrW(28) & vbCr, vbCr, False, 0)
            Dim oEvaluator As New MSHSegmentEvaluator(strRules)
            ' lab passes although the list holds LAB, so the match ignores case; XYZ fails and the
            ' message is marked for an AR acknowledgement with the reason.
            Assert.Equal(strApp = "lab", oEvaluator.EvaluateMSH(oMsg))
            If strApp = "XYZ" Then Assert.Equal({"AR", "Invalid Sending Application"}, {oMsg.AcknowledgementType, oMsg.AcknowledgementErrorMessage})
        Next
        ' The delimiters: one character added to the chosen ones.
        Using frm As New frmChooseAscii With {.strAscii = "1C"}
            frm.Show()
            ' Node 13 is expected to add 0D after the existing 1C, joined by a hyphen.
            frm.TVFrom.SelectedNode = frm.TVFrom.Nodes(13)
            frm.btnADD.PerformClick()
            frm.OK_Button.PerformClick()
            Assert.Equal("1C-0D", frm.strAscii)
        End Using
    End Sub

    <Fact>
    Public Sub MultiProfileToolsChangeEveryProfile()
        Dim strFile As String = UseNewProfilesFile()
        CreateProfile("B Feed", 6002)
        ' B is created first and A second, yet numbering from 7000 is expected to give A 7000 and
        ' B 7001, so the ports follow name order rather than creation order.
        CreateProfile("A Feed", 6001)
        Using frm As New frmMultiPortTools
            frm.Show()
            frm.btnDisableAll.PerformClick()
            frm.nudFirstPort.Value = 7000
            frm.btnNumberPorts.PerformClick()
            ' Index 2 is instance 3, which every saved profile must then carry.
            frm.cboInstance.SelectedIndex = 2
            frm.btnSetInstance.PerformClick()
            frm.OK_Button.PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
        Dim oSaved As New ListenerProfiles(strFile)
        Assert.Equal(0, oSaved(0))
        Assert.Equal(7000, oSaved.GetProfileByName("A Feed").HL7PortNumber)
        Assert.Equal(7001, oSaved.GetProfileByName("B Feed").HL7PortNumber)
        Assert.All(oSaved.GetAllProfiles, Sub(p) Assert.Equal(3, p.ServiceInstance))
    End Sub

    <Fact>
    Public Sub TheReportPrintsPageByPage()
        Dim oReport As New RTFBuilder
        For i As Integer = 1 To 200
            oReport.AddLine("[Profile " & i.ToString & "] Enabled HL7 Port #: " & (6000 + i).ToString)
        Next
        Using frm As New FrmPrintRTF With {.MyRTFToPrint = oReport.RTF}
            frm.Show()
            ' The private PrintPage handler is called directly, with a bitmap's Graphics in place
            ' of a printer's.
            Dim oPrintPage As MethodInfo = GetType(FrmPrintRTF).GetMethod("PrintDocument1_PrintPage", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim intPages As Integer = 0
            Using bmp As New Bitmap(850, 1100), g As Graphics = Graphics.FromImage(bmp)
                Dim e As PrintPageEventArgs
                Do
                    ' A fresh PrintPageEventArgs for each page starts with HasMorePages False, so
                    ' only the handler's own setting keeps the loop going.
                    e = New PrintPageEventArgs(g, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 850, 1100), Nothing)
                    oPrintPage.Invoke(frm, {frm.PrintDocument1, e})
                    intPages += 1
                Loop While e.HasMorePages AndAlso intPages < 50
            End Using
            ' The loop's cap of 50 stops a handler that never clears HasMorePages; this range
            ' fails at that cap and also if all 200 lines fit on one page.
            Assert.InRange(intPages, 2, 49)
        End Using
    End Sub

    <Fact>
    Public Sub RunLocallyCountsTheMessagesAndTracesThem()
        UseNewProfilesFile()
        ' Port 0 lets the system pick a free port, which is released again so the listener under
        ' test can bind it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim intPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim p As New ListenerProfile With {.ProfileShortName = "rp1", .ProfileID = "P1", .ProfileName = "ADT Feed", .IsEnabled = True,
            .HL7PortNumber = intPort, .BOMString = "0B", .EOMString = "1C-0D", .SOMString = "0D", .AckType = WaitForAckTypeEnum.enAlways}
        Using frm As New frmRunLocally With {.MyProfilesToRun = New List(Of ListenerProfile) From {p}, .ParentFormObject = New FrmMain}
            frm.Show()
            frm.ToolStripButton1.PerformClick()
            Dim strAck As String = ""
            Using c As New TcpClient("127.0.0.1", intPort)
                Threading.Thread.Sleep(100)
                Dim b() As Byte = Encoding.ASCII.GetBytes(ChrW(11) & "MSH|^~\&|LAB|HOSP|UP|SQL|20240101120000||ADT^A01|CTRL1|P|2.3" & vbCr & ChrW(28) & vbCr)
                c.GetStream.Write(b, 0, b.Length)
                ' The listener's events reach the window through its message loop.
                Dim tEnd As Date = Now.AddSeconds(12)
                ' Ends once the acknowledgement is complete and the grid counts one received
                ' message, or after 12 seconds.
                Do While Now < tEnd AndAlso Not (strAck.EndsWith(ChrW(28) & vbCr) AndAlso frm.DG1.Rows(0).Cells("colReceived").Value.ToString = "1")
                    Application.DoEvents()
                    ' Only bytes already available are read, so the loop keeps pumping messages
                    ' instead of blocking on the socket; the send buffer is reused for them.
                    If c.GetStream.DataAvailable Then strAck &= Encoding.ASCII.GetString(b, 0, c.GetStream.Read(b, 0, b.Length))
                    Threading.Thread.Sleep(20)
                Loop
            End Using
            frm.ToolStripButton2.PerformClick()
            ' The acknowledgement carries the control ID CTRL1 from the message's MSH-10.
            Assert.Contains("MSA|AR|CTRL1|", strAck)
            Assert.Equal({"1", "1"}, {frm.DG1.Rows(0).Cells("colReceived").Value.ToString, frm.DG1.Rows(0).Cells("colACKSSent").Value.ToString})
            Assert.Contains("Received Message, MessageID= CTRL1 ACK TYPE= AR", frm.RTF1.Text)
            ' Disposed here because the test created it for ParentFormObject.
            frm.ParentFormObject.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub TheServiceTabShowsTheInstancesToInstall()
        UseNewProfilesFile()
        ' The profile goes to instance 4; the tree's fourth node holds the line for its one
        ' enabled listener.
        CreateProfile("ADT Feed", 6001, 4)
        Using frm As New FrmMain
            frm.Show()
            Assert.Equal(1, frm.DG1.RowCount)
            frm.TabControl1.SelectedIndex = 1
            Assert.Equal("Service Instance 1 (Not Installed)", frm.TVServices.Nodes(0).Text)
            Assert.Equal("1 enabled listeners. Service needs to be installed", frm.TVServices.Nodes(3).Nodes(0).Text)
            Assert.True(frm.btnInstallServices.Enabled)
            ' Nothing is installed yet, so only the install button is enabled.
            Assert.False(frm.btnRemoveServices.Enabled OrElse frm.btnStartService.Enabled)
        End Using
    End Sub
End Class
