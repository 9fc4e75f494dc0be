''' <summary>
''' Edits EdanConfig.xml (beside the program) through EdanProfile: the monitor's address and port,
''' the SQL listener port, the polling interval, SCRUBHL7, the API key file and the measurements.
''' </summary>
Public Class FrmMain
    Private MyProfile As EdanProfile
    Private MyMeasurements As DataTable

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A new profile is created on each load, and its values fill the fields below.
        MyProfile = New EdanProfile()
        TextBoxIPAddress.Text = MyProfile.IPAddress
        TextBoxPort.Text = MyProfile.PortNumber.ToString
        TextBoxListenerPort.Text = MyProfile.ListenerPort.ToString
        TextBoxInterval.Text = MyProfile.PollingInterval.ToString
        TextBoxKeyFile.Text = MyProfile.SQLAPIKeyFile
        CheckBoxScrub.Checked = MyProfile.ScrubHL7Measurements
        MyMeasurements = BlankMeasurementsTable()
        ' These defaults give rows added in the grid "" and False instead of DBNull.
        MyMeasurements.Columns("MEASUREMENT").DefaultValue = ""
        MyMeasurements.Columns("ISENABLED").DefaultValue = False
        For Each m As InterfaceMeasurement In MyProfile.ListOfMeasurements.Values
            ' Values go in by column position: name, DisplayValue and IsRequired.
            MyMeasurements.Rows.Add(m.MeasurementName, m.DisplayValue, m.IsRequired)
        Next
        GridMeasurements.DataSource = MyMeasurements.DefaultView
    End Sub

    ''' <summary>
    ''' Copies the form into the profile. A port or interval that is not a number becomes 0, which
    ''' Validate reports.
    ''' </summary>
    Private Sub FormToProfile()
        ' Commits a cell still being edited, so SetListOfMeasurements sees it.
        GridMeasurements.EndEdit()
        ' Earlier errors are cleared, so LastError reflects only this pass.
        MyProfile.ClearErrors()
        MyProfile.IPAddress = TextBoxIPAddress.Text.Trim
        ' Val reads leading digits and ignores the rest: "8080x" gives 8080, and "abc" gives 0.
        MyProfile.PortNumber = CInt(Val(TextBoxPort.Text))
        MyProfile.ListenerPort = CInt(Val(TextBoxListenerPort.Text))
        MyProfile.PollingInterval = CInt(Val(TextBoxInterval.Text))
        MyProfile.SQLAPIKeyFile = TextBoxKeyFile.Text.Trim
        MyProfile.ScrubHL7Measurements = CheckBoxScrub.Checked
        MyProfile.SetListOfMeasurements(MyMeasurements)
    End Sub

    Private Sub ButtonValidate_Click(sender As Object, e As EventArgs) Handles ButtonValidate.Click
        FormToProfile()
        If MyProfile.Validate() Then
            InfoBox("The configuration is valid.", "Validate")
        Else
            ErrorBox(MyProfile.LastError, "Validate")
        End If
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        FormToProfile()
        If MyProfile.SaveConfiguration(True) Then
            InfoBox("Saved to " & MyProfile.MyConfigFile, "Save")
        Else
            ErrorBox(MyProfile.LastError, "Save")
        End If
    End Sub

    Private Sub ButtonKeyFile_Click(sender As Object, e As EventArgs) Handles ButtonKeyFile.Click
        Using dlg As New OpenFileDialog
            dlg.FileName = TextBoxKeyFile.Text
            ' Cancel leaves the text box unchanged.
            If dlg.ShowDialog(Me) = DialogResult.OK Then TextBoxKeyFile.Text = dlg.FileName
        End Using
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
        Me.Close()
    End Sub
End Class
