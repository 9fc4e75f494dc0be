''' <summary>
''' Edits MindRayConfig.xml in the installation folder through CalviRexProfile: loads it on start,
''' checks it with Validate and writes it with SaveConfiguration (validated first).
''' </summary>
Public Class FrmConfig
    Inherits Form

    Friend MyProfile As New CalviRexProfile
    Friend TextIPAddress As New TextBox With {.Width = 200}
    ''' <summary>
    ''' NumericUpDown's Minimum defaults to 0, so negative values cannot be entered.
    ''' </summary>
    Friend NumPort As New NumericUpDown With {.Maximum = 99999}
    Friend NumListenerPort As New NumericUpDown With {.Maximum = 99999}
    Friend NumInterval As New NumericUpDown With {.Maximum = 86400}
    Friend TextKeyFile As New TextBox With {.Width = 300}
    Friend TextMSH10 As New TextBox With {.Width = 200}
    Friend CheckRawOutput As New CheckBox With {.Text = "Create Rawoutput.txt", .AutoSize = True}
    Friend CheckInterim As New CheckBox With {.Text = "Create interim HL7 files", .AutoSize = True}
    Friend TextInterimFolder As New TextBox With {.Width = 300}
    Friend GridMeasurements As New DataGridView With {.Width = 300, .Height = 200}
    ''' <summary>
    ''' Its two columns are added in New, after the layout is built.
    ''' </summary>
    Friend Measurements As New DataTable
    Friend WithEvents ButtonValidate As New Button With {.Text = "Validate"}
    Friend WithEvents ButtonSave As New Button With {.Text = "Save"}
    Friend LabelStatus As New Label With {.AutoSize = True}

    Public Sub New()
        Text = "MindRay Interface Configuration"
        Size = New Size(520, 640)
        ' Column 0 holds the labels and column 1 the controls, one row per entry of aRows.
        Dim table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        ' Each pair is label text and its control; "" gives an empty label beside checkboxes and
        ' buttons.
        Dim aRows As Object(,) = {{"Monitor IP address", TextIPAddress}, {"Monitor port #", NumPort},
            {"SQL listener port #", NumListenerPort}, {"Polling interval (s)", NumInterval},
            {"SQL API key file", TextKeyFile}, {"MSH-10 values (comma separated)", TextMSH10},
            {"", CheckRawOutput}, {"", CheckInterim}, {"Interim files folder", TextInterimFolder},
            {"Measurements (tick = required)", GridMeasurements}, {"", ButtonValidate}, {"", ButtonSave}, {"", LabelStatus}}
        For i As Integer = 0 To aRows.GetLength(0) - 1
            table.Controls.Add(New Label With {.Text = aRows(i, 0), .AutoSize = True}, 0, i)
            table.Controls.Add(aRows(i, 1), 1, i)
        Next
        Controls.Add(table)
        Measurements.Columns.Add("MEASUREMENT", GetType(String))
        ' A Boolean default, so a new grid row gets False instead of DBNull in the checkbox
        ' column.
        Measurements.Columns.Add("ISENABLED", GetType(Boolean)).DefaultValue = False
        ' The profile reads the table's default view: rows without a name stay out of it.
        Measurements.DefaultView.RowFilter = "MEASUREMENT <> ''"
        ' The grid uses its own unfiltered view, so rows typed without a name stay visible while
        ' the profile's view leaves them out.
        GridMeasurements.DataSource = New DataView(Measurements)
        ' Called last, because it fills the controls and the table built above.
        ShowProfile()
    End Sub

    Private Sub ShowProfile()
        With MyProfile
            TextIPAddress.Text = .IPAddress
            ' Assigning a NumericUpDown a value outside 0 to Maximum throws
            ' ArgumentOutOfRangeException, so an out-of-range stored number stops the form from
            ' being built.
            NumPort.Value = .PortNumber
            NumListenerPort.Value = .ListenerPort
            NumInterval.Value = .PollingInterval
            TextKeyFile.Text = .SQLAPIKeyFile
            TextMSH10.Text = .MSH10ValueString
            CheckRawOutput.Checked = .CreateRawOutputTxtFile
            CheckInterim.Checked = .CreateInterimHL7Files
            TextInterimFolder.Text = .InterimFilesFolder
            ' Cleared first, so calling ShowProfile again does not add duplicate rows.
            Measurements.Rows.Clear()
            For Each m As MindRayMeasurement In .ListOfMeasurements.Values
                Measurements.Rows.Add(m.MeasurementName, m.IsRequired)
            Next
            ' Shows any error left by loading the configuration file.
            LabelStatus.Text = .LastError
        End With
    End Sub

    Private Sub ReadForm()
        With MyProfile
            .IPAddress = TextIPAddress.Text.Trim
            .PortNumber = NumPort.Value
            .ListenerPort = NumListenerPort.Value
            .PollingInterval = NumInterval.Value
            .SQLAPIKeyFile = TextKeyFile.Text.Trim
            ' The comma-separated text is handed to the profile to split.
            .SetMSH10Values(TextMSH10.Text)
            .CreateRawOutputTxtFile = CheckRawOutput.Checked
            .CreateInterimHL7Files = CheckInterim.Checked
            .InterimFilesFolder = TextInterimFolder.Text.Trim
            ' Commits a pending cell edit before the table is handed to the profile.
            GridMeasurements.EndEdit()
            .SetListOfMeasurements(Measurements)
        End With
    End Sub

    Private Sub ButtonValidate_Click(sender As Object, e As EventArgs) Handles ButtonValidate.Click
        ReadForm()
        ' Clears errors after ReadForm, so any left by the setters are dropped and only Validate's
        ' findings are shown.
        MyProfile.ClearErrors()
        If MyProfile.Validate() Then
            LabelStatus.Text = "The configuration is valid."
        Else
            LabelStatus.Text = MyProfile.LastError
            MessageBox.Show(MyProfile.LastError, "Configuration Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub ButtonSave_Click(sender As Object, e As EventArgs) Handles ButtonSave.Click
        ReadForm()
        If MyProfile.SaveConfiguration(True) Then
            LabelStatus.Text = "Saved to " & MyProfile.MyConfigFile
        Else
            LabelStatus.Text = MyProfile.LastError
            MessageBox.Show(MyProfile.LastError, "Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class
