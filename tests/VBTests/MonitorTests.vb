Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports UPSQLListenerMonitor
Imports Xunit

''' <summary>
''' Tests listener-profile monitoring with xUnit. The first test writes a profiles XML file that
''' names one open and one closed loopback port. It loads the file into a TreeView and checks the
''' grouping, the connection states, the offline table and change detection through the file's
''' timestamp. The second test writes a profiles file with a relative traffic log folder and
''' switches the current directory to a temp folder that holds today's log. It then checks what the
''' main form reports after a refresh. Both tests restore what they changed in Finally blocks.
''' </summary>
Public Class MonitorTests
    ' The profiles file is loaded into the tree and each enabled profile's port is polled.
    <Fact>
    Public Sub TreeShowsOnlineAndOfflineProfiles()
        ' Port 0 lets the OS pick a free port for each listener.
        Dim onL As New TcpListener(IPAddress.Loopback, 0)
        onL.Start()
        Dim offL As New TcpListener(IPAddress.Loopback, 0)
        offL.Start()
        Dim onPort = CType(onL.LocalEndpoint, IPEndPoint).Port
        Dim offPort = CType(offL.LocalEndpoint, IPEndPoint).Port
        ' Stopping this listener after reading its port leaves a port that refuses connections, so
        ' profile B must come out offline.
        offL.Stop()
        ' The open port is part of the file name, which keeps concurrent or repeated runs from
        ' sharing a file.
        Dim strFile = Path.Combine(Path.GetTempPath(), "monitor.profiles." & onPort & ".xml")
        File.WriteAllText(strFile, "<LISTENERPROFILES>" &
            "<PROFILE PROFILEID=""A"" PROFILENAME=""Up"" SHORTNAME=""up"" PROFILEENABLED=""True"" SERVICEINSTANCE=""4"" HL7PORTNUMBER=""" & onPort & """/>" &
            "<PROFILE PROFILEID=""B"" PROFILENAME=""Down"" SHORTNAME=""dn"" PROFILEENABLED=""True"" SERVICEINSTANCE=""4"" HL7PORTNUMBER=""" & offPort & """/>" &
            "</LISTENERPROFILES>")
        Try
            Dim oProfiles As New ListenerProfiles(strFile)
            Dim tv As New TreeView
            Assert.True(oProfiles.ReloadFromFile(strFile, tv))
            Assert.Equal("Service Instance 4", tv.Nodes(0).Text)
            Assert.Equal(2, tv.Nodes(0).Nodes.Count)
            ' Both probes return True even though B is closed, so the boolean is not the online
            ' state; GetConnectionState carries that.
            Assert.True(oProfiles.TestConnectionState("A"))
            Assert.True(oProfiles.TestConnectionState("B"))
            Assert.Equal(ListenerOnlineState.enOnline, oProfiles.GetConnectionState("A"))
            Assert.Equal(ListenerOnlineState.enOffline, oProfiles.GetConnectionState("B"))
            Assert.Equal(1, oProfiles.OffLineProfilesTable.Rows.Count)
            ' A changed file is seen and reloaded.
            Assert.False(oProfiles.ProfilesWereUpdated)
            ' Moving the write time a minute past the load time is what makes the file count as
            ' updated.
            File.SetLastWriteTime(strFile, Date.Now.AddMinutes(1))
            Assert.True(oProfiles.ProfilesWereUpdated)
        Finally
            onL.Stop()
            File.Delete(strFile)
        End Try
    End Sub

    ' Today's traffic log of a profile whose folder is the relative "Logs\", as the listener writes it.
    <Fact>
    Public Sub TodaysTrafficLogIsFoundInTheRelativeLogsFolder()
        Dim strProfiles = New UltraPortHL7FW462.UltraPortHL7Controller.HL7Utilities().InstallationFolder & "HL7SQL.Listener.Profiles.xml"
        File.WriteAllText(strProfiles, "<LISTENERPROFILES KEEPTRAFFICLOG=""True"" TRAFFICLOGFOLDER=""Logs\"">" &
            "<PROFILE PROFILEID=""T"" PROFILENAME=""Today"" SHORTNAME=""td"" PROFILEENABLED=""True"" SERVICEINSTANCE=""4"" HL7PORTNUMBER=""1""/></LISTENERPROFILES>")
        Dim strOldFolder = Environment.CurrentDirectory
        ' The GUID gives a fresh folder, and the relative "Logs\" folder resolves under it.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "monitor-" & Guid.NewGuid.ToString("N"))).FullName
        Try
            Directory.CreateDirectory("Logs")
            ' Two lines in today's file are what produce "(2 items)" below.
            File.WriteAllText(Path.Combine("Logs", "Traffic.td." & Date.Now.ToString("yyyyMMdd") & ".txt"), "line 1" & vbCrLf & "line 2" & vbCrLf)
            Using frm As New frmMain
                frm.Show()
                frm.btnRefresh.PerformClick()
                Assert.StartsWith("Traffic last received at ", frm.lblLastTraffic.Text)
                Assert.EndsWith("(2 items)", frm.lblLastTraffic.Text)
                Assert.True(frm.Button3.Enabled)
            End Using
        Finally
            Environment.CurrentDirectory = strOldFolder
            File.Delete(strProfiles)
        End Try
    End Sub
End Class
