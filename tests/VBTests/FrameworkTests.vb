Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports UltraPortHL7FW462
Imports Xunit

' The HL7 framework (013 with 014's three newer files).
Public Class FrameworkTests
    ''' <summary>
    ''' Each segment ends with a carriage return and there is no start or end framing. MSH-10 is
    ''' MSG00001, PID-5 has two components, OBX-5 is numeric and OBX-14 is a timestamp. Batches are
    ''' built by concatenating copies and replacing the name or the control ID, so the individual
    ''' messages can be told apart.
    ''' </summary>
    Private Const SampleMessage As String = "MSH|^~\&|SENDAPP|SENDFAC|RECAPP|RECFAC|20240131120000||ORU^R01|MSG00001|P|2.3" & vbCr &
        "PID|1||12345||DOE^JOHN||19800101|M" & vbCr & "OBX|1|NM|HR||72.5|bpm|||||F|||20240131115500" & vbCr
    ''' <summary>
    ''' xUnit creates a new class instance for every test, so each test gets its own controller and
    ''' the objects made from it. HexStringsAndDelimiterDefaults expects this "TEST" controller to
    ''' report no valid licence and no EULA agreement.
    ''' </summary>
    Private ReadOnly Ctl As New UltraPortHL7Controller("TEST")

    Private Shared Function FreePort() As Integer
        ' Binding port 0 makes the OS assign a free loopback port. The number is read and the
        ' listener stopped, so the caller can bind that port next.
        ' ClosedPortFailsForSenderAndRouter relies on nothing listening on it afterwards.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim n As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return n
    End Function
    Private Shared Function NewFolder() As String
        ' The GUID in "N" format gives a 32-hex-digit name without hyphens, so every call gets its
        ' own empty folder.
        Dim s As String = Path.Combine(Path.GetTempPath(), "fwtest-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(s)
        Return s
    End Function
    Private Shared Function ReadSome(s As NetworkStream) As String
        ' The 5000 ms timeout makes a silent peer raise an IOException instead of hanging the
        ' test.
        s.ReadTimeout = 5000
        Dim b(4095) As Byte
        ' This is a single Read of up to 4096 bytes, decoded with the system default encoding. It
        ' returns only what that first read delivered, so a reply split across packets can come
        ' back partial. A peer that has closed gives 0 bytes and therefore "". Callers that need a
        ' whole frame must loop, as the peer in RouterReadsAnAckWhoseEndMarkerArrivesInTwoPieces
        ' does.
        Return Text.Encoding.Default.GetString(b, 0, s.Read(b, 0, b.Length))
    End Function
    ' A listener that answers each HL7 message with the ACK ListenerMessage builds for it.
    Private Function StartAckListener(nPort As Integer) As SimpleIPListener
        Dim oListener As SimpleIPListener = Ctl.NewSimpleIPListener(nPort, "t1", "ack")
        ' A new ListenerMessage parses each received frame. The built ACK goes back through the
        ' ByRef reply, which the listener writes to the client, as the "ECHO:" and "GOT:" tests
        ' show.
        AddHandler oListener.DataArrival, Sub(id As String, data As String, ByRef reply As String)
                                              Dim lm As New ListenerMessage()
                                              lm.PopulateAcknowledgment(data)
                                              reply = lm.BuildThisAcknowledgement()
                                          End Sub
        ' LastError is passed as the assertion message, so a failed Start reports its reason.
        Assert.True(oListener.Start(), oListener.LastError)
        Return oListener
    End Function

    <Fact>
    Public Sub FileAnalysisKeepsTheFirstMessagesAndNamesAMissingFile()
        Dim strFile As String = Path.Combine(NewFolder(), "batch")
        ' The file has three messages and no extension. The second differs in PID-5 and the third
        ' in MSH-10.
        File.WriteAllText(strFile, SampleMessage & SampleMessage.Replace("DOE^JOHN", "ROE^RICHARD") & SampleMessage.Replace("MSG00001", "MSG00003"))
        Dim oAnalyzer As HL7FileAnalyzer = Ctl.NewHL7FileAnalyzer
        ' With the cap at 2, FileMessageCount is 2 rather than 3, and the MSG00003 message is not
        ' loaded.
        oAnalyzer.MaximumNumberOfMessagesToLoad = 2
        Assert.Equal(HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError, oAnalyzer.AnalyzeHL7File(strFile))
        Assert.False(oAnalyzer.IsBusy)
        ' A file name without a dot gives an empty extension rather than an error.
        Assert.Equal("", oAnalyzer.SourceFileExtension)
        Assert.Equal(2, oAnalyzer.FileMessageCount)
        ' GetHL7MessageString is 1-based: index 2 is the second message, the one with the replaced
        ' name.
        Assert.Contains("ROE^RICHARD", oAnalyzer.GetHL7MessageString(2))
        ' A missing path is reported through the returned error code, not by an exception.
        Assert.Equal(HL7FileAnalyzer.EHFA_ErrorType.EHFA_FileAccessError, oAnalyzer.AnalyzeHL7File(strFile & "-missing"))
    End Sub

    <Fact>
    Public Sub SegmentEditsAddNothingAndRefusedOnesChangeNothing()
        Dim m As HL7Message = Ctl.NewHL7Message
        Assert.True(m.LoadHL7MessageString(SampleMessage))
        ' The sample already ends at MSH-12 (the last of its 12 pipe-separated items). The setter
        ' must therefore overwrite that field in place, and the field count stays 12.
        m.MSH_HL7Version = "2.5"
        Assert.Equal(12, m.GetSegment("MSH").FieldCount)
        Assert.Equal("2.5", m.MSH_HL7Version)
        Dim pid As HL7Segment = m.GetSegment("PID")
        ' A name containing a non-alphanumeric character is refused, and the segment keeps its
        ' name.
        pid.SegmentName = "P-D"
        Assert.Equal("PID", pid.SegmentName)
        ' PID-5 has only one instance, so removing instance 1 is refused and the value is
        ' unchanged.
        pid.Field(5).RemoveInstance(1)
        Assert.Equal("DOE^JOHN", pid.Field(5).Value)
        ' Assigning Value re-parses the whole segment. "PID|1||67890" splits into PID-1 "1", an
        ' empty PID-2 and PID-3 "67890".
        pid.Value = "PID|1||67890"
        Assert.Equal("67890", pid.Field(3).Value)
    End Sub

    <Fact>
    Public Sub FileMaintenanceStoppedBeforeItsRunDeletesNothingUntilStartedAgain()
        Dim strFolder As String = NewFolder()
        Dim strOld As String = Path.Combine(strFolder, "old.log")
        File.WriteAllText(strOld, "x")
        ' Backdating by 5 hours puts the file past the 2-hour minimum set below, so it qualifies
        ' for deletion.
        File.SetLastWriteTime(strOld, Now.AddHours(-5))
        Dim fm As UPFileMaintenance = Ctl.NewFileMaintenanceObject
        ' Behind the licence check: the object as a valid licence leaves it.
        fm.MyHL7Controller = Ctl
        fm.MinimumFileAgeInHours = 2
        Assert.True(fm.AddFolderAndFileExtension(strFolder, "log"), fm.LastError)
        Dim oDone As New ManualResetEvent(False)
        ' The parameters are ignored; the handler only signals that a run finished.
        AddHandler fm.MaintenanceCompleted, Sub(f As String, n As Integer, ByRef c As Boolean) oDone.Set()
        Assert.True(fm.StartMaintenance())
        ' Stopping straight after starting must cancel the pending run. No completion arrives
        ' within 2.5 s, and the file survives.
        Assert.True(fm.StopMaintenance())
        Assert.False(oDone.WaitOne(2500))
        Assert.True(File.Exists(strOld))
        ' Starting again schedules a fresh run, which finishes within 10 s and removes the old
        ' file.
        Assert.True(fm.StartMaintenance())
        Assert.True(oDone.WaitOne(10000))
        Assert.False(File.Exists(strOld))
    End Sub

    <Fact>
    Public Sub ParseChangeAndWriteBack()
        Dim m As HL7Message = Ctl.NewHL7Message
        Assert.True(m.LoadHL7MessageString(SampleMessage))
        Assert.Equal("ORU", m.MSH_MessageType)
        Assert.Equal("MSG00001", m.MSH_MessageControlID)
        Dim pid As HL7Segment = m.GetSegment("PID")
        ' ComponentValue is 1-based: component 1 of PID-5 is the surname.
        Assert.Equal("DOE", pid.Field(5).ComponentValue(1))
        ' Setting a single component rewrites the field's value, which then appears in the
        ' serialized m.Value.
        pid.Field(5).ComponentValue(2) = "JANE"
        m.MSH_MessageControlID = "MSG00002"
        Dim m2 As HL7Message = Ctl.NewHL7Message
        ' Re-parsing m.Value into a second message shows that the edits reached the serialized
        ' text, not only the object state.
        Assert.True(m2.LoadHL7MessageString(m.Value))
        Assert.Equal("DOE^JANE", m2.GetSegment("PID").Field(5).Value)
        Assert.Equal("MSG00002", m2.MSH_MessageControlID)
        Assert.Equal(3, m2(""))
    End Sub

    <Theory>
    <InlineData("AA", "")>
    <InlineData("AE", "Unknown patient")>
    <InlineData("AR", "Rejected")>
    Public Sub AcknowledgementCarriesCodeTextAndControlID(strCode As String, strText As String)
        Dim lm As New ListenerMessage()
        ' The message is framed with BOM and EOM exactly as the listener receives it.
        lm.ThisHL7Message = Ctl.BOM & SampleMessage & Ctl.EOM
        ' The first argument is left empty. Code and text are passed explicitly, and for AA the
        ' text is expected to come back empty.
        Assert.True(lm.PopulateAcknowledgment("", strCode, strText))
        ' The returned string is not needed here. ListenerHL7Message reads the built
        ' acknowledgement from lm itself.
        lm.BuildThisAcknowledgement()
        Dim oAck As New ListenerHL7Message(Ctl, lm)
        Assert.Equal(strCode, oAck.AcknowledgementType)
        Assert.Equal(strText, oAck.AcknowledgementErrorMessage)
        ' MSA-2 echoes the received MSH-10, which ties the ACK to the message it answers.
        Assert.Equal("MSG00001", oAck.HL7Acknowledgement.GetSegment("MSA").Field(2).Value)
        Assert.Equal("ACK", oAck.HL7Acknowledgement.MSH_MessageType)
        Assert.Equal("MSG00001", oAck.HL7MessageReceived.MSH_MessageControlID)
    End Sub

    <Fact>
    Public Sub ListenerGreetsAndAnswersAClient()
        Dim nPort As Integer = FreePort()
        Dim oListener As SimpleIPListener = Ctl.NewSimpleIPListener(nPort, "t1", "echo")
        Dim nConnections As Integer = 0
        ' n is the listener's connection count. The ByRef initial string is sent as soon as the
        ' connection is accepted, so the client's first read returns "HELLO" before it writes
        ' anything.
        AddHandler oListener.ConnectionAccepted, Sub(id As String, n As Integer, sock As String, ByRef initial As String)
                                                     nConnections = n
                                                     initial = "HELLO"
                                                 End Sub
        AddHandler oListener.DataArrival, Sub(id As String, data As String, ByRef reply As String) reply = "ECHO:" & data
        Assert.True(oListener.Start(), oListener.LastError)
        Try
            Assert.Equal(SimpleIPListener.IPListenerState.ISListen, oListener.ListenerState)
            Using c As New TcpClient("127.0.0.1", nPort)
                Dim s As NetworkStream = c.GetStream
                Assert.Equal("HELLO", ReadSome(s))
                ' The four bytes of "PING" are sent with no HL7 framing. The listener passes the
                ' raw data to DataArrival, and the reply comes back on the same stream.
                s.Write(Text.Encoding.Default.GetBytes("PING"), 0, 4)
                Assert.Equal("ECHO:PING", ReadSome(s))
            End Using
            ' This is checked after the Using block disposes the client. The handler has already
            ' run at accept time.
            Assert.Equal(1, nConnections)
        Finally
            ' Stopping in Finally releases the port even when an assertion above fails.
            oListener.StopListener("")
        End Try
        Assert.Equal(SimpleIPListener.IPListenerState.Stopped, oListener.ListenerState)
    End Sub

    <Fact>
    Public Sub SenderSendsAndRaisesTheReply()
        Dim nPort As Integer = FreePort()
        Dim oListener As SimpleIPListener = Ctl.NewSimpleIPListener(nPort, "t1", "echo")
        AddHandler oListener.DataArrival, Sub(id As String, data As String, ByRef reply As String) reply = "GOT:" & data
        Assert.True(oListener.Start(), oListener.LastError)
        Try
            Dim oSender As SimpleSender = Ctl.NewSimpleSender(nPort)
            Dim strReply As String = ""
            Dim oDone As New ManualResetEvent(False)
            ' The reply arrives through this event rather than being returned by SendData, so the
            ' test blocks on oDone for up to 5 s.
            AddHandler oSender.DataArrived, Sub(r As String, data As String, p As Integer, ip As String)
                                                strReply = data
                                                oDone.Set()
                                            End Sub
            Assert.True(oSender.Connect(), oSender.LastError)
            Assert.True(oSender.SendData("STATUS"), oSender.LastError)
            Assert.True(oDone.WaitOne(5000))
            Assert.Equal("GOT:STATUS", strReply)
            ' After Disconnect, IsConnected must report False.
            oSender.Disconnect()
            Assert.False(oSender.IsConnected)
        Finally
            oListener.StopListener("")
        End Try
    End Sub

    <Fact>
    Public Sub RouterDeliversAndReadsTheAck()
        Dim nPort As Integer = FreePort()
        Dim oListener As SimpleIPListener = StartAckListener(nPort)
        Try
            Dim oRouter As HL7Router = Ctl.NewHL7Router
            Dim m As HL7Message = Ctl.NewHL7Message
            m.LoadHL7MessageString(SampleMessage)
            ' The destination is set on the message itself, and the router takes it from there.
            m.SendToIPAddress = "127.0.0.1"
            m.SendToPortNumber = nPort
            ' By the time SendHL7Message returns, the delivery and acknowledgement flags are
            ' already set. The call therefore completes after the ACK has been read back.
            Assert.True(oRouter.SendHL7Message(m), oRouter.LastError)
            Assert.True(m.MessageWasDelivered)
            Assert.True(m.AcknowledgementWasReceived)
            Assert.Equal("AA", m.AcknowledgementReceivedType)
            ' TestConnection only opens a connection to the running listener and reports whether
            ' it succeeded.
            Assert.True(oRouter.TestConnection("127.0.0.1", nPort))
        Finally
            oListener.StopListener("")
        End Try
    End Sub

    <Fact>
    Public Sub XmlSavedAndReadBack()
        Dim strFile As String = Path.Combine(NewFolder(), "settings.xml")
        Dim x As HTXML = Ctl.NewHTXMLDocument
        Assert.True(x.OpenFromString("<PROFILES></PROFILES>"))
        x.SetAttribute(x.GetRootElement, "LOGLEVEL", "2")
        ' The child is given as markup and then returned as an element, so attributes can be set
        ' on it directly.
        Dim oChild As Xml.XmlElement = x.XMLAddChildNode(x.GetRootElement, "<PROFILE/>", -1)
        x.SetAttribute(oChild, "PORT", "5000")
        Assert.True(x.Save(strFile, True))
        ' A plain New HTXML, not one from the controller, is enough to read the saved file back.
        Dim y As New HTXML
        Assert.True(y.OpenFromFile(strFile, True))
        ' The third argument is used only when the attribute is absent. LOGLEVEL exists, so "2"
        ' wins over "1", while MISSING below yields "dflt".
        Assert.Equal("2", y.GetAttribute(y.GetRootElement, "LOGLEVEL", "1"))
        Dim lst As List(Of Xml.XmlElement) = y.GetChildElements(y.GetRootElement)
        Assert.Single(lst)
        Assert.Equal("5000", y.GetAttribute(lst(0), "PORT"))
        Assert.Equal("dflt", y.GetAttribute(lst(0), "MISSING", "dflt"))
        Assert.False(y.Save(strFile, False))
    End Sub

    <Fact>
    Public Sub SplitCountAndMatchMessagesInAFile()
        Dim strFile As String = Path.Combine(NewFolder(), "batch.hl7")
        File.WriteAllText(strFile, SampleMessage & SampleMessage.Replace("DOE^JOHN", "ROE^RICHARD") & SampleMessage.Replace("MSG00001", "MSG00003"))
        Dim oInfo As New UPFileInformation(strFile)
        ' The three concatenated messages are split at their MSH segments into a count of 3.
        Assert.Equal(3, oInfo.CountHL7MessagesInFile(Ctl))
        ' GetHL7Messages returns a zero-based list, so index 1 is the second message. The
        ' analyzer's GetHL7MessageString, by contrast, is 1-based.
        Assert.Equal("ROE", oInfo.GetHL7Messages(Ctl)(1).GetSegment("PID").Field(5).ComponentValue(1))
        Dim oAnalyzer As HL7FileAnalyzer = Ctl.NewHL7FileAnalyzer
        Assert.Equal(HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError, oAnalyzer.AnalyzeHL7File(strFile))
        ' PID-5 beginning with the first message's surname matches the first and third messages
        ' only, because the second had its name replaced. The results keep file order.
        Dim lst As List(Of HL7Message) = oAnalyzer.GetMatchingHL7Messages(New HL7MatchingEngine("PID", 5, HL7SearchOperatorENUM.HL7Search_BeginsWith, "DOE"))
        Assert.Equal({"MSG00001", "MSG00003"}, lst.Select(Function(x) x.MSH_MessageControlID).ToArray)
        ' Characters of more than one byte in the file's encoding, or bytes the system's does not read.
        For Each enc As Text.Encoding In {New Text.UTF8Encoding(False), Text.Encoding.GetEncoding(28591)}
            ' Each encoding gets its own file, named with the WebName suffix. Each file holds two
            ' messages, the first with accented characters in PID-5.
            File.WriteAllText(strFile & enc.WebName, SampleMessage.Replace("DOE^JOHN", "MÜLLER^JOSÉ") & SampleMessage.Replace("MSG00001", "MSG00002"), enc)
            Assert.Equal(HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError, oAnalyzer.AnalyzeHL7File(strFile & enc.WebName))
            ' The second message must still start at "MSH|". Multi-byte or unmapped characters in
            ' the first message must not shift the split point.
            Assert.StartsWith("MSH|", oAnalyzer.GetHL7MessageString(2))
        Next
    End Sub

    <Fact>
    Public Sub FieldAsDateAndNumber()
        Dim m As HL7Message = Ctl.NewHL7Message
        m.LoadHL7MessageString(SampleMessage)
        Dim oObx As HL7Segment = m.GetSegment("OBX")
        ' Component(1) returns a converter object, and its NumericValue holds the parsed 72.5.
        Assert.Equal(72.5, oObx.Field(5).Component(1).NumericValue.NumericValue)
        ' OBX-14 is read to the second. PID-7 below has only a date, which gives midnight.
        Assert.Equal(New Date(2024, 1, 31, 11, 55, 0), oObx.Field(14).Component(1).DateValue.Datevalue)
        Assert.Equal(New Date(1980, 1, 1), m.GetSegment("PID").Field(7).Component(1).DateValue.Datevalue)
    End Sub

    <Theory>
    <InlineData("2024", "20240101000000", True)>
    <InlineData("202401311230-0500", "20240131123000", True)>
    <InlineData("20240131123045.25+0100", "20240131123045", True)>
    <InlineData("2024013", "00010101000000", False)>
    <InlineData("20241399", "00010101000000", False)>
    Public Sub HL7DateConverterReadsEveryPrecision(strTS As String, strLong As String, blnOK As Boolean)
        ' The rows show the rules. Missing month, day and time parts are filled with 01, 01 and
        ' zeros. A UTC offset such as -0500 is dropped, not applied, so hour 12 stays 12.
        ' Fractional seconds are truncated. A seven-digit value and month 13 fail, and the long
        ' string is then the minimum date formatted as yyyyMMddHHmmss.
        Dim c As New HL7DateConverter(strTS)
        Assert.Equal(blnOK, c.Converted)
        Assert.Equal(strLong, c.HL7LongDateTimeString)
    End Sub

    <Fact>
    Public Sub HL7NumberConverterRejectsText()
        ' A trailing letter makes conversion fail. Surrounding spaces are accepted, as " -3.25 "
        ' gives -3.25.
        Assert.False(New HL7NumberConverter("12a").Converted)
        Assert.Equal(-3.25, New HL7NumberConverter(" -3.25 ").NumericValue)
    End Sub

    <Fact>
    Public Sub PollFolderAndWatchFile()
        Dim strFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(strFolder, "a.hl7"), SampleMessage)
        File.WriteAllText(Path.Combine(strFolder, "b.txt"), "x")
        Dim oFolder As New UPFolderInformation(strFolder)
        ' Extensions are given without the dot. b.txt is filtered out and only a.hl7 is returned.
        Dim lst As List(Of UPFileInformation) = oFolder.PollFolderForFiles(New List(Of String) From {"hl7"})
        Assert.Single(lst)
        Assert.Equal("hl7", lst(0).FileExtension)
        Dim strWatched As String = Path.Combine(strFolder, "b.txt")
        Dim oWatcher As New UPFileWatcher(strWatched)
        Dim blnModified As Boolean = False
        AddHandler oWatcher.FileModified, Sub(f As UPFileInformation, ByRef reset As Boolean)
                                              blnModified = True
                                              reset = True
                                          End Sub
        ' The append happens after the watcher was created and before monitoring starts, so
        ' StartMonitor sees a change at once. blnModified is already True when StopMonitor
        ' returns, without any waiting.
        File.AppendAllText(strWatched, "more")
        Assert.True(oWatcher.StartMonitor())
        oWatcher.StopMonitor()
        Assert.True(blnModified)
        ' 5 bytes is the size after the append ("x" plus "more"), not the single byte the file had
        ' when the watcher was made.
        Assert.Equal(5L, oWatcher.InitialFileSize)
    End Sub

    <Fact>
    Public Sub FileMaintenanceRefusedWithoutLicenceThenPurgesOldFiles()
        Dim strFolder As String = NewFolder()
        Dim fm As UPFileMaintenance = Ctl.NewFileMaintenanceObject
        ' Before the controller is assigned, the call is refused. The same folder and list succeed
        ' below once it is set.
        Assert.False(fm.AddFolderAndFileExtension(strFolder, "log,xml"))
        ' Behind the licence check: the object as a valid licence leaves it.
        fm.MyHL7Controller = Ctl
        ' Only old.log meets both conditions: an old enough date and a listed extension. new.log
        ' is too recent and old.txt has an unlisted extension.
        For Each strName As String In {"old.log", "new.log", "old.txt"}
            File.WriteAllText(Path.Combine(strFolder, strName), "x")
            If strName.StartsWith("old") Then File.SetLastWriteTime(Path.Combine(strFolder, strName), Now.AddHours(-5))
        Next
        fm.MinimumFileAgeInHours = 2
        ' The extensions are given as a comma-separated list.
        Assert.True(fm.AddFolderAndFileExtension(strFolder, "log,xml"), fm.LastError)
        Dim oDone As New ManualResetEvent(False)
        ' Starting at -1 distinguishes "event never raised" from a count of zero.
        Dim nPurged As Integer = -1
        AddHandler fm.MaintenanceCompleted, Sub(f As String, n As Integer, ByRef c As Boolean)
                                                nPurged = n
                                                oDone.Set()
                                            End Sub
        fm.StartMaintenance()
        Assert.True(oDone.WaitOne(10000))
        Assert.Equal(1, nPurged)
        Assert.False(File.Exists(Path.Combine(strFolder, "old.log")))
        Assert.True(File.Exists(Path.Combine(strFolder, "new.log")))
        Assert.True(File.Exists(Path.Combine(strFolder, "old.txt")))
    End Sub

    <Fact>
    Public Sub ServiceControlReportsTheMissingServiceManager()
        Dim sc As UPServiceController = Ctl.NewServiceController("UPSQLHL7Listener4")
        Assert.Equal("UPSQLHL7Listener4", sc.ServiceName)
        ' When the service cannot be controlled, StartService returns False and leaves a reason in
        ' LastError. StopService fails too, and the state stays Unknown.
        Assert.False(sc.StartService())
        Assert.NotEqual("", sc.LastError)
        Assert.False(sc.StopService())
        Assert.Equal(UPServiceController.UPServiceStateEnum.Unknown, sc.ServiceState)
    End Sub

    <Fact>
    Public Sub DnsRandomDataAndSequence()
        Dim dns As New UltraPortDNSLookup
        ' localhost resolves, and the resolved address is exposed through IPAddressString.
        Assert.True(dns.HostNameExists("localhost"))
        Assert.StartsWith("127.", dns.IPAddressString)
        ' ".invalid" is a reserved top-level domain that does not resolve.
        Assert.False(dns.HostNameExists("no-such-host.invalid"))
        ' The pattern is three, two and four digits separated by hyphens, each group starting with
        ' a non-zero digit.
        Assert.Matches("^[1-9]\d{2}-[1-9]\d-[1-9]\d{3}$", Ctl.RandomData.RandomSSN)
        Assert.NotEqual("", Ctl.RandomData.RandomLastName)
        Assert.InRange(Ctl.Utilities.RandomInteger(3, 4), 3, 4)
        Dim seq As New UltraPortThreadSafeSequence(1, 3)
        ' Starting at 1 with 3 as the top, the values are 2 and then 3. The next call comes back
        ' to 2 rather than going past 3.
        Assert.Equal({2, 3, 2}, {seq.NextValue, seq.NextValue, seq.NextValue})
    End Sub

    <Fact>
    Public Sub MalformedMessageIsRefused()
        Dim m As HL7Message = Ctl.NewHL7Message
        ' A message without an MSH segment is refused. LastError says so, and Value is left empty.
        Assert.False(m.LoadHL7MessageString("PID|1||12345"))
        Assert.Contains("no MSH", m.LastError)
        Assert.Equal("", m.Value)
    End Sub

    <Fact>
    Public Sub ClosedPortFailsForSenderAndRouter()
        Dim nPort As Integer = FreePort()
        Dim oSender As SimpleSender = Ctl.NewSimpleSender("127.0.0.1", nPort)
        ' SendData is called without Connect, on a port nothing listens on. It fails and leaves a
        ' reason in LastError.
        Assert.False(oSender.SendData("X"))
        Assert.NotEqual("", oSender.LastError)
        Dim oRouter As HL7Router = Ctl.NewHL7Router
        ' Both overloads fail against the closed port: the one taking only a port and the one with
        ' an address.
        Assert.False(oRouter.TestConnection(nPort))
        Assert.False(oRouter.TestConnection("127.0.0.1", nPort))
        Assert.NotEqual("", oRouter.LastError)
        Dim m As HL7Message = Ctl.NewHL7Message
        m.LoadHL7MessageString(SampleMessage)
        ' Only the port is set. With nothing listening, the send fails and the message is not
        ' marked delivered.
        m.SendToPortNumber = nPort
        Assert.False(oRouter.SendHL7Message(m))
        Assert.False(m.MessageWasDelivered)
    End Sub

    <Fact>
    Public Sub InvalidPortOrAddressIsRefused()
        Dim oRouter As HL7Router = Ctl.NewHL7Router
        ' 300 is out of range for an octet, so the address is rejected before any connection
        ' attempt.
        Assert.False(oRouter.TestConnection("300.1.1.1", 80))
        Assert.Contains("Invalid TCP/IP Address", oRouter.LastError)
        ' 70000 is above the largest TCP port, 65535.
        Assert.False(oRouter.TestConnection("127.0.0.1", 70000))
        Assert.False(oRouter.PortNumberIsValid("abc"))
        ' Three octets are not a complete IPv4 address.
        Assert.False(Ctl.Utilities.ValidTCPIPAddress("10.0.0"))
        ' Port 0 is refused by Start. The OS-assigned port trick used in FreePort is therefore not
        ' available through this listener.
        Dim oListener As SimpleIPListener = Ctl.NewSimpleIPListener(0, "t1", "bad")
        Assert.False(oListener.Start())
        Assert.Contains("Invalid port number", oListener.LastError)
        Dim nPort As Integer = FreePort()
        Dim oFirst As SimpleIPListener = Ctl.NewSimpleIPListener(nPort, "t1", "first")
        Assert.True(oFirst.Start())
        Try
            Dim oSecond As SimpleIPListener = Ctl.NewSimpleIPListener(nPort, "t2", "second")
            ' A second listener on a port already held by the first cannot bind, and Start reports
            ' "Unable to listen".
            Assert.False(oSecond.Start())
            Assert.Contains("Unable to listen", oSecond.LastError)
        Finally
            oFirst.StopListener("")
        End Try
    End Sub

    <Fact>
    Public Sub HexStringsAndDelimiterDefaults()
        Dim u As New UltraPortHL7Controller.HL7Utilities
        ' The framing characters are hex-encoded with the given separator. BOM is the single byte
        ' 0B, and EOM is 1C followed by a carriage return.
        Assert.Equal("0B", u.ToAsciiHexString(Ctl.BOM, "-"))
        Assert.Equal("1C-0D", u.ToAsciiHexString(Ctl.EOM, "-"))
        ' FromAsciiHexString with the same separator reverses the encoding back to the end marker.
        Assert.Equal(u.ANSIEOM, u.FromAsciiHexString("1C-0D", "-"))
        ' The delimiters are concatenated in the order field, component, subcomponent, escape,
        ' repeat.
        Assert.Equal("|^&\~", Ctl.FieldDelimiter & Ctl.ComponentDelimiter & Ctl.SubComponentDelimiter & Ctl.EscapeDelimiter & Ctl.RepeatDelimiter)
        Assert.False(Ctl.LicenseIsValid)
        Assert.False(Ctl.IAgreeToTheEULA)
    End Sub

    <Fact>
    Public Sub RouterReadsAnAckWhoseEndMarkerArrivesInTwoPieces()
        ' A raw TcpListener is used instead of SimpleIPListener so the test controls exactly where
        ' the ACK's writes break.
        Dim oServer As New TcpListener(IPAddress.Loopback, 0)
        oServer.Start()
        Dim nPort As Integer = CType(oServer.LocalEndpoint, IPEndPoint).Port
        Dim oPeer As Tasks.Task = Tasks.Task.Run(
            Sub()
                Using c As TcpClient = oServer.AcceptTcpClient()
                    Dim s As NetworkStream = c.GetStream
                    Dim strIn As String = ""
                    ' The peer keeps reading until the routed message's full end marker has
                    ' arrived, so it never answers a partial message.
                    Do Until strIn.Contains(Ctl.EOM)
                        strIn &= ReadSome(s)
                    Loop
                    Dim b() As Byte = Text.Encoding.Default.GetBytes(Ctl.BOM & "MSH|^~\&|RECAPP|RECFAC|SENDAPP|SENDFAC|20240131120001||ACK|ACK00001|P|2.3" & vbCr & "MSA|AA|MSG00001" & vbCr & Ctl.EOM)
                    ' All bytes but the last are written first, then the final carriage return of
                    ' the end marker 200 ms later. The router must keep reading until the marker
                    ' is complete.
                    s.Write(b, 0, b.Length - 1)
                    Thread.Sleep(200)
                    s.Write(b, b.Length - 1, 1)
                    ' The pause keeps the connection open after the last byte, so closing it does
                    ' not race the router's read.
                    Thread.Sleep(500)
                End Using
            End Sub)
        Try
            Dim oRouter As HL7Router = Ctl.NewHL7Router
            Dim m As HL7Message = Ctl.NewHL7Message
            m.LoadHL7MessageString(SampleMessage)
            m.SendToIPAddress = "127.0.0.1"
            m.SendToPortNumber = nPort
            Assert.True(oRouter.SendHL7Message(m), oRouter.LastError)
            Assert.True(m.AcknowledgementWasReceived)
            Assert.Equal("AA", m.AcknowledgementReceivedType)
            ' Waiting on the task makes an exception thrown in the peer fail the test as well.
            Assert.True(oPeer.Wait(5000))
        Finally
            oServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub OneSegmentMessageWithoutMessageTypeIsAcknowledged()
        Dim lm As New ListenerMessage()
        ' MSH-9 is empty and there is no carriage return before EOM, so the message is a single
        ' MSH segment with no type.
        lm.ThisHL7Message = Ctl.BOM & "MSH|^~\&|SENDAPP|SENDFAC|RECAPP|RECFAC|20240131120000|||MSG00009|P|2.3" & Ctl.EOM
        ' Even without arguments or a message type, an acknowledgement is populated, and its MSA-2
        ' still comes from MSH-10.
        Assert.True(lm.PopulateAcknowledgment())
        lm.BuildThisAcknowledgement()
        Dim oAck As New ListenerHL7Message(Ctl, lm)
        Assert.Equal("MSG00009", oAck.HL7Acknowledgement.GetSegment("MSA").Field(2).Value)
    End Sub
End Class
