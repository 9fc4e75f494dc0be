Imports System.Xml

''' <summary>
''' Edits the MSH validation rules of one profile: for each of MSH.3 to MSH.12 whether the field is
''' checked (VTYPE: 0 no, 1 required, 2 required and in the list, 3 required and not in the list), its
''' validation list and the NAK message. The rules are read from and written to ValidationXML in the
''' form MSHSegmentEvaluator reads: one child of the root per field, in field order, with VTYPE,
''' FIELD, VLIST (the values joined by Chr(167)) and MSG.
''' </summary>
Partial Class frmMSHValidation
    ''' <summary>
    ''' The designer's container, disposed in Dispose.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' TextBox1 to TextBox11 hold the NAK message for each field, in MyFields order, through
    ''' MyMessages.
    ''' </summary>
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox10 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Button1 to Button8 edit the value lists. Button9 saves the rules, and ShowGroup moves
    ''' Button9 and Button10 together below the groups.
    ''' </summary>
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    ''' <summary>
    ''' ComboBox1 to ComboBox8 show the value lists, reached by field through MyLists.
    ''' </summary>
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox4 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox5 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox6 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox7 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox8 As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' The radio buttons are grouped by field and ordered by VTYPE only through MyOptions, not by
    ''' their numbers.
    ''' </summary>
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton5 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton6 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton7 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton8 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton9 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton10 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton11 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton12 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton13 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton14 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton15 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton16 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton17 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton18 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton19 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton20 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton21 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton22 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton23 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton24 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton25 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton26 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton27 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton28 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton29 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton30 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton31 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton32 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton33 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton34 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton35 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton36 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton37 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton38 As System.Windows.Forms.RadioButton

    ''' <summary>
    ''' Replaces &lt;PROFILENAME&gt; in Label1 during Load, so it must be set before the form is
    ''' shown.
    ''' </summary>
    Public Property ProfileName As String = ""
    ''' <summary>
    ''' Input and output. "" means no saved rules, so every field keeps the designer's defaults.
    ''' Only Button9 replaces it, so any other way of closing leaves the caller's text.
    ''' </summary>
    Public Property ValidationXML As String = ""

    ''' <summary>
    ''' Index i of MyGroups, MyOptions, MyLists and MyMessages always refers to MyFields(i).
    ''' RulesXML writes the entry as the FIELD attribute, and Load matches elements to fields by
    ''' this order alone.
    ''' </summary>
    Private Shared ReadOnly MyFields As String() = {"3", "4", "5", "6", "7", "8", "9.1", "9.2", "10", "11", "12"}
    ' Per field: its group, its options in VTYPE order (MSH.7, MSH.8 and MSH.10 have no list), its
    ' list and its NAK message.
    Private MyGroups As GroupBox()
    Private MyOptions As RadioButton()()
    Private MyLists As ComboBox()
    Private MyMessages As TextBox()

    Public Sub New()
        InitializeComponent()
        ' Filled here rather than in the field declarations, because the controls exist only after
        ' InitializeComponent. Field initializers run before the constructor body and would
        ' capture Nothing.
        MyGroups = {GroupBox1, GroupBox2, GroupBox3, GroupBox4, GroupBox5, GroupBox6, GroupBox7, GroupBox8, GroupBox9, GroupBox10, GroupBox11}
        ' The position in each inner array, not the control's number, is the saved VTYPE. For
        ' MSH.4, RadioButton8 is VTYPE 0 and RadioButton5 is VTYPE 3. Two-button fields can only
        ' be saved as 0 or 1.
        MyOptions = {New RadioButton() {RadioButton1, RadioButton2, RadioButton3, RadioButton4},
                     New RadioButton() {RadioButton8, RadioButton7, RadioButton6, RadioButton5},
                     New RadioButton() {RadioButton12, RadioButton11, RadioButton10, RadioButton9},
                     New RadioButton() {RadioButton16, RadioButton15, RadioButton14, RadioButton13},
                     New RadioButton() {RadioButton20, RadioButton19},
                     New RadioButton() {RadioButton18, RadioButton17},
                     New RadioButton() {RadioButton24, RadioButton23, RadioButton22, RadioButton21},
                     New RadioButton() {RadioButton28, RadioButton27, RadioButton26, RadioButton25},
                     New RadioButton() {RadioButton30, RadioButton29},
                     New RadioButton() {RadioButton34, RadioButton33, RadioButton32, RadioButton31},
                     New RadioButton() {RadioButton38, RadioButton37, RadioButton36, RadioButton35}}
        ' The Nothing entries, at indexes 4, 5 and 8, make Load and RulesXML skip list handling
        ' for those fields.
        MyLists = {ComboBox1, ComboBox2, ComboBox3, ComboBox4, Nothing, Nothing, ComboBox5, ComboBox6, Nothing, ComboBox7, ComboBox8}
        MyMessages = {TextBox1, TextBox2, TextBox3, TextBox4, TextBox5, TextBox6, TextBox7, TextBox8, TextBox9, TextBox10, TextBox11}
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Frees the designer components only on an explicit dispose. The base class always
            ' runs, even if that throws.
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private Sub frmMSHValidation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Label1.Text = Label1.Text.Replace("<PROFILENAME>", ProfileName)
        Try
            ' With no saved XML, parsing is skipped and the designer's choices stand.
            If ValidationXML.Length > 0 Then
                Dim oDoc As New XmlDocument
                oDoc.LoadXml(ValidationXML)
                Dim i As Integer = 0
                ' Elements are paired with fields by position, and FIELD is not read, so a
                ' reordered file puts rules on the wrong fields. OfType skips comments and text
                ' nodes.
                For Each oElem As XmlElement In oDoc.DocumentElement.ChildNodes.OfType(Of XmlElement)
                    ' Elements beyond the eleventh are ignored.
                    If i > MyFields.GetUpperBound(0) Then Exit For
                    ' Val turns a missing or non-numeric VTYPE into 0, and "2" becomes 2. A value
                    ' outside the field's options, such as 3 for a two-button field, leaves the
                    ' designer's default checked.
                    Dim intType As Integer = CInt(Val(oElem.GetAttribute("VTYPE")))
                    If intType >= 0 AndAlso intType < MyOptions(i).Length Then MyOptions(i)(intType).Checked = True
                    ' A missing or empty VLIST splits into a single blank entry, which SetList
                    ' drops, leaving an empty list.
                    If MyLists(i) IsNot Nothing Then SetList(MyLists(i), Split(oElem.GetAttribute("VLIST"), Chr(167)))
                    ' Without MSG, the designer's default message stays.
                    If oElem.HasAttribute("MSG") Then MyMessages(i).Text = oElem.GetAttribute("MSG")
                    i += 1
                Next
            End If
        Catch ex As Exception
            ' Fields read before the failure keep their loaded values, and the rest keep their
            ' defaults. The form still opens.
            MessageBox.Show("The saved MSH validation rules could not be read: " & ex.Message, "MSH Validation")
        End Try
        ' Opening MSH.3's group also lays out every other group, so this call is what gives the
        ' form its folded layout on first show.
        ShowGroup(GroupBox1)
    End Sub

    ''' <summary>The rules as they stand in the form, as the XML MSHSegmentEvaluator reads.</summary>
    Public Function RulesXML() As String
        ' Built fresh from the controls each time, so it never reflects the XML that was loaded.
        Dim oDoc As New XmlDocument
        Dim oRoot As XmlElement = oDoc.CreateElement("MSHVALIDATION")
        oDoc.AppendChild(oRoot)
        For i As Integer = 0 To MyFields.GetUpperBound(0)
            Dim oElem As XmlElement = oDoc.CreateElement("MSH")
            ' FindIndex returns -1 when no button in the field is checked. Math.Max turns that
            ' into 0, the "not checked" type.
            Dim intType As Integer = Array.FindIndex(MyOptions(i), Function(o) o.Checked)
            oElem.SetAttribute("VTYPE", Math.Max(0, intType).ToString)
            oElem.SetAttribute("FIELD", MyFields(i))
            If MyLists(i) IsNot Nothing Then
                ' Items "A" and "B" become "A", Chr(167), "B". SetList has already trimmed the
                ' items and dropped blanks, so Load's Split gives back the same list.
                oElem.SetAttribute("VLIST", String.Join(Chr(167), MyLists(i).Items.Cast(Of Object).Select(Function(o) o.ToString)))
            Else
                ' Fields without a list still get an empty VLIST, so every element carries the
                ' same four attributes.
                oElem.SetAttribute("VLIST", "")
            End If
            ' MSG is always written, even when empty, so a later Load restores the empty box
            ' instead of the designer default.
            oElem.SetAttribute("MSG", MyMessages(i).Text)
            oRoot.AppendChild(oElem)
        Next
        ' The document has no XML declaration, only the root element and its eleven children.
        Return oDoc.OuterXml
    End Function

    Private Sub SetList(ByVal oList As ComboBox, ByVal strValues As IEnumerable(Of String))
        ' Values are trimmed and blanks dropped, and duplicates are kept. The first item is
        ' selected so the closed combo shows a value.
        oList.Items.Clear()
        For Each strValue As String In strValues
            If strValue.Trim.Length > 0 Then oList.Items.Add(strValue.Trim)
        Next
        If oList.Items.Count > 0 Then oList.SelectedIndex = 0
    End Sub

    ''' <summary>The Edit buttons: the list is edited as one line of comma-separated values.</summary>
    Private Sub EditList_Click(sender As Object, e As EventArgs) Handles Button1.Click, Button2.Click, Button3.Click, Button4.Click, Button5.Click, Button6.Click, Button7.Click, Button8.Click
        ' The list is found through the clicked button's parent group. First throws if that group
        ' holds no ComboBox.
        Dim oGroup As Control = CType(sender, Control).Parent
        Dim oList As ComboBox = oGroup.Controls.OfType(Of ComboBox).First
        ' Items "A" and "B" are offered as "A,B" for editing.
        Dim strCurrent As String = String.Join(",", oList.Items.Cast(Of Object).Select(Function(o) o.ToString))
        Dim strNew As String = InputBox("Values, separated by commas:", oGroup.Text, strCurrent)
        ' InputBox gives "" for Cancel as well as for an emptied list.
        If strNew.Length = 0 AndAlso strCurrent.Length > 0 AndAlso MessageBox.Show("Clear the validation list?", oGroup.Text, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        ' Because commas separate the values, a value cannot itself contain a comma. " A, ,B"
        ' becomes the items "A" and "B".
        SetList(oList, Split(strNew, ","))
    End Sub

    ''' <summary>
    ''' The field groups are shown folded to their title; clicking one opens it and folds the others.
    ''' </summary>
    Private Sub Group_Click(sender As Object, e As EventArgs) Handles GroupBox1.Click, GroupBox2.Click, GroupBox3.Click, GroupBox4.Click, GroupBox5.Click, GroupBox6.Click, GroupBox7.Click, GroupBox8.Click, GroupBox9.Click, GroupBox10.Click, GroupBox11.Click
        ShowGroup(CType(sender, GroupBox))
    End Sub

    ''' <summary>
    ''' Suspends layout so the moves and resizes below are applied together.
    ''' </summary>
    Private Sub ShowGroup(ByVal oOpen As GroupBox)
        SuspendLayout()
        ' The groups are stacked from GroupBox1's current top, 3 pixels apart. If GroupBox1.Top is
        ' 40 and it is folded, the second group starts at 40 + 20 + 3 = 63.
        Dim intTop As Integer = GroupBox1.Top
        For Each oGroup As GroupBox In MyGroups
            oGroup.Top = intTop
            If oGroup Is oOpen Then
                ' The open group's height is worked out from its children's positions before they
                ' are shown. Max throws on a group with no controls.
                oGroup.Height = oGroup.Controls.Cast(Of Control).Max(Function(c) c.Bottom) + 8
            Else
                ' A height of 20 leaves just the title visible, and the group stays clickable for
                ' Group_Click.
                oGroup.Height = 20
            End If
            For Each oControl As Control In oGroup.Controls
                ' Hiding the contents of folded groups keeps them from drawing over the groups
                ' below.
                oControl.Visible = oGroup Is oOpen
            Next
            intTop = oGroup.Bottom + 3
        Next
        ' The buttons follow the last group, so their position changes with whichever group is
        ' open.
        Button9.Top = intTop + 6
        Button10.Top = intTop + 6
        ResumeLayout()
    End Sub

    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        ' Only this button copies the rules back to ValidationXML before closing with OK.
        ValidationXML = RulesXML()
        DialogResult = DialogResult.OK
    End Sub
End Class
