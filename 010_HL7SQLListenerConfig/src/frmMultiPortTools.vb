''' <summary>
''' Changes several profiles at once: which are enabled, their port numbers and the service
''' instance that runs them. The changes are made in a copy of the profiles table and reach the
''' profiles file only on Save.
''' </summary>
Friend Class frmMultiPortTools
    ''' <summary>
    ''' All edits go into this table, and profiles change only when OK copies the rows back.
    ''' </summary>
    Private MyDataTable As DataTable

    Private Sub frmMultiPortTools_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MyDataTable = MyListenerProfiles.ProfilesDataTable
        DG1.DataSource = MyDataTable.DefaultView
        ' PROFILEID stays in the table even while hidden, because OK needs it to find each
        ' profile.
        For Each strHidden As String In {"FILEEXTENSION", "THROTTLE", "DATAFOLDER", "PROFILEID"}
            DG1.Columns(strHidden).Visible = False
        Next
        ' The names are shown for reference only, and OK does not copy them back.
        DG1.Columns("PROFILENAME").ReadOnly = True
        DG1.Columns("SHORTNAME").ReadOnly = True
        cboInstance.SelectedIndex = 0
    End Sub

    Private Sub SetAll(ByVal strColumn As String, ByVal oValue As Object)
        ' Commits a cell still being edited first, so the value typed into it does not override
        ' the change made here.
        DG1.EndEdit()
        ' Goes through DefaultView, so only the rows shown are changed, in the order shown.
        For Each oRow As DataRowView In MyDataTable.DefaultView
            oRow(strColumn) = oValue
        Next
    End Sub

    Private Sub btnEnableAll_Click(sender As Object, e As EventArgs) Handles btnEnableAll.Click
        SetAll("ISENABLED", True)
    End Sub

    Private Sub btnDisableAll_Click(sender As Object, e As EventArgs) Handles btnDisableAll.Click
        SetAll("ISENABLED", False)
    End Sub

    Private Sub btnSetInstance_Click(sender As Object, e As EventArgs) Handles btnSetInstance.Click
        SetAll("SERVICEINSTANCE", cboInstance.SelectedIndex + 1)
    End Sub

    ''' <summary>Gives the profiles consecutive port numbers in the order shown, from the chosen one.</summary>
    Private Sub btnNumberPorts_Click(sender As Object, e As EventArgs) Handles btnNumberPorts.Click
        DG1.EndEdit()
        ' Ports are numbered in the grid's current order. From 5000 with three rows shown, they
        ' get 5000, 5001 and 5002.
        Dim intPort As Integer = CInt(nudFirstPort.Value)
        For Each oRow As DataRowView In MyDataTable.DefaultView
            oRow("PORTNUMBER") = intPort
            intPort += 1
        Next
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Try
            DG1.EndEdit()
            ' Every row is checked before any profile changes, so one bad row changes nothing.
            For Each oRow As DataRow In MyDataTable.Rows
                If Not ValidPortNumber(CInt(oRow("PORTNUMBER"))) OrElse CInt(oRow("SERVICEINSTANCE")) < 1 OrElse CInt(oRow("SERVICEINSTANCE")) > 4 Then
                    MessageBox.Show("Profile " & oRow("PROFILENAME").ToString & ": the port must be 1 to 65535 and the service instance 1 to 4.", "Invalid Value")
                    Return
                End If
            Next
            For Each oRow As DataRow In MyDataTable.Rows
                Dim oProfile As ListenerProfile = MyListenerProfiles.GetProfileByGUID(oRow("PROFILEID").ToString)
                ' A row whose profile can no longer be found is skipped without a message.
                If oProfile Is Nothing Then Continue For
                oProfile.IsEnabled = CBool(oRow("ISENABLED"))
                oProfile.HL7PortNumber = CInt(oRow("PORTNUMBER"))
                oProfile.ServiceInstance = CInt(oRow("SERVICEINSTANCE"))
                oProfile.LastModified = Date.Now
            Next
            ' Saves every profile at once. On failure, the dialog stays open with the table's
            ' values.
            If Not MyListenerProfiles.SaveSettingsToFile("") Then
                MessageBox.Show(MyListenerProfiles.LastError, "Error Saving Profiles")
                Return
            End If
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
