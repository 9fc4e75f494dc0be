Imports UltraPortHL7FW462

''' <summary>
''' Creates (ProfileID "") or edits (ProfileID of the profile) one listener profile. Nothing changes
''' until OK, which writes every attribute the profile saves and saves the profiles file; after OK,
''' ProfileID holds the profile's ID.
''' </summary>
Friend Class frmEditProfile
    ''' <summary>
    ''' The caller sets this before showing the form. Load and OK both test it for "", so it must
    ''' not change while the form is open.
    ''' </summary>
    Public Property ProfileID As String = ""
    ''' <summary>
    ''' Holds the MSH rules from Load until OK, because no control shows them. OK saves them only
    ''' while chkMSHValidation is ticked, so unticking the box drops the rules from the saved
    ''' profile.
    ''' </summary>
    Private MyValidationXML As String = ""
    ''' <summary>
    ''' Used only in Load, to turn the default framing bytes into the hex text the delimiter boxes
    ''' hold.
    ''' </summary>
    Private MyUtilities As New UltraPortHL7Controller.HL7Utilities

    Private Sub frmEditProfile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim oProfile As ListenerProfile
        If ProfileID.Length = 0 Then
            ' A new profile starts with the next free short name and the MLLP framing.
            oProfile = New ListenerProfile
            oProfile.IsEnabled = True
            oProfile.ProfileShortName = MyListenerProfiles.GetNextShortName
            ' The defaults take the hyphen-joined hex form that OK later writes back unchanged
            ' from the text boxes.
            oProfile.BOMString = MyUtilities.ToAsciiHexString(MyUtilities.ANSIBOM, "-")
            oProfile.EOMString = MyUtilities.ToAsciiHexString(MyUtilities.ANSIEOM, "-")
            oProfile.SOMString = MyUtilities.ToAsciiHexString(MyUtilities.ANSISegmentDelimiter, "-")
            Me.Text = "New Listener Profile"
        Else
            ' A failed lookup shows LastError. Setting DialogResult inside Load closes the modal
            ' dialog before the user can edit anything.
            oProfile = MyListenerProfiles.GetProfileByGUID(ProfileID)
            If oProfile Is Nothing Then
                MessageBox.Show(MyListenerProfiles.LastError, "Error")
                DialogResult = DialogResult.Cancel
                Return
            End If
            Me.Text = "Listener Profile: " & oProfile.ProfileName
        End If
        With oProfile
            chkEnabled.Checked = .IsEnabled
            txtProfileName.Text = .ProfileName
            txtShortName.Text = .ProfileShortName
            ' NumericUpDown.Value throws outside Minimum..Maximum, so the saved value is clamped.
            ' A stored value below Minimum shows as Minimum, and OK would then save Minimum.
            nudPort.Value = Math.Max(nudPort.Minimum, Math.Min(nudPort.Maximum, .HL7PortNumber))
            ' Instances are stored from 1 and the combo counts from 0 with four items.
            ' ServiceInstance 0 or 1 selects index 0, 7 selects index 3, and OK adds the 1 back.
            cboServiceInstance.SelectedIndex = Math.Max(0, Math.Min(3, .ServiceInstance - 1))
            txtAPIKeyFile.Text = .APIKeyFile
            ' The enum value is used directly as the index, clamped to 0..2. OK casts the index
            ' back to WaitForAckTypeEnum, so the combo's item order must follow the enum values.
            cboAckType.SelectedIndex = Math.Max(0, Math.Min(2, CInt(.AckType)))
            txtBOM.Text = .BOMString
            txtEOM.Text = .EOMString
            txtSegmentDelimiter.Text = .SOMString
            nudGovernorWait.Value = Math.Max(nudGovernorWait.Minimum, Math.Min(nudGovernorWait.Maximum, .GovernorWait))
            chkUseCACE.Checked = .UseCACEAcks
            chkUseIdleTimeOut.Checked = .UseIdleTimeOut
            nudIdleTimeOut.Value = Math.Max(nudIdleTimeOut.Minimum, Math.Min(nudIdleTimeOut.Maximum, .IdleTimeOutMinutes))
            chkUseMsgEventInNak.Checked = .UseMsgEventInNak
            ' Any nonzero stored number ticks the box. OK writes back 1 or 0, so a stored 5 is
            ' saved as 1.
            chkUseMSH10InACK.Checked = .UseMSH10InACK <> 0
            chkIncludeMessageID.Checked = .IncludeMessageIDInACKS
            chkDebugLogging.Checked = .EnableDebugLogging
            chkRunStoredProcedure.Checked = .RunStoredProcedure
            txtProcedureName.Text = .StoredProcedureName
            chkMSHValidation.Checked = .MSHValidation
            MyValidationXML = .MSHValidationXML
            txtUserNotes.Text = .UserNotes
        End With
    End Sub

    Private Sub btnAPIKeyFile_Click(sender As Object, e As EventArgs) Handles btnAPIKeyFile.Click
        Using dlg As New OpenFileDialog
            dlg.Title = "SQL Schema Engine API Key File"
            dlg.Filter = "All Files (*.*)|*.*"
            dlg.FileName = txtAPIKeyFile.Text
            ' The path changes only when the dialog is accepted.
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtAPIKeyFile.Text = dlg.FileName
        End Using
    End Sub

    ''' <summary>The three delimiters are chosen as hyphen-separated hex codes in frmChooseAscii.</summary>
    Private Sub ChooseAscii(ByVal oText As TextBox, ByVal strCaption As String)
        Dim frm As New frmChooseAscii
        frm.strCaption = strCaption
        frm.strAscii = oText.Text
        ' The box's current text is handed in and replaced only on OK, so Cancel leaves the
        ' delimiter as it was.
        If frm.ShowDialog(Me) = DialogResult.OK Then oText.Text = frm.strAscii
    End Sub

    Private Sub btnBOM_Click(sender As Object, e As EventArgs) Handles btnBOM.Click
        ChooseAscii(txtBOM, "Start Of Message (BOM)")
    End Sub

    Private Sub btnEOM_Click(sender As Object, e As EventArgs) Handles btnEOM.Click
        ChooseAscii(txtEOM, "End Of Message (EOM)")
    End Sub

    Private Sub btnSegmentDelimiter_Click(sender As Object, e As EventArgs) Handles btnSegmentDelimiter.Click
        ChooseAscii(txtSegmentDelimiter, "Segment Delimiter")
    End Sub

    Private Sub btnMSHRules_Click(sender As Object, e As EventArgs) Handles btnMSHRules.Click
        Dim frm As New frmMSHValidation
        frm.ProfileName = txtProfileName.Text
        frm.ValidationXML = MyValidationXML
        If frm.ShowDialog(Me) = DialogResult.OK Then
            ' Accepting rules also ticks the box, because OK discards MyValidationXML while it is
            ' unchecked.
            MyValidationXML = frm.ValidationXML
            chkMSHValidation.Checked = True
        End If
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Try
            ' Only the name and the three delimiters are checked here. Every other value comes
            ' from a control that already limits its range.
            If txtProfileName.Text.Trim.Length = 0 Then
                MessageBox.Show("Enter a profile name.", "Profile Name")
                Return
            End If
            If txtBOM.Text.Length = 0 OrElse txtEOM.Text.Length = 0 OrElse txtSegmentDelimiter.Text.Length = 0 Then
                MessageBox.Show("Choose the start of message, end of message and segment delimiter characters.", "Delimiters")
                Return
            End If
            ' Worked out once, because the save-failure path below needs it to decide whether to
            ' remove the profile again.
            Dim blnNew As Boolean = ProfileID.Length = 0
            Dim oProfile As ListenerProfile
            If blnNew Then
                oProfile = New ListenerProfile
                ' A new profile gets its ID only here, and the ID is handed back through ProfileID
                ' after a successful save.
                oProfile.ProfileID = modCreateGuid()
                ' The global log settings, as Refresh copies them into each profile it loads.
                oProfile.KeepLogsForDays = MyListenerProfiles.KeepLogsForDays
                oProfile.KeepTrafficLog = MyListenerProfiles.KeepTrafficLog
                oProfile.TrafficLogFolder = MyListenerProfiles.TrafficLogFolder
                oProfile.LogLevel = MyListenerProfiles.LogLevel
            Else
                ' The profile is fetched again rather than kept from Load, so OK writes into the
                ' object MyListenerProfiles holds.
                oProfile = MyListenerProfiles.GetProfileByGUID(ProfileID)
                If oProfile Is Nothing Then
                    MessageBox.Show(MyListenerProfiles.LastError, "Error")
                    Return
                End If
            End If
            With oProfile
                .IsEnabled = chkEnabled.Checked
                .ProfileName = txtProfileName.Text.Trim
                .ProfileShortName = txtShortName.Text
                .HL7PortNumber = CInt(nudPort.Value)
                ' Undoes the 0-based index that Load derived from the stored value.
                .ServiceInstance = cboServiceInstance.SelectedIndex + 1
                .APIKeyFile = txtAPIKeyFile.Text.Trim
                ' Relies on the combo's item order matching WaitForAckTypeEnum, as in Load.
                .AckType = CType(cboAckType.SelectedIndex, WaitForAckTypeEnum)
                .BOMString = txtBOM.Text
                .EOMString = txtEOM.Text
                .SOMString = txtSegmentDelimiter.Text
                .GovernorWait = CInt(nudGovernorWait.Value)
                .UseCACEAcks = chkUseCACE.Checked
                .UseIdleTimeOut = chkUseIdleTimeOut.Checked
                .IdleTimeOutMinutes = CInt(nudIdleTimeOut.Value)
                .UseMsgEventInNak = chkUseMsgEventInNak.Checked
                .UseMSH10InACK = If(chkUseMSH10InACK.Checked, 1, 0)
                .IncludeMessageIDInACKS = chkIncludeMessageID.Checked
                .EnableDebugLogging = chkDebugLogging.Checked
                .RunStoredProcedure = chkRunStoredProcedure.Checked
                .StoredProcedureName = txtProcedureName.Text.Trim
                .MSHValidation = chkMSHValidation.Checked
                ' With the box unticked, "" is stored and any rules edited in frmMSHValidation are
                ' dropped.
                .MSHValidationXML = If(chkMSHValidation.Checked, MyValidationXML, "")
                .UserNotes = txtUserNotes.Text
                .LastModified = Date.Now
            End With
            ' A new profile must be in the list before the save, or the file would not contain it.
            If blnNew Then MyListenerProfiles.AddProfile(oProfile)
            If Not MyListenerProfiles.SaveSettingsToFile("") Then
                Dim strError As String = MyListenerProfiles.LastError
                ' LastError is read before DeleteAProfile runs, so the message shown is the one
                ' from the save. The new profile is removed so the list does not keep a profile
                ' the save failed to write.
                If blnNew Then MyListenerProfiles.DeleteAProfile(oProfile)
                MessageBox.Show(strError, "Error Saving Profile")
                Return
            End If
            ' ProfileID and DialogResult are set only after a successful save, so a caller that
            ' sees OK can rely on the ID.
            ProfileID = oProfile.ProfileID
            DialogResult = DialogResult.OK
        Catch ex As Exception
            ' Any exception leaves the dialog open with the user's entries intact.
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
