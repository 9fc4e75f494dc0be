Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports MySql.Data.MySqlClient
Imports SchemaEngineAPI
Imports System.Text
Imports UltraPortHL7FW462
Imports UPSQLHL7Listener4
Imports Xunit

''' <summary>The HL7-to-SQL listener (004): TCPIPListeners as the service runs it, and its rules.</summary>
Public Class ListenerTests
    ''' <summary>
    ''' The start character 11 and the end pair 28 plus carriage return match the profiles'
    ''' BOMString "0B" and EOMString "1C-0D".
    ''' </summary>
    Private Const MSG As String = ChrW(11) & "MSH|^~\&|LAB|HOSP|UP|SQL|20240101120000||ORU^R01|CTRL1|P|2.3" & vbCr & "PID|1||12345" & vbCr & ChrW(28) & vbCr

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim n As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return n
    End Function

    Private Shared Function NewProfile(Optional ackType As Integer = ListenerEXMain.WaitForAckTypeEnum.enAlways) As ListenerProfile
        ' The key file does not exist, so no key can be read. Messages are therefore answered with
        ' the key's refusal (AR) unless a test changes the ACK options.
        Return New ListenerProfile With {.ProfileShortName = "rp1", .ProfileID = "P1", .ServiceInstance = 4, .IsEnabled = True,
            .HL7PortNumber = FreePort(), .AckType = ackType, .BOMString = "0B", .EOMString = "1C-0D", .SOMString = "0D",
            .APIKeyFile = "no-such-key.xml"}
    End Function

    ''' <summary>Sends the chunks (one write each) and reads what comes back within the wait.</summary>
    Private Shared Function SendAndRead(nPort As Integer, ParamArray chunks() As String) As String
        Using c As New TcpClient("127.0.0.1", nPort)
            Dim s As NetworkStream = c.GetStream()
            ' Each chunk is then written separately, 150 ms apart, so the listener tends to see
            ' them as separate reads. The framing test depends on this.
            Threading.Thread.Sleep(100) ' the framework's socket starts reading before its handlers are attached
            For Each chunk As String In chunks
                Dim b() As Byte = Encoding.Default.GetBytes(chunk)
                s.Write(b, 0, b.Length)
                Threading.Thread.Sleep(150)
            Next
            Dim sb As New StringBuilder, buf(4095) As Byte
            ' The first reply may take up to 2 s. After each piece arrives, the deadline shrinks
            ' to 300 ms of quiet, so the loop ends soon after the last data.
            Dim tEnd As Date = Now.AddSeconds(2)
            Do While Now < tEnd
                If s.DataAvailable Then
                    sb.Append(Encoding.Default.GetString(buf, 0, s.Read(buf, 0, buf.Length)))
                    tEnd = Now.AddMilliseconds(300)
                Else
                    Threading.Thread.Sleep(20)
                End If
            Loop
            ' If nothing arrives within 2 s the result is "", and the enNever case relies on that.
            Return sb.ToString()
        End Using
    End Function

    Private Shared Function Run(p As ListenerProfile, ParamArray chunks() As String) As String
        ' Each call gets a fresh set of listeners with a single profile, built the way the service
        ' builds them.
        Dim oListeners As New TCPIPListeners(New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE), New List(Of ListenerProfile) From {p})
        Assert.True(oListeners.StartAllListeners(), oListeners.LastError)
        Try
            Return SendAndRead(p.HL7PortNumber, chunks)
        Finally
            ' Stopping in Finally frees the port even when sending or reading fails.
            oListeners.StopAllListeners()
        End Try
    End Function

    <Fact>
    Public Sub Service_ReadsProfiles_ListensOnInstance4_AcksWithKeyRefusal_CountsAndLogs_ThenStops()
        Dim nPort As Integer = FreePort()
        Dim strFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "HL7SQL.Listener.Profiles.xml")
        IO.File.WriteAllText(strFile, "<LISTENERPROFILES KEEPTRAFFICLOG=""True"" TRAFFICLOGFOLDER=""" & IO.Path.GetTempPath() & """>" &
            "<PROFILE PROFILEID=""P4"" PROFILEENABLED=""True"" SHORTNAME=""rp4"" SERVICEINSTANCE=""4"" HL7PORTNUMBER=""" & nPort & """ ACKTYPE=""1"" APIKEYFILE=""no-such-key.xml""/>" &
            "<PROFILE PROFILEID=""P1"" PROFILEENABLED=""True"" SHORTNAME=""rp1"" SERVICEINSTANCE=""1"" HL7PORTNUMBER=""" & FreePort() & """/></LISTENERPROFILES>")
        Dim oProfiles As New ListenerProfiles(strFile)
        ' Only the instance-4 profile counts; the other profile belongs to instance 1.
        Assert.Equal(1, oProfiles.NumberOfEnabled(4))
        Assert.Equal(2, oProfiles(0))
        Dim p As ListenerProfile = oProfiles.GetEnabledProfiles(4)(0)
        ' Deleting any log from an earlier run makes the line count below reflect only this test.
        ' File.Delete does not throw when the file is missing.
        IO.File.Delete(p.Stats_LogFileName)
        Dim oListeners As New TCPIPListeners(New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE), oProfiles.GetEnabledProfiles(4))
        Assert.True(oListeners.StartAllListeners(), oListeners.LastError)
        Assert.Equal("Listening", oListeners.GetDisplayStatus("rp4"))
        ' No key can be read here: the message is answered with the key's refusal, MSA-2 = MSH-10.
        Dim strAck As String = SendAndRead(nPort, MSG)
        ' The ACK's MSH swaps the sending and receiving application and facility pairs.
        Assert.StartsWith(ChrW(11) & "MSH|^~\&|UP|SQL|LAB|HOSP|", strAck)
        Assert.Contains(vbCr & "MSA|AR|CTRL1|The UltraPort SQL Engine API is not runnable.", strAck)
        Assert.EndsWith(ChrW(28) & vbCr, strAck)
        ' The keep-alive is acknowledged without an import.
        Dim strKeepAlive As String = SendAndRead(nPort, MSG.Replace("CTRL1", ListenerEXMain.TESTMESSAGEHANDLE))
        Assert.Contains("MSA|AA|" & ListenerEXMain.TESTMESSAGEHANDLE & "|Hello World Back!", strKeepAlive)
        ' The keep-alive is counted as a message and an ACK too, and each message writes one line
        ' to the stats log.
        Assert.Equal(2, oListeners.GetMessagesCount("rp4"))
        Assert.Equal(2, oListeners.GetAcksCount("rp4"))
        Assert.Equal(2, IO.File.ReadAllLines(p.Stats_LogFileName).Length)
        Assert.True(oListeners.StopAllListeners())
        Assert.False(oListeners.Running)
        ' Once the listeners are stopped the port is closed, so a connection attempt raises
        ' SocketException.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", nPort).Close())
    End Sub

    <Fact>
    Public Sub AckTypes_Never_Sends_Nothing_Automatic_Sends_And_Options_Shape_The_Ack()
        ' With enNever no reply arrives within the wait, so the read returns "".
        Assert.Equal("", Run(NewProfile(ListenerEXMain.WaitForAckTypeEnum.enNever), MSG))
        Dim p As ListenerProfile = NewProfile(ListenerEXMain.WaitForAckTypeEnum.enAutomatic)
        p.UseMSH10InACK = 1
        p.UseMsgEventInNak = True
        p.UseCACEAcks = True
        Dim strAck As String = Run(p, MSG)
        ' The original event R01 is carried into the ACK's MSH-9, with MSH-10, processing ID and
        ' version following.
        Assert.Contains("|ACK^R01|CTRL1|P|2.3", strAck)
        ' With UseCACEAcks on, the refusal is sent as CR instead of AR.
        Assert.Contains("MSA|CR|CTRL1|", strAck)
    End Sub

    <Fact>
    Public Sub Framing_SplitAcrossReads_And_TwoInOneRead()
        ' The message is split at character 20 across two writes and must still produce exactly
        ' one ACK. The length difference divided by 4, the length of "MSA|", counts the MSA
        ' segments.
        Dim strAck As String = Run(NewProfile(), MSG.Substring(0, 20), MSG.Substring(20))
        Assert.Equal(1, (strAck.Length - strAck.Replace("MSA|", "").Length) \ 4)
        ' Two messages in a single write must be answered separately, one ACK per control ID.
        strAck = Run(NewProfile(), MSG & MSG.Replace("CTRL1", "CTRL2"))
        Assert.Contains("MSA|AR|CTRL1|", strAck)
        Assert.Contains("MSA|AR|CTRL2|", strAck)
    End Sub

    Private Shared Function ValidationXML(field As Integer, vtype As Integer, vlist As String) As String
        Dim sb As New StringBuilder("<MSHVALIDATION>")
        ' Eleven rules cover MSH-3 to MSH-13 (FIELD = i + 3). Only index field gets the tested
        ' type and list; the others get VTYPE 0 with an empty list. "Rule n" in MSG is what
        ' appears in MSA-3 when that rule fails.
        For i As Integer = 0 To 10
            If i = field Then
                sb.Append("<F VTYPE=""" & vtype & """ FIELD=""" & (i + 3) & """ VLIST=""" & vlist & """ MSG=""Rule " & i & """/>")
            Else
                sb.Append("<F VTYPE=""0"" FIELD=""" & (i + 3) & """ VLIST="""" MSG=""""/>")
            End If
        Next
        Return sb.Append("</MSHVALIDATION>").ToString()
    End Function

    ''' <summary>
    ''' The rows show the rule types. VTYPE 1 fails the empty MSH-8. VTYPE 2 fails when MSH-3,
    ''' "LAB", is not in the §-separated list. VTYPE 3 fails when it is in the list.
    ''' </summary>
    <Theory>
    <InlineData(5, 1, "", True)>
    <InlineData(0, 2, "LAB§LAB2", False)>
    <InlineData(0, 2, "OTHER", True)>
    <InlineData(0, 3, "LAB", True)>
    <InlineData(0, 3, "OTHER", False)>
    Public Sub MSHRules_Required_InList_NotInList(field As Integer, vtype As Integer, vlist As String, blnFails As Boolean)
        Dim p As ListenerProfile = NewProfile()
        p.MSHValidation = True
        p.MSHValidationXML = ValidationXML(field, vtype, vlist)
        Dim strAck As String = Run(p, MSG)
        If blnFails Then
            Assert.Contains("MSA|AR|CTRL1|Rule " & field, strAck)
        Else
            Assert.DoesNotContain("|Rule ", strAck)
        End If
        ' With CA and CE codes on, the same failing rule is reported as CE.
        p.UseCACEAcks = True
        If blnFails Then Assert.Contains("MSA|CE|CTRL1|Rule " & field, Run(p, MSG))
    End Sub

    Private Const AnyMember As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private Shared Function Env(strName As String) As String
        ' An unset variable becomes "", so the connection string can still be built and any
        ' failure shows up when the connection is opened.
        Return If(Environment.GetEnvironmentVariable(strName), "")
    End Function
    ''' <summary>Sets properties (any setter) or fields by name: name, value, name, value...</summary>
    Private Shared Sub SetMembers(o As Object, ParamArray nv() As Object)
        ' Arguments come in name and value pairs, hence the step of 2. A property is used when it
        ' has any setter, private ones included; otherwise the field of that name is set.
        For i As Integer = 0 To nv.Length - 1 Step 2
            Dim p As PropertyInfo = o.GetType().GetProperty(nv(i), AnyMember)
            If p IsNot Nothing AndAlso p.GetSetMethod(True) IsNot Nothing Then p.SetValue(o, nv(i + 1)) Else o.GetType().GetField(nv(i), AnyMember).SetValue(o, nv(i + 1))
        Next
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub Import_BehindTheKeyCheck_IntoMariaDB_ThroughTheListener(platform As Integer)
        ' The prefix differs per theory row, so the two platforms' tables do not collide.
        Dim prefix As String = "T4P" & platform
        Using c As New MySqlConnection($"server={Env("UPTEST_DB_HOST")};port={Env("UPTEST_DB_PORT")};database={Env("UPTEST_DB_NAME")};uid={Env("UPTEST_DB_USER")};pwd={Env("UPTEST_DB_PASSWORD")}")
            c.Open()
            ' The schema script is found next to the assembly that defines SQLSchemaAPIKey.
            ' CodeBase is a URI, which is converted to a local path.
            Dim strScript As String = IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(UltraPortMySQLObjects.SQLSchemaAPIKey).Assembly.CodeBase).LocalPath), "UltraPortMySQLSchema.sql"))
            ' Tables from an earlier run are dropped first. The script is then run with every
            ' "HL7_" replaced by the prefix.
            Call New MySqlCommand("DROP TABLE IF EXISTS " & prefix & "_HL7Data, " & prefix & "_MessageAcks, " & prefix & "_MessageManifest, " & prefix & "_Segment_MSH_A, " & prefix & "_Segment_PID_A", c).ExecuteNonQuery()
            Call New MySqlCommand(strScript.Replace("HL7_", prefix & "_"), c).ExecuteNonQuery()
        ' No key can be made: the reader and the platform's key are put in the state a valid key gives.
        Dim oController As New UltraPortHL7Controller(ListenerEXMain.ACTIVATIONHANDLE)
        Dim reader As New APIKeyReader("<SQLAPI/>", oController)
        SetMembers(reader, "ProfileXML", "<PROFILE SCHEMATYPE=""" & platform & """ SCHEMAPREFIX=""" & prefix & """ AUTOTRAIN=""True""/>", "APIKeyValue", "<SQLAPI/>", "SchemaType", platform)
        Dim db As New clsAnyDatabaseConnection(reader)
        ' The connection's private MyAPIs field holds one key per platform. CObj gives both
        ' branches of If the common type Object.
        Dim apis As UltraPortAPIs = GetType(clsAnyDatabaseConnection).GetField("MyAPIs", AnyMember).GetValue(db)
        Dim key As Object = If(platform = 1, CObj(apis.My1Key), apis.My2Key)
        SetMembers(key, "APIKeyValue", "<SQLAPI/>", "CreatedOn", Now, "CheckCreatedOnDateStart", Now.AddDays(-1), "SchemaType", platform,
                   "SchemaPrefix", prefix, "AllowAPIToAlterSchema", True, "AutoTrain", True, "HL7VendorName", "Test", "HL7VendorVersion", "2.3",
                   "MessageACKSTableName", prefix & "_MessageACKS", "SchemaMasterTableName", prefix & "_SchemaMaster",
                   "MessageManifestTableName", prefix & "_MessageManifest", "HL7DataTableName", prefix & "_HL7Data", "MessageErrorsTableName", prefix & "_MessageErrors")
        ' Platform 1 connects directly to the server and port, and platform 2 through an ODBC DSN.
        ' Each branch marks the APIs runnable and builds the connector only after the key's
        ' members are set, so the connector sees them.
        If platform = 1 Then
            SetMembers(key, "ServerName", Env("UPTEST_DB_HOST"), "DatabaseName", Env("UPTEST_DB_NAME"), "SQLUserID", Env("UPTEST_DB_USER"), "SQLPassword", Env("UPTEST_DB_PASSWORD"),
                       "SpecifyPortNumber", True, "PortNumber", CInt(Env("UPTEST_DB_PORT")), "UseTrustedConnection", False)
            SetMembers(apis, "IsRunnable", True, "My1Connector", apis.My1Key.NewSchemaConnector())
        Else
            SetMembers(key, "DSN", Env("UPTEST_ODBC_DSN"), "Catalog", Env("UPTEST_DB_NAME"), "UseODBCLogin", True, "ODBCLogin", Env("UPTEST_DB_USER"), "ODBCPassword", Env("UPTEST_DB_PASSWORD"))
            SetMembers(apis, "IsRunnable", True, "My2Connector", apis.My2Key.NewSchemaConnector())
        End If
        ' The listener as the service runs it, with this connection for its profile.
        Dim p As New ListenerProfile With {.ProfileShortName = "rp1", .ServiceInstance = 4, .IsEnabled = True, .HL7PortNumber = FreePort(),
            .AckType = ListenerEXMain.WaitForAckTypeEnum.enAlways, .BOMString = "0B", .EOMString = "1C-0D", .SOMString = "0D", .IncludeMessageIDInACKS = True}
        Dim oListeners As New TCPIPListeners(oController, New List(Of ListenerProfile) From {p})
        Assert.True(oListeners.StartAllListeners())
        ' MyRunners is private. The first runner's Database is replaced after Start and before the
        ' message is sent, so the import goes through db.
        Dim runners As IList = GetType(TCPIPListeners).GetField("MyRunners", AnyMember).GetValue(oListeners)
        runners(0).GetType().GetField("Database").SetValue(runners(0), db)
        Dim strAck As String = SendAndRead(p.HL7PortNumber, MSG.Replace("CTRL1", "CTRL" & platform))
        ' The listeners are stopped once the ACK has been read, before the database is queried.
        oListeners.StopAllListeners()
        ' The message and its acknowledgement are in the schema, the ACK carries the message's ID.
        Dim cmd As New MySqlCommand("SELECT d.MessageID FROM " & prefix & "_HL7Data d JOIN " & prefix & "_MessageAcks a ON a.MessageID = d.MessageID WHERE d.MsgControl = @ctrl AND a.ACKCode = 'AA'", c)
        cmd.Parameters.AddWithValue("@ctrl", "CTRL" & platform)
        Assert.Contains("MSA|AA|CTRL" & platform & "|" & cmd.ExecuteScalar().ToString() & vbCr, strAck)
        End Using
    End Sub
End Class
