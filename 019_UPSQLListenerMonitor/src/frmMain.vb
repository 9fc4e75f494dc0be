' A Windows Forms monitor that loads listener profiles from an XML file in the installation folder
' into a tree view and keeps their connection status current. Load fills the tree, the first
' Activated event starts Timer1, and each tick calls RefreshALL once more than 30 seconds have
' passed since LastUpdatedStatus. RefreshALL tests every enabled profile, lists offline profiles
' and redraws the selected profile's details through RefreshSelectedDetails. The
' blnCancelALLUpdates flag lets a stop request end a refresh partway, and Timer1.Enabled decides
' which buttons UpdateButtons enables.
Imports UltraPortHL7FW462
Imports SchemaEngineAPI

Public Class frmMain
    ''' <summary>
    ''' Holds the profile table and the status timestamps for the whole form; it is filled in Load
    ''' and reloaded in RefreshALL when ProfilesWereUpdated is set.
    ''' </summary>
    Private MyProfilesObject As New ListenerProfiles
    Private MyImageList As New clsAlraRixImageList
    Private MyHL7Object As New UltraPortHL7Controller(ACTIVATIONHANDLE)
    ''' <summary>
    ''' Field initializers run in declaration order, so MyHL7Object already exists when this path is
    ''' built from its InstallationFolder.
    ''' </summary>
    Private MyProfilesFileName As String = MyHL7Object.Utilities.InstallationFolder & "HL7SQL.Listener.Profiles.xml"
    ''' <summary>
    ''' Activated fires each time the form gains focus, so this flag limits timer start-up to the
    ''' first activation.
    ''' </summary>
    Private _IsLoaded As Boolean = False

    ''' <summary>
    ''' Set True by stopping auto-refresh or closing the form, and reset False by a manual refresh
    ''' or by restarting auto-refresh; RefreshALL checks it before and during its test loop.
    ''' </summary>
    Private blnCancelALLUpdates As Boolean = False
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub frmMain_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            If _IsLoaded = False Then
                _IsLoaded = True
                Timer1.Enabled = True
                UpdateButtons()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            MyImageList.Clear()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the timer is already off, so calling it twice, as Exit followed by
    ''' FormClosing does, is harmless.
    ''' </summary>
    Private Sub CancelAutoRefresh()
        Try
            If Timer1.Enabled = True Then
                Timer1.Enabled = False
                blnCancelALLUpdates = True
                UpdateButtons()
                Application.DoEvents()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            CancelAutoRefresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The image list is attached before ReloadFromFile because that call fills TVProfiles with
    ''' nodes. A missing file returns before any load, leaving the tree empty.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            TVProfiles.ImageList = MyImageList.ImageListControl
            If IsFile(MyProfilesFileName) = False Then
                MessageBox.Show("Listener profiles not found: " & MyProfilesFileName, "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            MyProfilesObject.ReloadFromFile(MyProfilesFileName, TVProfiles)
            With MyProfilesObject
                ' ReloadFromFile reports failure through IsError and LastException instead of
                ' throwing, so it is checked here.
                If .IsError = True Then
                    MessageBox.Show("Error [" & .LastException.ExceptionNumber.ToString & "] - " & .LastException.ExceptionMessage, .LastException.ExceptionMethod, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MouseON()
        Try
            Cursor = Cursors.WaitCursor
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' DoEvents lets the cursor change draw before control returns to the caller.
    ''' </summary>
    Private Sub MouseOff()
        Try
            Cursor = Cursors.Default
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' The flag must be cleared first, because RefreshALL returns before testing any profile
        ' while it is True.
        blnCancelALLUpdates = False
        RefreshALL()
    End Sub

    ''' <summary>
    ''' A red txtLogFolder colour marks a missing folder or disabled logging; Button2_Click and
    ''' Button3_Click read that colour to return early. Tag keeps the folder, or an empty string
    ''' when logging is off.
    ''' </summary>
    Private Sub UpdateButtons()
        If Timer1.Enabled = True Then
            btnRefresh.Enabled = False
            btnAutoRefresh.Enabled = True
            btnAutoRefresh.Text = "Stop Auto-Refresh"
        Else
            btnRefresh.Enabled = True
            btnAutoRefresh.Enabled = True
            btnAutoRefresh.Text = "Auto-Refresh"
        End If
        Try
            With MyProfilesObject
                If .KeepTrafficLog = True Then
                    txtLogFolder.Text = .TrafficLogFolder
                    If IsFolder(.TrafficLogFolder) = True Then
                        txtLogFolder.ForeColor = Color.Black
                        Label14.Visible = True
                        lblLastTraffic.Visible = True
                        Button2.Enabled = True
                        Button3.Enabled = True
                    Else
                        txtLogFolder.ForeColor = Color.Red
                        Button2.Enabled = False
                        Button3.Enabled = False
                        Label14.Visible = False
                        lblLastTraffic.Visible = False
                    End If
                    txtLogFolder.Tag = .TrafficLogFolder
                Else
                    Button2.Enabled = False
                    Button3.Enabled = False
                    Label14.Visible = False
                    lblLastTraffic.Visible = False
                    txtLogFolder.Text = "Traffic logging is disabled."
                    txtLogFolder.ForeColor = Color.Red
                    txtLogFolder.Tag = ""
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub
    Private Sub RefreshALL()
        ' Static, so the count persists between calls; it drives the periodic GC.Collect at the
        ' end.
        Static intTimeoutCounter As Integer = 0
        Try
            With MyProfilesObject
                If .IsLoaded = False Then
                    Return
                End If
                ' When the file has changed on disk, the tree is rebuilt before any status test
                ' runs.
                If .ProfilesWereUpdated = True Then
                    MessageBox.Show("Listener profiles have been updated. Reloading Profiles from disk!", "Listener Configuration Updated", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    MouseON()
                    .ReloadFromFile(MyProfilesFileName, TVProfiles)
                Else
                    MouseON()
                End If
                If blnCancelALLUpdates = True Then
                    Return
                End If
                intTimeoutCounter += 1
                ' Only profiles whose IsEnabled is non-zero are tested, in service-instance then
                ' profile-name order.
                Dim MyV As New DataView(.ProfilesDataTable)
                MyV.RowFilter = "IsEnabled <> 0"
                MyV.Sort = "ServiceInstance, ProfileName"
                Dim Ctr As Integer
                Dim dt As DataTable
                For Ctr = 0 To MyV.Count - 1
                    ' tell the application to just update its status
                    .TestConnectionState(MyV(Ctr).Item("ProfileID"))
                    ' Checked after each profile, so a stop request ends the loop early;
                    ' LastUpdatedStatus is still stamped below.
                    If blnCancelALLUpdates = True Then
                        Exit For
                    End If
                Next
                ' Timer1_Tick compares this timestamp with the current time, and the label's "next
                ' update" is this time plus 30 seconds.
                .LastUpdatedStatus = Date.Now
                If Timer1.Enabled = True Then
                    If blnCancelALLUpdates = True Then
                        lblLastStatus.Text = "Last Status Update: " & .LastUpdatedStatus.ToLongTimeString & " Auto Refresh is disabled."
                    Else
                        lblLastStatus.Text = "Last Status Update: " & .LastUpdatedStatus.ToLongTimeString & " Next Auto Update: " & .LastUpdatedStatus.AddSeconds(30).ToLongTimeString
                    End If
                Else
                    lblLastStatus.Text = "Last Status Update: " & .LastUpdatedStatus.ToLongTimeString & " Auto Refresh is disabled."
                End If
                dt = .OffLineProfilesTable
                If dt.Rows.Count = 0 Then
                    RTDisabledProfiles.Text = ""
                    lblDisabledProfiles.Text = "Offline Listener Profiles (None)"
                Else
                    Dim MyV2 As New DataView(dt)
                    MyV2.Sort = "ServiceInstance, ProfileName"
                    lblDisabledProfiles.Text = "Offline Listener Profiles (" & MyV2.Count.ToString & ")"
                    Dim MyString As String = ""
                    For Ctr = 0 To MyV2.Count - 1
                        ' Builds one line per offline profile with its name, port and service
                        ' instance.
                        MyString &= "Profile: [" & MyV2(Ctr).Item("ProfileName") & "] on Port #" & MyV2(Ctr).Item("PortNumber") & " in Service Instance " & MyV2(Ctr).Item("ServiceInstance") & Environment.NewLine
                    Next
                    RTDisabledProfiles.Text = MyString
                End If
            End With

            With TVProfiles
                If .Nodes.Count > 0 Then
                    ' With nothing selected, the first node is selected, which raises AfterSelect
                    ' and fills the details from there.
                    If IsNothing(.SelectedNode) = True Then
                        .SelectedNode = .Nodes(0)
                        .SelectedNode.EnsureVisible()
                    Else
                        ' SERVICE and DISABLED nodes group profiles, so their first child's
                        ' details are shown instead.
                        Select Case .SelectedNode.Tag
                            Case "SERVICE"
                                RefreshSelectedDetails(.SelectedNode.FirstNode)
                            Case "DISABLED"
                                RefreshSelectedDetails(.SelectedNode.FirstNode)
                            Case Else
                                RefreshSelectedDetails(.SelectedNode)
                        End Select
                    End If

                End If
            End With

            ' Example: the counter reaches 11 on the eleventh run and is reset to 1, so later
            ' collections happen every tenth run.
            If intTimeoutCounter > 10 Then
                GC.Collect()
                intTimeoutCounter = 1
            End If
            UpdateButtons()
            MouseOff()
        Catch ex As Exception
            MouseOff()
            MessageBox.Show(ex.Message, "Error")
            lblLastStatus.Text = "An exception occurred in RefreshAll()"
        End Try
    End Sub

    Private Sub TVProfiles_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TVProfiles.AfterSelect
        Dim tn As TreeNode
        Try
            tn = e.Node
            Select Case tn.Tag
                Case "SERVICE"
                    RefreshSelectedDetails(tn.FirstNode)
                Case "DISABLED"
                    RefreshSelectedDetails(tn.FirstNode)
                Case Else
                    RefreshSelectedDetails(tn)
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any exception here, such as FirstNode returning Nothing for a group without children, is
    ''' caught after MouseOff and leaves the remaining labels unchanged.
    ''' </summary>
    Private Sub RefreshSelectedDetails(tn As TreeNode)
        Try
            Dim MyID As String = tn.Tag
            ' Mid is 1-based: a tag of "ID=abc" becomes "abc", while a tag without the prefix is
            ' used as it stands.
            If Mid(MyID, 1, 3) = "ID=" Then
                MyID = Mid(MyID, 4)
            End If
            Dim cP As ListenerProfile = MyProfilesObject.GetProfileByGUID(MyID)
            lblProfileName.Text = cP.ProfileName
            lblPortNumber.Text = cP.HL7PortNumber.ToString
            lblShortName.Text = cP.ProfileShortName
            lblDataFolder.Text = cP.APIKeyFile
            lblService.Text = cP.ServiceInstance.ToString
            ' For an enabled profile, a red key-file label means the file named by APIKeyFile does
            ' not exist.
            If cP.IsEnabled = True Then
                If IsFile(cP.APIKeyFile) = True Then
                    lblDataFolder.ForeColor = Color.Black
                Else
                    lblDataFolder.ForeColor = Color.Red
                End If
                ' Today's log is the file the listener writes: TrafficLogFolder & Stats_LogFileTitle
                ' ("Traffic.<short name>.yyyyMMdd.txt"). The folder must end with a path separator.
                Dim cF As String = PlatformPath(cP.Stats_LogFileName)
                If IsFile(cF) = False Then
                    lblLastTraffic.Text = "No listener traffic today"
                Else

                    ' The last write time and the line count of today's log give the time of the
                    ' last traffic and the number of items received.
                    Dim DT As Date = System.IO.File.GetLastWriteTime(cF)
                    Dim intNum As Integer = MyHL7Object.Utilities.CountLinesInTextFile(cF)
                    lblLastTraffic.Text = "Traffic last received at " & DT.ToLongTimeString & " (" & intNum.ToString & " items)"
                End If
                lblEnabled.Text = "Yes"
                lblEnabled.ForeColor = Color.Black
                ' The online state sets the text, colour and image together; any state other than
                ' offline or online shows as unknown.
                Select Case cP.OnlineStatus
                    Case ListenerOnlineState.enOffline
                        lblOnlineStatus.Text = "Offline as of " & cP.LastUpdatedOnlineStatus.ToLongTimeString
                        lblOnlineStatus.ForeColor = Color.Red
                        PBOnlineStatus.Image = My.Resources.IMAGELIST_HAND

                    Case ListenerOnlineState.enOnline
                        lblOnlineStatus.Text = "Listening as of " & cP.LastUpdatedOnlineStatus.ToLongTimeString
                        PBOnlineStatus.Image = My.Resources.IMAGELIST_LISTENER
                        lblOnlineStatus.ForeColor = Color.Black

                    Case Else
                        lblOnlineStatus.Text = "Unknown as of " & cP.LastUpdatedOnlineStatus.ToLongTimeString
                        PBOnlineStatus.Image = My.Resources.Help1_16
                        lblOnlineStatus.ForeColor = Color.Red
                End Select
            Else
                ' A disabled profile shows no traffic, no online status and a red-bullet image.
                lblDataFolder.ForeColor = Color.Black
                lblLastTraffic.Text = "N/A (Listener is disabled)"
                lblEnabled.Text = "No"
                lblEnabled.ForeColor = Color.Red
                PBOnlineStatus.Image = My.Resources.IMAGELIST_REDBULLET
                lblOnlineStatus.Text = "N/A"
                lblOnlineStatus.ForeColor = Color.Black
            End If
            ' Any tab past the first rebuilds the key report for the newly selected profile, so it
            ' never shows a previous selection.
            If TabControl1.SelectedIndex > 0 Then
                Dim MyCont As APIKeyReader
                MouseON()

                lblAPIKeyLabel2.Text = lblDataFolder.Text
                lblAPIKeyLabel2.ForeColor = lblDataFolder.ForeColor
                RTFAPIKey.Clear()
                MyCont = New APIKeyReader(lblAPIKeyLabel2.Text, MyHL7Object)
                RTFAPIKey.Text = MyCont.Report

                MouseOff()
            End If
        Catch ex As Exception
            MouseOff()
        End Try
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Static re-entrancy guard: RefreshALL pumps messages through DoEvents and message boxes,
        ' so another tick could arrive mid-refresh and would return here.
        Static blnIsExecuting As Boolean = False
        If blnIsExecuting = True Then
            Return
        Else
            blnIsExecuting = True
        End If
        Try
            Dim DT As Date = Date.Now
            With MyProfilesObject
                If .IsLoaded = True Then
                    ' Example: with LastUpdatedStatus at 10:00:00, a tick at 10:00:31 gives 31 and
                    ' refreshes, while a tick at 10:00:30 gives 30 and does not.
                    If DateDiff(Microsoft.VisualBasic.DateInterval.Second, .LastUpdatedStatus, DT) > 30 Then
                        RefreshALL()
                    End If
                End If
            End With
        Catch ex As Exception
            Dim intErrorCount As Integer = 0
            intErrorCount += 1
        End Try
        ' Reached after the Try block even when the refresh throws, because the Catch swallows the
        ' exception, so the guard is always released.
        blnIsExecuting = False
    End Sub

    ''' <summary>
    ''' Toggles auto-refresh; stopping sets the cancel flag so a refresh already under way ends
    ''' early.
    ''' </summary>
    Private Sub btnAutoRefresh_Click(sender As Object, e As EventArgs) Handles btnAutoRefresh.Click
        Try
            If Timer1.Enabled = True Then
                blnCancelALLUpdates = True
                Timer1.Enabled = False
                Application.DoEvents()
                UpdateButtons()
                lblLastStatus.Text = "Last Status Update: " & MyProfilesObject.LastUpdatedStatus.ToLongTimeString & " Auto Refresh is disabled."
            Else
                blnCancelALLUpdates = False
                ' Backdating by 60 seconds makes the first tick's DateDiff exceed 30 at once, so a
                ' refresh runs right away instead of after 30 seconds.
                MyProfilesObject.LastUpdatedStatus = Date.Now.AddSeconds(-60)
                Timer1.Enabled = True
                UpdateButtons()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            Dim MyFolder As String
            ' Red was set by UpdateButtons for a missing folder or disabled logging; the folder is
            ' checked again because it may have gone away since then.
            If txtLogFolder.ForeColor = Color.Red Then
                Return
            End If
            MyFolder = txtLogFolder.Text
            If IsFolder(MyFolder) = False Then
                MessageBox.Show("The data folder does not exist or is offline", "Folder Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            MouseON()
            OpenAnyFileURL(MyFolder, "")
            MouseOff()
        Catch ex As Exception
            MouseOff()
            MessageBox.Show(ex.Message, "Error:OpenTrafficLogsFolder()")
        End Try
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim MyFolder As String
        Dim MyFileName As String = ""
        Try
            If txtLogFolder.ForeColor = Color.Red Then
                Return
            End If
            MyFolder = txtLogFolder.Text
            If IsFolder(MyFolder) = False Then
                MessageBox.Show("The data folder does not exist or is offline", "Folder Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            ' The folder text is joined directly to "Traffic.", the short name shown for the last
            ' selected profile, today's date as yyyyMMdd and ".txt".
            MyFileName = PlatformPath(MyFolder & "Traffic." & lblShortName.Text & "." & Date.Now.ToString("yyyyMMdd") & ".txt")
            If IsFile(MyFileName) = False Then
                MessageBox.Show("There is no Traffic Log for today. Either there have been no messages received or it has been deleted.", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            MouseON()
            OpenAnyFileURL(MyFileName, "")
            MouseOff()
        Catch ex As Exception
            MouseOff()
            MessageBox.Show(ex.Message, "Error:OpenTrafficLog()")
        End Try
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            ' The timer is stopped before Close; the later FormClosing call then finds it already
            ' off and does nothing.
            CancelAutoRefresh()
            Me.Close()
        Catch ex As Exception
            MouseOff()
            MessageBox.Show(ex.Message, "Error:FormClose()")
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Friend, so other code in the assembly can change the help address opened by the menu item.
    ''' </summary>
    Friend Property HelpURL As String = "https://www.helpdocs.example/Documentation/APIs/SqlListener/ultraport_monitor_application.html"
    Private Sub OpenOnlineHelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenOnlineHelpToolStripMenuItem.Click
        Try
            MouseON()
            OpenAnyFileURL(HelpURL, "")
            MouseOff()
        Catch ex As Exception
            MouseOff()
        End Try
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        Try
            ' Only the second tab builds the key report here; RefreshSelectedDetails rebuilds it
            ' on later selection changes.
            If TabControl1.SelectedIndex = 1 Then
                Dim MyCont As APIKeyReader
                MouseON()

                lblAPIKeyLabel2.Text = lblDataFolder.Text
                lblAPIKeyLabel2.ForeColor = lblDataFolder.ForeColor
                RTFAPIKey.Clear()
                MyCont = New APIKeyReader(lblAPIKeyLabel2.Text, MyHL7Object)
                RTFAPIKey.Text = MyCont.Report

                MouseOff()
            End If
        Catch ex As Exception
            MouseOff()
        End Try
    End Sub
End Class
