''' <summary>
''' Edits the root attributes of the profiles file (KEEPTRAFFICLOG, TRAFFICLOGFOLDER, KEEPLOGS,
''' SAVEACKS, LOGLEVEL, RESTRICTCPU, PP) and saves the file on OK.
''' </summary>
Friend Class frmGlobalSettings

    Private Sub frmGlobalSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        With MyListenerProfiles
            chkKeepTrafficLog.Checked = .KeepTrafficLog
            txtTrafficLogFolder.Text = .TrafficLogFolder
            chkSaveAcks.Checked = .SaveAcks
            ' Clamped because NumericUpDown.Value throws outside Minimum..Maximum.
            nudKeepLogs.Value = Math.Max(nudKeepLogs.Minimum, Math.Min(nudKeepLogs.Maximum, .KeepLogsForDays))
            ' LogLevel and IntProcessPriority are used directly as indexes, into three and four
            ' items respectively.
            cboLogLevel.SelectedIndex = Math.Max(0, Math.Min(2, .LogLevel))
            chkRestrictCPU.Checked = .UseSingleCPU
            cboPriority.SelectedIndex = Math.Max(0, Math.Min(3, .IntProcessPriority))
        End With
    End Sub

    Private Sub btnBrowseFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseFolder.Click
        Using dlg As New FolderBrowserDialog
            dlg.SelectedPath = txtTrafficLogFolder.Text
            ' Adds the trailing separator the same way OK does, so the text box always shows the
            ' folder as it will be saved.
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtTrafficLogFolder.Text = AddBackSlash(dlg.SelectedPath)
        End Using
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Try
            ' The traffic log file name is appended to the folder, so the folder ends with a separator.
            Dim strFolder As String = AddBackSlash(txtTrafficLogFolder.Text.Trim)
            ' The folder is checked or created only when traffic logging is on. With logging off,
            ' the typed text is saved as it stands.
            If chkKeepTrafficLog.Checked AndAlso Not CreateAFolder(strFolder) Then
                MessageBox.Show("Choose a traffic logs folder that exists or can be created.", "Traffic Logs Folder")
                Return
            End If
            With MyListenerProfiles
                ' Values are copied only after the folder check passes. A failed save keeps them
                ' in memory but leaves the dialog open.
                .KeepTrafficLog = chkKeepTrafficLog.Checked
                .TrafficLogFolder = strFolder
                .SaveAcks = chkSaveAcks.Checked
                .KeepLogsForDays = CInt(nudKeepLogs.Value)
                .LogLevel = cboLogLevel.SelectedIndex
                .UseSingleCPU = chkRestrictCPU.Checked
                .IntProcessPriority = cboPriority.SelectedIndex
                If Not .SaveSettingsToFile("") Then
                    MessageBox.Show(.LastError, "Error Saving Settings")
                    Return
                End If
            End With
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
