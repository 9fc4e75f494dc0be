''' <summary>
''' Shows the enabled listener profiles as a checklist and returns the short names of those the user
''' keeps checked. Loading puts profile name and short name into a small table, sorts it by name,
''' and adds one node per row, with the short name in the node's Tag and every node checked. The two
''' buttons check or uncheck every top-level node. OK copies the Tags of the checked nodes into
''' ChosenProfileIDs and closes the dialog with OK only if at least one node is checked, so a caller
''' should read that list after an OK result.
''' </summary>
Friend Class frmChooseProfilesToRun

    Private Sub frmChooseProfilesToRun_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            LoadTree()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub LoadTree()
        Try
            ' Only profiles enabled for the current service instance are offered.
            Dim enabledProfiles As List(Of ListenerProfile) = ListenerEXMain.MyListenerProfiles.GetEnabledProfiles(ListenerEXMain.SERVICEINSTANCE)

            Dim Ndx As Integer
            Dim SortedDT As DataTable = SortedProfileDT()
            Dim NewRow As DataRow
            For Ndx = 0 To enabledProfiles.Count - 1
                NewRow = SortedDT.NewRow
                NewRow("PROFILENAME") = enabledProfiles(Ndx).ProfileName
                ' The short name stored here becomes the node Tag, and so is what ChosenProfileIDs
                ' ends up holding.
                NewRow("PROFILEID") = enabledProfiles(Ndx).ProfileShortName
                SortedDT.Rows.Add(NewRow)
            Next
            If enabledProfiles.Count > 0 Then SortedDT.AcceptChanges()

            TVProfiles.Nodes.Clear()
            ' A fresh view sorted by name sets the node order, so profiles added as "Zeta" then
            ' "Alpha" appear as Alpha, Zeta.
            Dim DV As New DataView(SortedDT) With {.Sort = "PROFILENAME"}

            For Ndx = 0 To DV.Count - 1
                With CType(TVProfiles.Nodes.Add(DV.Item(Ndx)("PROFILENAME")), TreeNode)
                    .Tag = DV.Item(Ndx)("PROFILEID")
                    ' Starting every node checked means pressing OK at once selects every enabled
                    ' profile.
                    .Checked = True
                End With
            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error!")
        End Try
    End Sub


    ''' <summary>
    ''' Builds the empty two-column string table that LoadTree fills; it returns Nothing if building
    ''' the table throws.
    ''' </summary>
    Private Function SortedProfileDT() As DataTable
        Try
            Dim NewDT As New DataTable
            With NewDT
                .Columns.Add(New DataColumn("PROFILENAME", GetType(String)))
                .Columns.Add(New DataColumn("PROFILEID", GetType(String)))
                .DefaultView.Sort = "PROFILENAME"
            End With
            SortedProfileDT = NewDT

        Catch ex As Exception
            SortedProfileDT = Nothing
        End Try
    End Function

    Private Sub MouseON()
        Try
            Cursor = Cursors.WaitCursor
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MouseOff()
        Try
            Cursor = Cursors.Default
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            MouseON()
            With TVProfiles
                Dim Ndx As Integer
                For Ndx = 0 To .Nodes.Count - 1
                    .Nodes(Ndx).Checked = True
                Next
            End With
            MouseOff()
        Catch ex As Exception
            MouseOff()
            MessageBox.Show(ex.Message, "Error!")
        End Try
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            MouseON()
            With TVProfiles
                Dim Ndx As Integer
                For Ndx = 0 To .Nodes.Count - 1
                    .Nodes(Ndx).Checked = False
                Next
            End With
            MouseOff()
        Catch ex As Exception
            MouseOff()
            MessageBox.Show(ex.Message, "Error!")
        End Try
    End Sub
    ''' <summary>
    ''' Holds the short names in tree order, which is alphabetical by profile name.
    ''' </summary>
    Property ChosenProfileIDs As New List(Of String)

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Try
            ' Cleared first so that pressing OK again after a warning does not add the same IDs
            ' twice.
            ChosenProfileIDs.Clear()
            MouseON()
            With TVProfiles
                Dim Ndx As Integer
                For Ndx = 0 To .Nodes.Count - 1
                    If .Nodes(Ndx).Checked Then
                        ChosenProfileIDs.Add(.Nodes(Ndx).Tag)
                    End If
                Next
            End With
            MouseOff()
            ' With nothing checked, DialogResult stays unset, so the dialog remains open for
            ' another choice.
            If ChosenProfileIDs.Count = 0 Then
                MessageBox.Show("You need to check 1 or more router profiles in the list above!", "None Chosen", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            DialogResult = DialogResult.OK

        Catch ex As Exception
            MouseOff()
            MessageBox.Show(ex.Message, "Error!")
        End Try
    End Sub
End Class
