''' <summary>
''' Lets a borderless form be dragged with the left mouse button on its client area. Compiled into
''' the MindRay (005) and EDAN (006) server panels.
''' </summary>
Friend Class FormDragger
    Public Shared ReadOnly Empty As New FormDragger()
    Private ReadOnly MyDragInfos As New List(Of FormDragInfo)

    Private Sub New()
    End Sub

    Public Sub New(frm As Form, blnEnabled As Boolean, oCursor As Cursor)
        MyDragInfos.Add(New FormDragInfo(frm, blnEnabled, oCursor))
    End Sub

    ''' <summary>
    ''' Nothing when the form was not handed to this dragger (as for Empty).
    ''' </summary>
    Public Function FindFormDragInfo(frm As Form) As FormDragInfo
        Return MyDragInfos.Find(Function(i) i.Form Is frm)
    End Function

    Friend Class FormDragInfo
        Public ReadOnly Property Form As Form
        Public Property Enabled As Boolean
        Private ReadOnly MyCursor As Cursor
        Private MouseDownAt As Point
        Private IsDragging As Boolean = False

        Friend Sub New(frm As Form, blnEnabled As Boolean, oCursor As Cursor)
            Form = frm
            Enabled = blnEnabled
            MyCursor = oCursor
            AddHandler frm.MouseDown, AddressOf Form_MouseDown
            AddHandler frm.MouseMove, AddressOf Form_MouseMove
            AddHandler frm.MouseUp, AddressOf Form_MouseUp
        End Sub

        Private Sub Form_MouseDown(sender As Object, e As MouseEventArgs)
            If Not Enabled OrElse e.Button <> MouseButtons.Left Then Return
            IsDragging = True
            MouseDownAt = e.Location
            Form.Cursor = MyCursor
        End Sub

        Private Sub Form_MouseMove(sender As Object, e As MouseEventArgs)
            If Not IsDragging Then Return
            Form.Location = New Point(Form.Left + e.X - MouseDownAt.X, Form.Top + e.Y - MouseDownAt.Y)
        End Sub

        Private Sub Form_MouseUp(sender As Object, e As MouseEventArgs)
            If Not IsDragging Then Return
            IsDragging = False
            Form.Cursor = Cursors.Default
        End Sub
    End Class
End Class
