Public Class frmAbout

    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The program's name and version, the installation folder and the maker, as the report
        ' footer writes them.
        With My.Application.Info
            Me.Text = "About " & .ProductName
            lblAbout.Text = .ProductName & Environment.NewLine & "Version: " & .Version.ToString & DoubleNewLine() &
                "Installation folder: " & .DirectoryPath & DoubleNewLine() &
                "(c) 2012 Contoso Health Systems" & Environment.NewLine & "A division of Fabrikam Group" & Environment.NewLine & "https://www.contoso.example"
        End With
    End Sub
End Class
