' Runs the main window of a configuration tool for HL7-to-SQL listener profiles and for the four
' Windows services that host them. Profile data comes from the shared MyListenerProfiles object
' and is bound to the DG1 grid. Edits and deletions go through dialog forms, and then
' RefreshALLData rebinds the grid. Each controller in MyServices belongs to service instance
' index+1: LoadServiceProfileCounts stores that instance's enabled-profile count in IntegerTag,
' and RefreshAllServicesComplete combines those counts with live service state to rebuild the
' TVServices tree and to enable or disable the start, stop, install, remove and run-locally
' commands. Commands that act on services call RefreshAllServicesComplete first, so their
' decisions use fresh state, and call it again afterwards to redraw.
Imports System.IO
Imports UltraPortHL7FW462

Public Class FrmMain

    ''' <summary>
    ''' Controller shared by the whole form. Its Utilities member supplies the installation folder,
    ''' IPv4 addresses and the shell openers used below, and it creates the service controllers in
    ''' FrmMain_Load.
    ''' </summary>
    Private MyHL7Controller As New UltraPortHL7Controller(ACTIVATIONHANDLE)
    ''' <summary>
    ''' One controller per listener service, filled in FrmMain_Load so that index i belongs to
    ''' service instance i+1. IntegerTag holds that instance's enabled-profile count and Tag holds
    ''' its executable file name. RefreshAllServicesComplete pairs index i with TVServices node i
    ''' and with fixed four-slot arrays, so the list cannot grow past four entries unless that
    ''' method changes too.
    ''' </summary>
    Private MyServices As New List(Of UPServiceController)
    ''' <summary>
    ''' Profiles table currently bound to DG1. Each rebind replaces it with a new table from
    ''' MyListenerProfiles rather than editing it.
    ''' </summary>
    Private MyDataTable As DataTable
    ''' <summary>
    ''' Image store keyed by the strings registered in SetUpImageLists. The tree and the tab control
    ''' look up images only through those keys.
    ''' </summary>
    Private MyImageList As New clsHTImageList

    ''' <summary>
    ''' Shows the wait cursor and pumps pending messages so the cursor change is painted before the
    ''' caller's long-running work starts. Any failure is ignored, so cursor handling can never
    ''' abort a command.
    ''' </summary>
    Private Sub MouseON()
        Try
            Cursor = Cursors.WaitCursor
            My.Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of MouseON. Several methods call it more than once in a row, which does no harm
    ''' because it only resets the cursor and repaints.
    ''' </summary>
    Private Sub MouseOFF()
        Try
            Cursor = Cursors.Default
            My.Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Limits the process to a subset of logical CPUs, chosen from the set bits of the fixed mask
    ''' 15. GetBitMasks(15) returns {1, 2, 4, 8}. With four entries the middle branch ORs the last
    ''' two masks, 8 Or 4 = 12, which pins the process to CPUs 2 and 3 counting from zero. Nothing
    ''' changes on a one-processor machine, and any error from setting the affinity is swallowed.
    ''' </summary>
    Private Sub ChangeMyCPUAffinity()
        Try
            Dim i As Integer = 15
            If Environment.ProcessorCount > 1 Then
                Dim MyMasks As Integer() = GetBitMasks(i)
                ' The branch depends on how many bits are set: more than seven takes the four
                ' highest masks, four to seven takes the two highest, and fewer than four takes
                ' only the highest.
                If MyMasks.Length > 3 Then
                    If MyMasks.Length > 7 Then
                        ' The masks come back lowest bit first, so counting back from the end of
                        ' the array picks the highest set bits.
                        Dim cpuAff As Integer = MyMasks(MyMasks.Length - 1) Or MyMasks(MyMasks.Length - 2) Or MyMasks(MyMasks.Length - 3) Or MyMasks(MyMasks.Length - 4)
                        Process.GetCurrentProcess.ProcessorAffinity = CType(cpuAff, IntPtr)
                    Else
                        Dim cpuAff As Integer = MyMasks(MyMasks.Length - 1) Or MyMasks(MyMasks.Length - 2)
                        Process.GetCurrentProcess.ProcessorAffinity = CType(cpuAff, IntPtr)
                    End If
                Else
                    ' Fewer than four masks means only the highest set bit is used; for example
                    ' {1, 2} gives an affinity of 2.
                    Dim cpuAff As Integer = MyMasks(MyMasks.Length - 1)
                    Process.GetCurrentProcess.ProcessorAffinity = CType(cpuAff, IntPtr)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Splits inValue into one single-bit mask per set bit, lowest bit first. For 15 the loop finds
    ''' bits 0 to 3 set and returns {1, 2, 4, 8}. For 0 it returns {0} rather than an empty array,
    ''' so a caller can always index Length - 1.
    ''' </summary>
    Private Function GetBitMasks(inValue As Integer) As Integer()
        Dim MyCPUs(31) As Integer
        Dim idx As Integer
        For i As Integer = 0 To 30
            ' 2 ^ i is computed as a Double and narrowed back to Integer. The loop stops at bit 30
            ' because 2 ^ 31 does not fit in a signed Integer.
            Dim iMask As Integer = 2 ^ i
            ' A non-zero And result converts to True, so this tests whether bit i is set in
            ' inValue.
            If (inValue And iMask) Then
                MyCPUs(idx) = iMask
                idx += 1
            End If
        Next i
        ' The sign bit is tested separately using the Integer minimum value, whose bit pattern has
        ' only bit 31 set.
        If inValue And (-2147483648) Then  '0x80000000
            MyCPUs(idx) = -2147483648
            idx += 1
        End If
        If idx > 0 Then
            ' Copies the filled prefix into an array of exactly idx elements, so Length equals the
            ' number of set bits.
            Dim tempCPUs(idx - 1) As Integer
            For i As Integer = 0 To UBound(tempCPUs)
                tempCPUs(i) = MyCPUs(i)
            Next
            Return tempCPUs
        Else
            ' A one-element {0} keeps Length at least 1 for callers that read the last element.
            Return {0}
        End If
    End Function

    ''' <summary>
    ''' Builds a rich-text report of the global listener settings, then one section per profile row
    ''' in DG1, and shows it in a report window owned by this form. Profiles are read in grid row
    ''' order and looked up by the colShortName value. A row whose profile cannot be found adds
    ''' nothing. Any exception restores the cursor and is shown as an error message.
    ''' </summary>
    Private Sub ViewSystemReport()
        Try
            Dim idx2 As Integer = 0
            Dim nn As String = ""
            Dim i As Integer = -1
            Dim strPID As String
            Dim R As RTFBuilder = New RTFBuilder()
            Dim intDisabledCount As Integer = 0
            Dim intEnabledCount As Integer = 0

            MouseON()
            ' MyListenerProfiles indexed with 0 is used here as the enabled count across every
            ' service instance. The disabled count is the rest of the total.
            intEnabledCount = MyListenerProfiles(0)
            intDisabledCount = MyListenerProfiles.ProfilesCount - intEnabledCount
            With R
                .Clear()
                .rtFormat("Tahoma", 14, FontStyle.Bold, HorizontalAlignment.Center, 0, 0)
                .AddText("AlraRix UltraPort HL7 Listener Settings" & Environment.NewLine, False)
                .rtFontSize = 12
                ' The two branches differ only in Profile versus Profiles. For example, 1 enabled
                ' and 0 disabled gives "1 Listener Profile:  [1 enabled 0 disabled]", followed by
                ' today's date in yyyy-MM-dd form.
                If intEnabledCount + intDisabledCount = 1 Then
                    .AddText((intEnabledCount + intDisabledCount).ToString & " Listener Profile:  " & "[" & intEnabledCount.ToString & " enabled " & intDisabledCount.ToString & " disabled]" & Environment.NewLine & Date.Today().ToString("yyyy-MM-dd") & Environment.NewLine, False)
                Else
                    .AddText((intEnabledCount + intDisabledCount).ToString & " Listener Profiles:  " & "[" & intEnabledCount.ToString & " enabled " & intDisabledCount.ToString & " disabled]" & Environment.NewLine & Date.Today().ToString("yyyy-MM-dd") & Environment.NewLine, False)
                End If
                .rtFormat("Tahoma", 10, FontStyle.Bold, HorizontalAlignment.Center, 0, 0)
                Dim MyIPaddresses As List(Of String) = MyHL7Controller.Utilities.GetMyTCPIPV4Addresses
                Dim strTemp As String = ""
                ' Joins the machine's IPv4 addresses with " or ". If there are no addresses, the
                ' line ends right after the label.
                For i = 0 To MyIPaddresses.Count - 1
                    If Len(strTemp) = 0 Then
                        strTemp = MyIPaddresses(i).ToString
                    Else
                        strTemp = strTemp & " or " & MyIPaddresses(i).ToString
                    End If
                Next
                .AddText("Clients Send To IP: " & strTemp & Environment.NewLine, False)
                MyIPaddresses.Clear()
                MyIPaddresses = Nothing
                .rtFormat("Tahoma", 12, FontStyle.Bold, HorizontalAlignment.Left, 0, 0)
                .AddText(Environment.NewLine & "[Global Settings]" & Environment.NewLine, False)
                .rtFormat("Tahoma", 10, FontStyle.Bold, HorizontalAlignment.Left, 25, 0)
                .rtFontStyle = FontStyle.Bold
                .AddText("System Log Level: ", False)
                .rtFontStyle = FontStyle.Regular
                ' Levels 0 to 2 each add a description and a line break. Any other value adds
                ' nothing after the label.
                Select Case MyListenerProfiles.LogLevel
                    Case 0
                        .AddText("None. System event logging is disabled" & Environment.NewLine, False)
                    Case 1
                        .AddText("Simple. Startup, Shutdown and error events will be logged." & Environment.NewLine, False)
                    Case 2
                        .AddText("Maximum. (WARNING: HL7 message data is logged files can get large!)" & Environment.NewLine, False)
                End Select
                .rtFontStyle = FontStyle.Bold
                .AddText("Traffic Logging: ", False)
                .rtFontStyle = FontStyle.Regular
                ' Traffic logging and acknowledgement logging share one line. Only the
                ' acknowledgement text ends with a line break.
                If MyListenerProfiles.KeepTrafficLog Then
                    .AddText("Enabled", False)
                Else
                    .AddText("Disabled", False)
                End If
                .rtFontStyle = FontStyle.Bold
                .AddText("  HL7 Acknowledgement Logging: ", False)
                .rtFontStyle = FontStyle.Regular
                If MyListenerProfiles.SaveAcks Then
                    .AddText("Enabled" & Environment.NewLine, False)
                Else
                    .AddText("Disabled" & Environment.NewLine, False)
                End If
                ' The traffic log folder is listed only when traffic logging is switched on.
                If MyListenerProfiles.KeepTrafficLog Then
                    .rtFontStyle = FontStyle.Bold
                    .AddText("Traffic Logs Folder: ", False)
                    .rtFontStyle = FontStyle.Regular
                    .AddText(MyListenerProfiles.TrafficLogFolder & Environment.NewLine, False)
                End If
                .rtFontStyle = FontStyle.Bold
                .AddText("File Maintenance: ", False)
                .rtFontStyle = FontStyle.Regular
                ' Singular "day" is used only for exactly 1. Values such as 0 or 7 read as "days".
                If MyListenerProfiles.KeepLogsForDays = 1 Then
                    .AddText("Log files more than " & MyListenerProfiles.KeepLogsForDays.ToString() & " day old will be purged" & Environment.NewLine, False)
                Else
                    .AddText("Log files more than " & MyListenerProfiles.KeepLogsForDays.ToString() & " days old will be purged" & Environment.NewLine, False)
                End If

            End With

            With DG1
                ' With no grid rows, the report holds only the global section and a hint, and the
                ' method returns before the per-profile loop.
                If .Rows.Count = 0 Then
                    MouseOFF()
                    R.AddText(vbNewLine & "No data to report! Create some listener profiles and try again!" & Environment.NewLine, False)
                    R.ShowRTFReport(Me, R.RTF, "UltraPort Listener System Report")
                    R = Nothing
                    Return
                End If
                For i = 0 To .Rows.Count - 1
                    With R
                        .rtFormat("Tahoma", 12, FontStyle.Bold, HorizontalAlignment.Left, 0, 0)
                        ' The lookup key comes from the grid, so the report follows the grid's
                        ' current row order and content rather than the stored order.
                        strPID = DG1.Rows(i).Cells("colShortName").Value.ToString
                        Dim MyP As ListenerProfile = MyListenerProfiles.GetProfileByShortName(strPID)
                        If Not IsNothing(MyP) Then
                            nn = "[" & MyP.ProfileName & "] "
                            ' Enabled profiles get the full detail block in black. Disabled
                            ' profiles get only their heading line in red, and the colour is then
                            ' set back to black for the text that follows.
                            If MyP.IsEnabled Then
                                nn = nn & "Enabled"
                                .rtColor = Color.Black
                                .AddText(vbNewLine & nn, False)
                                ' The port number follows the profile heading on the same line, in
                                ' regular style.
                                nn = " HL7 Port #: " & MyP.HL7PortNumber.ToString & Environment.NewLine
                                .rtFontStyle = FontStyle.Regular
                                .AddText(nn, False)
                                .rtIndent = 25
                                .rtFontStyle = FontStyle.Bold
                                .rtFontSize = 10
                                .AddText("Service Instance: ", False)
                                .rtFontStyle = FontStyle.Regular
                                .AddText(MyP.ServiceInstance.ToString & Environment.NewLine, False)
                                .rtFontStyle = FontStyle.Bold
                                .rtFontSize = 10
                                .AddText("SQL Schema Engine API Key File: ", False)
                                .rtFontStyle = FontStyle.Regular
                                .AddText(MyP.APIKeyFile & Environment.NewLine, False)
                                .rtColor = Color.Black
                                .rtFontStyle = FontStyle.Bold
                                .AddText("Profile ID: ", False)
                                .rtFontStyle = FontStyle.Regular
                                .AddText(MyP.ProfileShortName & Environment.NewLine, False)
                                .LeftIndent = 30
                                ' Reads the profile's API key file through the shared controller
                                ' and appends its report text, with every DoubleSpace occurrence
                                ' replaced by a line break.
                                Dim MyKeyReader As SchemaEngineAPI.APIKeyReader = New SchemaEngineAPI.APIKeyReader(MyP.APIKeyFile, MyHL7Controller)
                                Dim strKeyRpt As String = MyKeyReader.Report
                                strKeyRpt = Replace(strKeyRpt, DoubleSpace, Environment.NewLine)
                                .AddText(strKeyRpt, False)
                            Else
                                .rtColor = Color.Red
                                nn = nn & "Disabled"
                                .AddText(Environment.NewLine & nn, False)
                                .rtColor = Color.Black
                            End If
                            ' Notes are printed in blue for enabled and disabled profiles alike,
                            ' and skipped when empty.
                            nn = MyP.UserNotes
                            If nn.Length > 0 Then
                                .rtFontStyle = FontStyle.Bold
                                .AddText("User Notes: ", False)
                                .rtFontStyle = FontStyle.Regular
                                .rtColor = Color.Blue
                                .AddText(nn & Environment.NewLine, False)
                                .rtColor = Color.Black
                            End If
                        End If
                    End With
                Next

                MouseOFF()

                If idx2 > 0 Then
                    MessageBox.Show("Warning there are file system errors on 1 of your enabled profiles! Either the HL7 Data Folder is not valid or the required sub-folders were not found and could not be created!", "Warning!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
                ' The report window opens only after every row has been processed.
                R.ShowRTFReport(Me, R.RTF, "UltraPort Listener System Report")
            End With
            R = Nothing
            MouseOFF()
            Return
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function Version3Nodes() As String
        Dim strAns As String
        Try
            Dim strNodes As String()
            Dim strTemp As String
            strNodes = Split(Application.ProductVersion.ToString(), ".")
            strTemp = ""
            For i As Integer = 0 To UBound(strNodes)
                If i > 2 Then Exit For
                strTemp = strTemp & strNodes(i)
                If i < 2 Then strTemp = strTemp & "."
            Next i
            strAns = strTemp
        Catch ex As Exception
            strAns = Application.ProductVersion.ToString()
        End Try
        Return strAns
    End Function

    ''' <summary>
    ''' Updates the toolbar count text and swaps between the grid and the no-profiles label. It goes
    ''' by the stored profile count, not by the grid's row count, and it hides the activate menu
    ''' item on every call.
    ''' </summary>
    Private Sub UpdateLabels()
        Try
            ToolStripMenuActivate.Visible = False
            Dim intEnabledCount As Integer = MyListenerProfiles(0)
            Dim intProfilesCount As Integer = MyListenerProfiles.ProfilesCount
            If intProfilesCount = 0 Then
                ToolStripLabel1.Text = "No Listener Profiles"
            Else
                ToolStripLabel1.Text = "Profiles=" & intProfilesCount.ToString & " Enabled=" & intEnabledCount.ToString
            End If
            If intProfilesCount = 0 Then
                DG1.Visible = False
                lblNoProfiles.Dock = DockStyle.Fill
                lblNoProfiles.Visible = True
            Else
                lblNoProfiles.Visible = False
                DG1.Dock = DockStyle.Fill
                DG1.Visible = True
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error:UpdateLabels()")
        End Try
    End Sub

    ''' <summary>
    ''' Startup steps depend on their order. Profiles are reloaded before anything reads them, and
    ''' images are registered before any image keys are assigned. The service controllers are
    ''' created before LoadServiceProfileCounts writes into them, and only then are the grid bound
    ''' and the labels updated. An exception skips the remaining steps and is reported.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            MyListenerProfiles.Refresh()
            ' The shared module holds the service's own instance; run locally, this program takes the
            ' enabled profiles of every instance (0).
            SERVICEINSTANCE = 0
            Dim blnUseSingleCPU As Boolean = MyListenerProfiles.UseSingleCPU
            SetUpImageLists()
            MyHL7Controller.Utilities.OnlineHelpURL = "https://www.vendor.example/Documentation/APIs/SqlListener/index.html"
            DG1.AllowUserToAddRows = False
            DG1.AllowUserToResizeRows = False
            DG1.AutoGenerateColumns = False

            With MyHL7Controller
                ' The logs path is built by plain concatenation, so InstallationFolder is expected
                ' to end with a path separator. A failed folder creation is reported, but startup
                ' continues.
                Dim strLog As String = .Utilities.InstallationFolder & "Logs\"
                If Not Directory.Exists(strLog) Then
                    If CreateAFolder(strLog) = False Then
                        MessageBox.Show("Error creating the Logs sub-folder in the installation folder!", "Error:Startup()")
                    End If
                End If

                Dim i As Integer = 0

                Dim MyObj As UPServiceController
                ' Instance 1 is added here and instances 2 to 4 in the loop below, so MyServices
                ' ends with four controllers in instance order. Tag keeps each service's
                ' executable name, which the install and remove calls later receive.
                MyObj = .NewServiceController("UPSQLHL7Listener1")
                MyObj.Tag = "UPSQLHL7Listener1.exe"
                MyServices.Add(MyObj)

                For i = 2 To 4
                    Dim strServiceName As String = "UPSQLHL7Listener" & i.ToString
                    Dim strMyExeName As String = "UPSQLHL7Listener" & i.ToString & ".exe"
                    MyObj = .NewServiceController(strServiceName)
                    MyObj.Tag = strMyExeName
                    MyServices.Add(MyObj)
                Next

                ListenerFolderLabel.Text = .Utilities.InstallationFolder
                ' Counts must be loaded after every controller exists, because each count is
                ' written into the controller at the matching index.
                LoadServiceProfileCounts()

                ' Binds a fresh table from the profiles object, the same rebind that
                ' RefreshALLData performs later.
                MyDataTable = MyListenerProfiles.ProfilesDataTable
                DG1.DataSource = MyDataTable

            End With
            UpdateLabels()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error:Startup()")
        End Try
    End Sub

    ''' <summary>
    ''' Registers every image key used by the tree and the tabs. The same list serves the tree as
    ''' both ImageList and StateImageList, so any key can be used as a node image or as a state
    ''' image. Errors are ignored, which leaves images missing rather than stopping startup.
    ''' </summary>
    Private Sub SetUpImageLists()
        Try
            With MyImageList
                .AddImage("OFFLINE", My.Resources.StopHS)
                .AddImage("SERVICE", My.Resources.IMAGELIST_SERVICE)
                .AddImage("HAND", My.Resources.IMAGELIST_HAND)
                .AddImage("BLUEBULLET", My.Resources.IMAGELIST_BLUEBULLET)
                .AddImage("REDBULLET", My.Resources.IMAGELIST_REDBULLET)
                .AddImage("GREYBULLET", My.Resources.IMAGELIST_GREYBULLET)
                .AddImage("GREENBULLET", My.Resources.IMAGELIST_GREENBULLET)
                .AddImage("ONLINE", My.Resources.IMAGELIST_LISTENER)
                .AddImage("ACTION", My.Resources.IMAGELIST_LIGHTNING)
                .AddImage("NOTEPAD", My.Resources.IMAGELIST_NOTEPAD)
            End With
            With TVServices
                .ImageList = MyImageList.ImageListControl
                .StateImageList = MyImageList.ImageListControl
            End With
            TabControl1.ImageList = MyImageList.ImageListControl
            TabControl1.TabPages(0).ImageKey = "NOTEPAD"
            TabControl1.TabPages(1).ImageKey = "SERVICE"
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reloads the enabled counts first so IntegerTag is current, then asks each controller to
    ''' refresh its service state. An exception ends the loop silently.
    ''' </summary>
    Private Sub RefreshAllServiceStates(Optional blnToggleMouse As Boolean = False)
        Try

            LoadServiceProfileCounts()
            Dim i As Integer = 0
            For i = 0 To MyServices.Count - 1
                MyServices(i).Refresh()
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For each controller, stores the number of enabled profiles assigned to service instance
    ''' index+1 in IntegerTag; for example, index 0 receives GetEnabledProfiles(1).Count. Install,
    ''' remove and tree-display decisions all read this value, so it must be reloaded after profiles
    ''' change.
    ''' </summary>
    Private Sub LoadServiceProfileCounts()
        Try
            If MyServices.Count > 0 Then
                Dim i As Integer = 0
                For i = 0 To MyServices.Count - 1
                    Dim serviceInstance As Integer = i + 1
                    Dim intCount As Integer = MyListenerProfiles.GetEnabledProfiles(serviceInstance).Count
                    MyServices(i).IntegerTag = intCount
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the profile editor for an existing profile ID as a modal dialog. Only an OK result
    ''' rebinds the grid and reselects that profile.
    ''' </summary>
    Private Sub EditListenerProfile(strProfileID As String)
        Try
            If IsNothing(MyListenerProfiles) Then Return
            MouseON()
            Dim frm As frmEditProfile = New frmEditProfile
            frm.ProfileID = strProfileID
            MouseOFF()
            If frm.ShowDialog(Me) = DialogResult.OK Then
                RefreshALLData(strProfileID)
            End If
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' An empty ProfileID opens the editor for a new profile. After OK, whatever ProfileID the
    ''' dialog holds is passed on for selection; an empty value just rebinds without selecting
    ''' anything.
    ''' </summary>
    Private Sub AddNewListenerProfile()
        Try
            If IsNothing(MyListenerProfiles) Then Return
            MouseON()
            Dim frm As frmEditProfile = New frmEditProfile
            frm.ProfileID = ""
            MouseOFF()
            If frm.ShowDialog(Me) = DialogResult.OK Then
                RefreshALLData(frm.ProfileID)
            End If
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rebinds DG1 to a fresh table. When an ID is given, it selects the first cell of the first
    ''' row whose COLPROFILEID text matches exactly. The placeholder label replaces the grid when no
    ''' rows remain. The toolbar text is left to UpdateLabels, and errors are ignored.
    ''' </summary>
    Private Sub RefreshALLData(Optional ByVal selProfileID As String = "")
        Try
            MyDataTable = MyListenerProfiles.ProfilesDataTable
            DG1.DataSource = MyDataTable
            If Len(selProfileID) > 0 Then
                With DG1
                    For i As Integer = 0 To .RowCount - 1
                        If .Rows(i).Cells("COLPROFILEID").Value.ToString = selProfileID Then
                            .Rows(i).Cells(0).Selected = True
                            Exit For
                        End If
                    Next
                End With
            End If
            If DG1.RowCount = 0 Then
                DG1.Visible = False
                lblNoProfiles.Dock = DockStyle.Fill
                lblNoProfiles.Visible = True
            Else
                lblNoProfiles.Visible = False
                DG1.Dock = DockStyle.Fill
                DG1.Visible = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub NewListenerProfileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles NewListenerProfileToolStripMenuItem.Click
        AddNewListenerProfile()
    End Sub

    ''' <summary>
    ''' Opens the help address configured at load. A failure only restores the cursor.
    ''' </summary>
    Private Sub OpenOnlineHelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenOnlineHelpToolStripMenuItem.Click
        Try
            MouseON()
            MyHL7Controller.Utilities.OpenOnlineHelp()
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        ' Toolbar route into the same add-profile flow as the New Listener Profile menu item.
        AddNewListenerProfile()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub DG1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DG1.CellContentClick

    End Sub

    ''' <summary>
    ''' Dispatches on the upper-cased name of the clicked column, so only the edit and delete button
    ''' columns react. A header click reports a -1 index, which makes the column or row lookup
    ''' throw; the empty Catch swallows it.
    ''' </summary>
    Private Sub DG1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DG1.CellClick
        Try
            Dim strPID As String = ""
            Dim strPNAME As String = ""
            Select Case DG1.Columns(e.ColumnIndex).Name.ToUpper
                Case "BTNEDIT"
                    strPID = DG1.Rows(e.RowIndex).Cells("COLPROFILEID").Value.ToString
                    strPNAME = DG1.Rows(e.RowIndex).Cells("COLPROFILENAME").Value.ToString
                    EditListenerProfile(strPID)
                Case "BTNDELETE"
                    strPID = DG1.Rows(e.RowIndex).Cells("COLPROFILEID").Value.ToString
                    strPNAME = DG1.Rows(e.RowIndex).Cells("COLPROFILENAME").Value.ToString
                    ' Deleting needs an explicit Yes. The profile is found by the GUID in
                    ' COLPROFILEID, removed, and the settings are saved before the grid is
                    ' rebound. A failed lookup or delete shows a message and returns without
                    ' saving.
                    If MessageBox.Show("Permanently delete profile: " & strPNAME & "?" & Environment.NewLine & Environment.NewLine & "WARNING: This action cannot be undone. Continue?", "Delete Profile", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        With MyListenerProfiles
                            Dim MyProfile As ListenerProfile = .GetProfileByGUID(strPID)
                            If IsNothing(MyProfile) Then
                                MessageBox.Show("Error retrieving profile to delete!", "Error")
                                Return
                            End If
                            If .DeleteAProfile(MyProfile) = False Then
                                MessageBox.Show(MyListenerProfiles.LastError, "Error")
                                Return
                            End If
                            ' The settings are written right after the delete, so the removal
                            ' persists even if the form is closed next.
                            .SaveSettingsToFile("")
                        End With
                        RefreshALLData()
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Windows services console. On error, the message is shown and the cursor restored.
    ''' </summary>
    Private Sub OpenMSServices()
        Try
            MouseON()
            MyHL7Controller.Utilities.OpenWindowsServices()
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error:OpenWindowsServices()")
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Sends a stop command to every service its controller reports as stoppable, then reports how
    ''' many commands were sent. The refresh before the loop makes IsStoppable reflect the current
    ''' state, and the refresh afterwards redraws the tree and buttons. The window caption shows
    ''' progress and is restored on both the success and error paths.
    ''' </summary>
    Private Sub StopAllServices()
        Dim strCaption As String = Me.Text
        Try
            Dim i As Integer
            Dim intStopRequestCount As Integer = 0
            RefreshAllServicesComplete()
            ' RefreshAllServicesComplete ends by resetting the cursor, so the wait cursor is set
            ' again only after it returns.
            MouseON()
            For i = 0 To MyServices.Count - 1
                Dim MySvc As UPServiceController = MyServices(i)
                If MySvc.IsStoppable Then
                    ' The caption update plus DoEvents shows which instance is being handled
                    ' before StopService is called.
                    Me.Text = "Issuing STOP COMMAND for Service Instance " & (i + 1).ToString
                    My.Application.DoEvents()
                    intStopRequestCount += 1
                    MySvc.StopService()
                End If
                MySvc = Nothing
            Next
            MouseOFF()
            RefreshAllServicesComplete()
            MouseOFF()
            Me.Text = strCaption
            ' Zero commands show no message, and exactly 1 uses the singular wording.
            If intStopRequestCount = 1 Then
                MessageBox.Show("Service STOP Command issued for 1 listener service", "Stop Command Issued")
            ElseIf intStopRequestCount > 1 Then
                MessageBox.Show("Service STOP Command issued for " & intStopRequestCount.ToString & " listener services", "Stop Commands Issued")
            End If
        Catch ex As Exception
            MouseOFF()
            Me.Text = strCaption
            MessageBox.Show(ex.Message, "Error:StopAllServices()")
            RefreshAllServicesComplete()
        End Try
    End Sub


    ''' <summary>
    ''' Works like StopAllServices, using IsStartable and StartService. Which services get started
    ''' depends only on what each controller reports as startable.
    ''' </summary>
    Private Sub StartAllServices()
        Dim strCaption As String = Me.Text
        Try
            Dim i As Integer
            Dim intStartRequestCount As Integer = 0
            RefreshAllServicesComplete()
            Dim intEnabledProfiles As Integer = MyListenerProfiles(0)
            MouseON()
            For i = 0 To MyServices.Count - 1
                Dim MySvc As UPServiceController = MyServices(i)
                If MySvc.IsStartable Then
                    Me.Text = "Issuing START COMMAND for Service Instance " & (i + 1).ToString
                    My.Application.DoEvents()
                    intStartRequestCount += 1
                    MySvc.StartService()
                End If
                MySvc = Nothing
            Next
            MouseOFF()
            RefreshAllServicesComplete()
            MouseOFF()
            Me.Text = strCaption
            If intStartRequestCount = 1 Then
                MessageBox.Show("Service Start Command issued for 1 listener service", "Start Command Issued")
            ElseIf intStartRequestCount > 1 Then
                MessageBox.Show("Service Start Command issued for " & intStartRequestCount.ToString & " listener services", "Start Commands Issued")
            End If
        Catch ex As Exception
            MouseOFF()
            Me.Text = strCaption
            MessageBox.Show(ex.Message, "Error:StartAllServices()")
            RefreshAllServicesComplete()
        End Try
    End Sub

    Private Sub StartServicesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StartServicesToolStripMenuItem.Click
        StartAllServices()
    End Sub

    Private Sub StopServicesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StopServicesToolStripMenuItem.Click
        StopAllServices()
    End Sub

    ''' <summary>
    ''' Returns True if all the registered services are running
    ''' </summary>
    Private Function AllServicesAreRunning() As Boolean
        ' Counts only registered services, so with none registered both counts are 0 and the
        ' result is True. RefreshAllServicesComplete checks AnyServicesAreRegistered before
        ' calling this. Errors read as False.
        Try
            Dim i As Integer
            Dim intRunningCount As Integer = 0
            Dim intRegisteredCount As Integer = 0
            For i = 0 To MyServices.Count - 1
                If MyServices(i).IsRegistered Then
                    intRegisteredCount += 1
                    If MyServices(i).IsRunning Then
                        intRunningCount += 1
                    End If
                End If
            Next
            If intRegisteredCount = intRunningCount Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns true if any listener service is running
    ''' </summary>
    Private Function AnyServicesAreRunning() As Boolean
        ' Unregistered controllers are checked as well. Any error reads as "not running".
        Try
            Dim i As Integer
            For i = 0 To MyServices.Count - 1
                If MyServices(i).IsRunning Then Return True
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns true if there are no enabled profiles for a registered service. i.e. The service is installed but is not required.
    ''' </summary>
    Private Function AnyServiceNeedsRemoving() As Boolean
        ' Depends on IntegerTag, so LoadServiceProfileCounts must have run since the last profile
        ' change. The first registered instance with zero enabled profiles returns True.
        Try
            Dim i As Integer
            For i = 0 To MyServices.Count - 1
                If MyServices(i).IsRegistered Then
                    If MyServices(i).IntegerTag = 0 Then
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True if the number of enabled profiles for the service instance is > 0 but the service is not registered (installed) on the computer.
    ''' </summary>
    Private Function AnyServiceNeedsInstalling() As Boolean
        ' Has the same dependency on fresh IntegerTag values. The first unregistered instance with
        ' at least one enabled profile returns True.
        Try
            Dim i As Integer
            For i = 0 To MyServices.Count - 1
                If MyServices(i).IsRegistered = False Then
                    If MyServices(i).IntegerTag > 0 Then
                        Return True
                    End If
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Return True if at least one listener windows service is registered / installed on the computer.
    ''' </summary>
    Private Function AnyServicesAreRegistered() As Boolean
        ' An error reads as "none registered", which makes RefreshAllServicesComplete disable both
        ' start and stop.
        Try
            Dim i As Integer
            For i = 0 To MyServices.Count - 1
                If MyServices(i).IsRegistered Then Return True
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs enabled profiles inside a separate form instead of through the services, so it refuses
    ''' while any service is running. With exactly one enabled profile no chooser is shown; with
    ''' more, the chooser's selected short names are mapped back to profiles. The main form then
    ''' hides itself and passes itself to the run form as ParentFormObject.
    ''' </summary>
    Private Sub RunProfilesLocally()
        Try
            RefreshAllServicesComplete()
            If AnyServicesAreRunning() Then
                MessageBox.Show("Windows Services cannot be running to 'Run Locally'. Stop all services and try again.", "Service is Running")
                Return
            End If

            Dim intEnabledProfilesCount As Integer = 0
            intEnabledProfilesCount = MyListenerProfiles(0)

            If intEnabledProfilesCount = 0 Then
                MessageBox.Show("There are no enabled profiles to run locally!", "Error")
                Return
            End If

            Dim ProfilesToRun As List(Of ListenerProfile)

            If intEnabledProfilesCount = 1 Then
                ' SERVICEINSTANCE is set to 0 at load, which here selects the enabled profiles of
                ' every instance.
                ProfilesToRun = MyListenerProfiles.GetEnabledProfiles(SERVICEINSTANCE)
            Else
                Dim frm As New frmChooseProfilesToRun
                If frm.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                ' The chooser returns short names, so each is resolved with GetProfileByShortName
                ' rather than with the GUID lookup.
                Dim MyProfileShortNames As List(Of String) = frm.ChosenProfileIDs
                ProfilesToRun = New List(Of ListenerProfile)
                For i As Integer = 0 To MyProfileShortNames.Count - 1
                    Dim MyP As ListenerProfile = MyListenerProfiles.GetProfileByShortName(MyProfileShortNames(i))
                    ProfilesToRun.Add(MyP)
                Next
                MyProfileShortNames = Nothing
            End If

            Dim MyRunObj As frmRunLocally = New frmRunLocally()
            MyRunObj.Icon = Me.Icon
            MyRunObj.ParentFormObject = Me
            MyRunObj.MyProfilesToRun = ProfilesToRun
            Me.Hide()
            MyRunObj.Show()

        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error:RunLocally()")
        End Try
    End Sub

    Private Sub RunLocallyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RunLocallyToolStripMenuItem.Click
        RunProfilesLocally()
    End Sub

    ''' <summary>
    ''' Opens the computer management console through the shared utilities, with the wait cursor
    ''' shown while it starts.
    ''' </summary>
    Private Sub OpenComputerManagement()
        Try
            With MyHL7Controller.Utilities
                MouseON()
                .OpenComputerManager()
                MouseOFF()
            End With
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the task manager through the shell opener. Errors only reset the cursor.
    ''' </summary>
    Private Sub OpenTaskManager()
        Try
            MouseON()
            MyHL7Controller.Utilities.OpenAnyFileOrURL("taskmgr.exe", "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    Private Sub ToolStripButton4_Click(sender As Object, e As EventArgs) Handles ToolStripButton4.Click
        Me.Close()
    End Sub

    Private Sub OpenMSWindowsServicesToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles OpenMSWindowsServicesToolStripMenuItem1.Click
        OpenMSServices()
    End Sub

    Private Sub OpenComputerManagementToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenComputerManagementToolStripMenuItem.Click
        OpenComputerManagement()
    End Sub

    ''' <summary>
    ''' Returns the count plus a noun that is singular only for 1: 1 gives "1 Listener" and 0 gives
    ''' "0 Listeners".
    ''' </summary>
    Private Function LCountString(idx As Integer) As String
        Try
            Dim strAns As String = idx.ToString & " "
            If idx = 1 Then
                strAns = strAns & "Listener"
            Else
                strAns = strAns & "Listeners"
            End If
            Return strAns
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Central refresh for the services tab. It reloads counts and service states, rebuilds the
    ''' child nodes of the TVServices tree, and sets every service-related button and menu item.
    ''' Top-level node i must exist for each controller index i, and it is rewritten in place rather
    ''' than recreated. The method ends by restoring the normal cursor.
    ''' </summary>
    Private Sub RefreshAllServicesComplete()
        Try
            Dim i As Integer = 0
            ' Four slots, one per service instance, where index i matches MyServices(i) and
            ' TVServices.Nodes(i).
            Dim blnInstall(3) As Boolean
            Dim blnRemove(3) As Boolean

            Dim intInstallCount As Integer = 0
            Dim intRemoveCount As Integer = 0
            Dim intInstalledCount As Integer = 0
            Dim intRunningCount As Integer = 0

            MouseON()
            RefreshAllServiceStates()

            With TVServices
                'Clear out any profile nodes
                For i = 0 To .Nodes.Count - 1
                    ' Only top-level nodes stand for services. Clearing their children before
                    ' re-adding them keeps detail lines from piling up on every refresh.
                    If IsNothing(.Nodes(i).Parent) Then
                        .Nodes(i).Nodes.Clear()
                    End If
                Next
            End With


            For i = 0 To MyServices.Count - 1
                blnInstall(i) = False
                blnRemove(i) = False
                With TVServices.Nodes(i)
                    Dim swcX As UPServiceController = MyServices(i)
                    ' An unregistered instance with enabled profiles needs installing; it gets the
                    ' HAND state image and an expanded red note. With no profiles, it is only
                    ' greyed out and collapsed.
                    If Not swcX.IsRegistered Then
                        .Text = "Service Instance " & (i + 1).ToString & " (Not Installed)"
                        'Flag as install required.
                        If swcX.IntegerTag > 0 Then
                            blnInstall(i) = True
                            intInstallCount += 1
                            .StateImageKey = "HAND"
                            Dim MyNode = .Nodes.Add(swcX.IntegerTag.ToString & " enabled listeners. Service needs to be installed")
                            MyNode.ImageKey = "REDBULLET"
                            MyNode.SelectedImageKey = "REDBULLET"
                            .Expand()
                        Else
                            .StateImageKey = "GREYBULLET"
                            Dim MyNode = .Nodes.Add("Not Installed. No enabled profiles assigned to this instance.")
                            MyNode.ImageKey = "GREYBULLET"
                            MyNode.SelectedImageKey = "GREYBULLET"
                            .Collapse()
                        End If
                    Else
                        intInstalledCount += 1
                        ' Every registered instance counts as installed. The heading shows
                        ' Running, or the controller's ServiceState, together with the profile
                        ' count, for example "Service Instance 2 (Running - 1 Listener)".
                        If swcX.IsRunning Then
                            intRunningCount += 1
                            .Text = "Service Instance " & (i + 1).ToString & " (Running - " & LCountString(swcX.IntegerTag) & ")"
                            .StateImageKey = "ONLINE"
                        Else
                            .Text = "Service Instance " & (i + 1).ToString & " (" & swcX.ServiceState.ToString & " - " & LCountString(swcX.IntegerTag) & ")"
                            .StateImageKey = "OFFLINE"
                        End If
                        ' A registered instance with no enabled profiles needs removing and gets
                        ' red detail lines. Otherwise its display name and start mode are listed
                        ' in blue.
                        If swcX.IntegerTag = 0 Then
                            blnRemove(i) = True
                            intRemoveCount += 1
                            .ImageKey = "HAND"
                            .SelectedImageKey = "HAND"
                            Dim MyNode = .Nodes.Add("No enabled listeners. Service needs to be removed")
                            MyNode.ImageKey = "REDBULLET"
                            MyNode.SelectedImageKey = "REDBULLET"
                            Dim MyNode2 = .Nodes.Add("Display Name: " & swcX.DisplayName)
                            MyNode2.ImageKey = "REDBULLET"
                            MyNode2.SelectedImageKey = "REDBULLET"
                            Dim MyNode3 = .Nodes.Add("Start Mode: " & swcX.StartMode)
                            MyNode3.ImageKey = "REDBULLET"
                            MyNode3.SelectedImageKey = "REDBULLET"
                            .Expand()
                        Else
                            .ImageKey = "SERVICE"
                            .SelectedImageKey = "SERVICE"
                            Dim MyNode2 = .Nodes.Add("Display Name: " & swcX.DisplayName)
                            MyNode2.ImageKey = "BLUEBULLET"
                            MyNode2.SelectedImageKey = "BLUEBULLET"
                            Dim MyNode3 = .Nodes.Add("Start Mode: " & swcX.StartMode)
                            MyNode3.ImageKey = "BLUEBULLET"
                            MyNode3.SelectedImageKey = "BLUEBULLET"
                        End If
                    End If
                End With
            Next

            ' The install button handles both installs and removals, so it is enabled when either
            ' one is pending.
            If intInstallCount + intRemoveCount > 0 Then
                btnInstallServices.Enabled = True
            Else
                btnInstallServices.Enabled = False
            End If

            ' Removal is offered only when something is installed and nothing is running.
            If intRunningCount = 0 And intInstalledCount > 0 Then
                btnRemoveServices.Enabled = True
            Else
                btnRemoveServices.Enabled = False
            End If

            ' With no registered service, start and stop are disabled. Run-locally is updated only
            ' in the Else branch, so otherwise it keeps its last state.
            If Not AnyServicesAreRegistered() Then
                btnStartService.Enabled = False
                btnStopService.Enabled = False
            Else
                If AnyServicesAreRunning() Then
                    btnStopService.Enabled = True
                Else
                    btnStopService.Enabled = False
                End If
                ' Start stays available while at least one registered service is not running.
                If AllServicesAreRunning() Then
                    btnStartService.Enabled = False
                Else
                    btnStartService.Enabled = True
                End If
                If AnyServicesAreRunning() Then
                    btnRunlocally.Enabled = False
                Else
                    btnRunlocally.Enabled = True
                End If
            End If

            ' The menu items copy the button states, so both routes allow the same commands.
            StartServicesToolStripMenuItem.Enabled = btnStartService.Enabled
            StopServicesToolStripMenuItem.Enabled = btnStopService.Enabled
            RunLocallyToolStripMenuItem.Enabled = btnRunlocally.Enabled
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnRefreshServices_Click(sender As Object, e As EventArgs) Handles btnRefreshServices.Click
        RefreshAllServicesComplete()
    End Sub

    ''' <summary>
    ''' The services tab, index 1, is refreshed each time it is selected.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        Try
            If TabControl1.SelectedIndex = 1 Then
                RefreshAllServicesComplete()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Brings every instance in line with its profile count: unregistered instances that have
    ''' enabled profiles are installed, and registered ones that have none are removed. The opening
    ''' refresh recomputes the button state, so a click that arrives after the situation changed
    ''' does nothing. A running instance that needs removing is reported and skipped, and the loop
    ''' moves on to the next one.
    ''' </summary>
    Private Sub btnInstallServices_Click(sender As Object, e As EventArgs) Handles btnInstallServices.Click
        Try
            RefreshAllServicesComplete()
            If btnInstallServices.Enabled = False Then Return
            Dim intEnabledProfiles As Integer = MyListenerProfiles(0)
            MouseON()
            For i As Integer = 0 To MyServices.Count - 1
                Dim MyService As UPServiceController = MyServices(i)
                If Not MyService.IsRegistered Then
                    'Install if needed.
                    If MyService.IntegerTag > 0 Then
                        'Install the service
                        InstallAService(MyService.Tag)
                    End If
                Else
                    If MyService.IntegerTag = 0 Then
                        'Installed, but must be removed
                        If MyService.IsRunning Then
                            ' The wait cursor is lifted around the message box and restored for
                            ' the rest of the loop.
                            MouseOFF()
                            MessageBox.Show("Service Instance " & (i + 1).ToString & " must be stopped before it can be removed!", "Error")
                            MouseON()
                        Else
                            RemoveAService(MyService.Tag)
                        End If
                    End If
                End If
                MyService = Nothing
            Next
            MouseOFF()
            RefreshAllServicesComplete() 'also turns mouse off
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error Installing Services")
        End Try
    End Sub

    ''' <summary>
    ''' Removes every registered instance, whatever its profile count, but only after confirmation
    ''' and only when none is running. The installed and running counts are taken again here rather
    ''' than relying on the button state alone.
    ''' </summary>
    Private Sub btnRemoveServices_Click(sender As Object, e As EventArgs) Handles btnRemoveServices.Click
        Try
            RefreshAllServicesComplete()
            If btnRemoveServices.Enabled = False Then Return
            Dim intInstalledCount As Integer = 0
            Dim intRunningCount As Integer = 0
            Dim i As Integer
            For i = 0 To MyServices.Count - 1
                Dim MyService As UPServiceController = MyServices(i)
                If MyService.IsRegistered Then
                    intInstalledCount += 1
                    If MyService.IsRunning Then
                        intRunningCount += 1
                    End If
                End If
                MyService = Nothing
            Next
            Dim strMsg As String = "Are you sure you want to remove the Listener service(s) from the MS Windows Services on this computer?"
            If intInstalledCount = 0 Then Return
            If intRunningCount > 0 Then
                strMsg = "You must STOP all running listener services before you can remove them."
                MessageBox.Show(strMsg, "Service is Running")
                Return
            End If
            ' The confirmation text is singular or plural depending on the installed count.
            If intInstalledCount > 1 Then
                strMsg = "Are you sure you want to remove the Listener services from the MS Windows Services on this computer?"
            Else
                strMsg = "Are you sure you want to remove the Listener service from the MS Windows Services on this computer?"
            End If
            If MessageBox.Show(strMsg, "Uninstall Services", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                MouseON()
                For i = 0 To MyServices.Count - 1
                    Dim MyService As UPServiceController = MyServices(i)
                    If MyService.IsRegistered Then
                        RemoveAService(MyService.Tag)
                    End If
                    MyService = Nothing
                Next
                MouseOFF()
                RefreshAllServicesComplete() 'also turns mouse off
            End If
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error Installing Services")
        End Try
    End Sub

    ''' <summary>
    ''' Releases the stored images when the window closes. Errors are ignored, so closing is never
    ''' blocked.
    ''' </summary>
    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            MyImageList.Clear()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnStopService_Click(sender As Object, e As EventArgs) Handles btnStopService.Click
        StopAllServices()
    End Sub

    Private Sub btnStartService_Click(sender As Object, e As EventArgs) Handles btnStartService.Click
        StartAllServices()
    End Sub

    Private Sub btnRunlocally_Click(sender As Object, e As EventArgs) Handles btnRunlocally.Click
        RunProfilesLocally()
    End Sub

    Private Sub btnOpenServices_Click(sender As Object, e As EventArgs) Handles btnOpenServices.Click
        OpenMSServices()
    End Sub

    Private Sub btnOpenComputerManager_Click(sender As Object, e As EventArgs) Handles btnOpenComputerManager.Click
        OpenComputerManagement()
    End Sub

    ''' <summary>
    ''' Refreshes service states just before the drop-down opens, so its start, stop and run-locally
    ''' items match the current state.
    ''' </summary>
    Private Sub ToolStripDropDownButton1_DropDownOpening(sender As Object, e As EventArgs) Handles ToolStripDropDownButton1.DropDownOpening
        Try
            RefreshAllServicesComplete()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens the monitor program only if its executable is present in the installation folder;
    ''' otherwise it shows a not-found message.
    ''' </summary>
    Private Sub OpenListenerMonitorToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenListenerMonitorToolStripMenuItem.Click
        Try
            Dim strF As String = MyHL7Controller.Utilities.InstallationFolder & "UPSQLListenerMonitor.exe"
            If File.Exists(strF) Then
                MouseON()
                MyHL7Controller.Utilities.OpenAnyFileOrURL(strF, "")
                MouseOFF()
            Else
                MessageBox.Show("UPSQLListenerMonitor.exe not found in installation folder!", "Error")
            End If
        Catch ex As Exception
            MouseOFF()
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' On OK, the profiles object is reloaded before the grid is rebound, so the grid shows the
    ''' stored data as it stands after the dialog closed.
    ''' </summary>
    Private Sub ShowGlobalSettings()
        Try
            Dim frm As frmGlobalSettings = New frmGlobalSettings
            If frm.ShowDialog(Me) = DialogResult.OK Then
                MyListenerProfiles.Refresh()
                RefreshALLData()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ToolStripButtonGlobalSettings_Click(sender As Object, e As EventArgs) Handles ToolStripButtonGlobalSettings.Click
        Try
            ShowGlobalSettings()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each download item asks for confirmation and, on Yes, hands the installer address to the
    ''' shell opener. No returns without opening anything, and errors only restore the cursor.
    ''' </summary>
    Private Sub Router32BitInstallationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Router32BitInstallationToolStripMenuItem.Click
        Try
            Dim msg As String = "You have selected the option to download and install the AlraRix UltraPort HL7 TCP/IP Router application (32-Bit). To do this you must be connected to the internet. The installation file is a MicroSoft Installer package which is freely redistributable. " & Environment.NewLine & Environment.NewLine & "This means that when prompted you can opt to save the file and install it on as many computers as you wish. The software itself has a free evaluation period after which you will need to purchase an appropriate license." & Environment.NewLine & Environment.NewLine & "Continue?"
            ' The dialog offers only Yes and No, so anything other than No carries on to the
            ' download.
            If MessageBox.Show(msg, "Download UltraPort Router (32-Bit)", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                Return
            End If
            MouseON()

            msg = "https://www.vendor.example/CymeTia/Downloads/UltraportRouter.msi"
            MyHL7Controller.Utilities.OpenAnyFileOrURL(msg, "")

            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the 32-bit router item, using the 64-bit installer address.
    ''' </summary>
    Private Sub Router64BitInstallationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Router64BitInstallationToolStripMenuItem.Click
        Try
            Dim msg As String = "You have selected the option to download and install the AlraRix UltraPort HL7 TCP/IP Router application (64-Bit). To do this you must be connected to the internet. The installation file is a MicroSoft Installer package which is freely redistributable. " & Environment.NewLine & Environment.NewLine & "This means that when prompted you can opt to save the file and install it on as many computers as you wish. The software itself has a free evaluation period after which you will need to purchase an appropriate license." & Environment.NewLine & Environment.NewLine & "Continue?"
            If MessageBox.Show(msg, "Download UltraPort Router (64-Bit)", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                Return
            End If
            MouseON()

            msg = "https://www.vendor.example/CymeTia/Downloads/UltraportRouter64.msi"
            MyHL7Controller.Utilities.OpenAnyFileOrURL(msg, "")

            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    ''' <summary>
    ''' Same confirm-then-open flow, for the 32-bit simulator installer.
    ''' </summary>
    Private Sub Simulator32BitInstallationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Simulator32BitInstallationToolStripMenuItem.Click
        Try
            Dim msg As String = "You have selected the option to download and install the UltraPort HL7 TCP/IP Router Simulator application (32-Bit). To do this you must be connected to the internet. The installation file is a MicroSoft Installer package which is freely redistributable.  This means that when prompted you can opt to save the file and install it on as many computers as you wish." & Environment.NewLine & Environment.NewLine & "Continue?"
            If MessageBox.Show(msg, "Download Router Simulator (32-Bit)", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                Return
            End If
            MouseON()

            msg = "https://www.vendor.example/CymeTia/Downloads/CymeTiaSimulator.msi"
            MyHL7Controller.Utilities.OpenAnyFileOrURL(msg, "")

            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    ''' <summary>
    ''' Same confirm-then-open flow, for the 64-bit simulator installer.
    ''' </summary>
    Private Sub Simulator64BitInstallationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Simulator64BitInstallationToolStripMenuItem.Click
        Try
            Dim msg As String = "You have selected the option to download and install the UltraPort HL7 TCP/IP Router Simulator application (64-Bit). To do this you must be connected to the internet. The installation file is a MicroSoft Installer package which is freely redistributable.  This means that when prompted you can opt to save the file and install it on as many computers as you wish." & Environment.NewLine & Environment.NewLine & "Continue?"
            If MessageBox.Show(msg, "Download Router Simulator (64-Bit)", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                Return
            End If
            MouseON()

            msg = "https://www.vendor.example/CymeTia/Downloads/CymeTiaSimulator64.msi"
            MyHL7Controller.Utilities.OpenAnyFileOrURL(msg, "")

            MouseOFF()
        Catch ex As Exception
            MouseOFF()

        End Try
    End Sub

    Private Sub GlobalSettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GlobalSettingsToolStripMenuItem.Click
        Try
            ShowGlobalSettings()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the About dialog modally, without an owner form.
    ''' </summary>
    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Try
            Dim MyFrm As frmAbout = New frmAbout
            MyFrm.ShowDialog()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OpenTheTaskManagerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenTheTaskManagerToolStripMenuItem.Click
        OpenTaskManager()
    End Sub

    ''' <summary>
    ''' Opens the installation folder through the shell opener. Errors only reset the cursor.
    ''' </summary>
    Private Sub OpenTheInstallationFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenTheInstallationFolderToolStripMenuItem.Click
        Try
            Dim strF As String = MyHL7Controller.Utilities.InstallationFolder
            MouseON()
            MyHL7Controller.Utilities.OpenAnyFileOrURL(strF, "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the logs folder when it is missing and checks again before opening it, so a failed
    ''' creation shows a message instead of trying to open a path that does not exist.
    ''' </summary>
    Private Sub OpenTheSystemLogsFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenTheSystemLogsFolderToolStripMenuItem.Click
        Try
            Dim strF As String = MyHL7Controller.Utilities.InstallationFolder & "Logs\"
            If Not Directory.Exists(strF) Then
                ' CreateDirectory also creates any missing parent folders along the path.
                Directory.CreateDirectory(strF)
                Application.DoEvents()
                If Not Directory.Exists(strF) Then
                    MessageBox.Show("ERROR! Logs folder was not found and could not be created!" & DoubleNewLine() & strF, "File Access Error!")
                    Return
                End If
            End If
            MouseON()
            MyHL7Controller.Utilities.OpenAnyFileOrURL(strF, "")
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub

    Private Sub ToolStripButton5_Click(sender As Object, e As EventArgs) Handles ToolStripButton5.Click
        ViewSystemReport()
    End Sub

    ''' <summary>
    ''' Requires at least two profiles and no running services. The services are refreshed first, so
    ''' the running check uses current state. On OK, both the grid and the toolbar label are
    ''' refreshed.
    ''' </summary>
    Private Sub MultiProfileToolsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MultiProfileToolsToolStripMenuItem.Click
        Try
            If MyListenerProfiles.ProfilesCount < 2 Then
                MessageBox.Show("You can only use the Multi-Profile tools if you have more than 1 listener profile.", "Restricted")
                Return
            End If
            MouseON()
            RefreshAllServicesComplete()
            MouseOFF()
            If AnyServicesAreRunning() Then
                MessageBox.Show("You cannot access the Multi-Profile tools window if the MS Windows Services are running! Stop the UltraPort Listener Services and try again.", "Services Running")
                Return
            End If
            Dim frm As frmMultiPortTools = New frmMultiPortTools
            If frm.ShowDialog(Me) = DialogResult.OK Then
                RefreshALLData()
                UpdateLabels()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The same online help action as the Open Online Help menu item.
    ''' </summary>
    Private Sub ToolStripButton2_Click(sender As Object, e As EventArgs) Handles ToolStripButton2.Click
        Try
            MouseON()
            MyHL7Controller.Utilities.OpenOnlineHelp()
            MouseOFF()
        Catch ex As Exception
            MouseOFF()
        End Try
    End Sub


    ''' <summary>
    ''' Clears the clipboard, puts a newly generated GUID string on it, and confirms with an info
    ''' box. Each click produces a different value.
    ''' </summary>
    Private Sub EULAEndUserLicenseAgreementToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EULAEndUserLicenseAgreementToolStripMenuItem.Click
        Clipboard.Clear()
        Clipboard.SetText(Guid.NewGuid.ToString)
        InfoBox("GUID Is On the Clipboard", "Info")
    End Sub

End Class
