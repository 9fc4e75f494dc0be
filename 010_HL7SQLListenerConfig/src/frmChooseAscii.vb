' Runs a dialog for picking ASCII codes 0–255 from a full list into a chosen list and returning
' the choice as hyphen-joined hex text. The caller may set strAscii and strCaption before showing
' the form. On load, the full list is filled and any existing strAscii is turned back into chosen
' entries. The add button and double-click copy entries across, and remove deletes them. OK writes
' the chosen Tags back to strAscii, while Cancel leaves strAscii unchanged.
Imports UltraPortHL7FW462

Public Class frmChooseAscii
    ''' <summary>
    ''' Serves as both input and output: it is read on load to preselect entries and replaced on OK.
    ''' </summary>
    Public strAscii As String = ""
    Public strCaption As String = "Choose ASCII Character(s)"
    Private MyUtilities As UltraPortHL7Controller.HL7Utilities = New UltraPortHL7Controller.HL7Utilities

    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        Try
            With Me.TVTo
                Dim n As New Integer
                Dim Node As TreeNode
                Dim strList As String = ""

                ' An empty chosen list yields "". Otherwise Tags "0D" and "0A" join to "0D-0A".
                If .Nodes.Count = 0 Then
                    strAscii = ""
                Else

                    For n = 0 To .Nodes.Count - 1
                        Node = .Nodes(n)
                        If strList.Length = 0 Then
                            strList = Node.Tag
                        Else
                            strList = strList & "-" & Node.Tag
                        End If

                    Next
                    strAscii = strList
                End If
            End With
        Catch ex As Exception
            ' On an error the dialog stays open and strAscii keeps whatever value it had.
            MessageBox.Show(ex.Message, "ChooseAscii()", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmChooseAscii_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.Text = strCaption
        Call LoadData()
    End Sub
    Private Sub LoadData()
        Try
            Dim n As Integer = 0
            For n = 0 To 255
                Dim strHex As String = MyUtilities.ToAsciiHexString(Chr(n), "-")
                Dim s As String = "0x" + strHex + " - Ascii(" & n.ToString & ")"
                ' Each node's Tag holds only the hex part, which is what OK joins and what load
                ' parses back.
                Me.TVFrom.Nodes.Add(s).Tag = strHex
            Next
            If strAscii.Length > 0 Then
                Dim strBin As String = MyUtilities.FromAsciiHexString(strAscii, "-")
                ' The loop count comes from the decoded bytes, and each label is rebuilt from the
                ' matching hex part. For example, "0D-0A" gives "0x0D - Ascii(13)" and "0x0A -
                ' Ascii(10)".
                Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(strBin)
                Dim strList() As String = Split(strAscii, "-")
                Dim intBound As Integer = UBound(bytes)
                For n = 0 To intBound
                    Dim strHex As String = strList(n)
                    Dim s As String = "0x" & strHex & " - Ascii(" & Convert.ToInt32(strHex, 16) & ")"
                    Me.TVTo.Nodes.Add(s).Tag = strHex
                Next
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "ChooseAscii()", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnADD_Click(sender As System.Object, e As System.EventArgs) Handles btnADD.Click
        Try
            With Me.TVFrom
                If .SelectedNode Is Nothing Then Exit Sub
                ' Duplicates are allowed, so the same code can be chosen more than once.
                Me.TVTo.Nodes.Add(.SelectedNode.Text).Tag = .SelectedNode.Tag
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnRemove_Click(sender As System.Object, e As System.EventArgs) Handles btnRemove.Click
        Try
            Dim intSelect As Integer = 0
            With Me.TVTo
                If .SelectedNode Is Nothing Then Exit Sub
                ' Keeps the selection near the removed spot. Removing index 2 of three nodes
                ' leaves two, so intSelect drops to 1 and the new last node is selected.
                intSelect = .SelectedNode.Index
                Me.TVTo.Nodes.Remove(.SelectedNode)
                If Me.TVTo.Nodes.Count > 0 Then
                    If Me.TVTo.Nodes.Count >= intSelect + 1 Then
                        Me.TVTo.SelectedNode = Me.TVTo.Nodes(intSelect)
                    Else
                        intSelect = intSelect - 1
                        If Me.TVTo.Nodes.Count >= intSelect + 1 Then
                            Me.TVTo.SelectedNode = Me.TVTo.Nodes(intSelect)
                        End If
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TVFrom_NodeMouseDoubleClick(sender As System.Object, e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TVFrom.NodeMouseDoubleClick
        Try
            ' Selects the double-clicked node first so that the node under the mouse is the one
            ' copied.
            Me.TVFrom.SelectedNode = e.Node
            With Me.TVFrom
                Me.TVTo.Nodes.Add(.SelectedNode.Text).Tag = .SelectedNode.Tag
            End With

        Catch ex As Exception

        End Try
    End Sub

    Private Sub TVFrom_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TVFrom.AfterSelect

    End Sub
End Class
