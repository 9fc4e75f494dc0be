' Builds a rich-text document step by step by writing into RT1, the RichTextBox of a frmRTFBuilder
' instance that this class holds. A set of current-format fields (font name, size, style, color,
' alignment and indents) is applied by AddText to each piece of text it appends. Callers set these
' fields through the rt* properties or rtFormat, then append with AddText, AddLine, AddLabelData
' or AddRTF. They read the result back through RTF or GetSelectedRTF, and ShowRTFReport shows
' finished RTF in a modal frmShowString dialog. Most methods catch and discard exceptions, so a
' failure leaves the content unchanged or yields an empty string.
Imports System.Windows.Forms
Public Class RTFBuilder
    ''' <summary>
    ''' The RichTextBox on this form holds the whole document. The builder's content lives there,
    ''' not in any field of this class.
    ''' </summary>
    Private xFrm As New HL7SQL_ListenerConfig.frmRTFBuilder
    ' current values that the methods will use to
    ' add the new text... change font-pitch (its name), style, size,
    ' alignment and color in their fields...
    Private _FontName As String = "Tahoma"
    Private _FontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
    Private _EMSize As Single = 10
    Private _Color As System.Drawing.Color = Color.Black
    Private _Alignment As HorizontalAlignment = HorizontalAlignment.Left
    ''' <summary>
    ''' _Indent backs both LeftIndent and rtIndent, so those two properties read and write the same
    ''' value.
    ''' </summary>
    Private _Indent As Integer = 0
    Private _RightIndent As Integer = 0
    Public Property RightIndent() As Integer
        Get
            Return _RightIndent
        End Get
        Set(ByVal Value As Integer)
            _RightIndent = Value
        End Set
    End Property
    Public Property LeftIndent() As Integer
        Get
            Return _Indent
        End Get
        Set(ByVal Value As Integer)
            _Indent = Value
        End Set
    End Property

    Friend Property rtIndent() As Integer
        Get
            Return _Indent
        End Get
        Set(ByVal Value As Integer)
            _Indent = Value
        End Set
    End Property

    Public Property RTF() As String
        Get
            Try
                ' A failing getter returns an empty string instead of throwing. A failing setter
                ' is ignored and leaves the previous content in place.
                Return xFrm.RT1.Rtf
            Catch ex As Exception

                Return ""
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                xFrm.RT1.Rtf = Value
            Catch ex As Exception

            End Try
        End Set
    End Property


    ''' <summary>
    ''' Writes the label in bold (or regular) followed by a space, then the data in regular type
    ''' ending with a newline. For example, ("Port:", "2575") gives a bold "Port: " then "2575". The
    ''' style is left as Regular afterwards, whatever it was before the call.
    ''' </summary>
    Public Sub AddLabelData(strLabel As String, strData As String, Optional blnBoldLabel As Boolean = True)
        Try
            If blnBoldLabel Then
                rtFontStyle = FontStyle.Bold
            Else
                rtFontStyle = FontStyle.Regular
            End If
            AddText(strLabel & " ")
            rtFontStyle = FontStyle.Regular
            AddLine(strData)
        Catch ex As Exception

        End Try
    End Sub
    ' add a line (text followed by a newline)
    Public Sub AddLine(strText As String)
        AddText(strText, True)
    End Sub ' AddLine

    ''' <summary>
    ''' Selects the whole content to read it as SelectedRtf, then restores the document and the
    ''' caret. Name holds the caret position, not a name.
    ''' </summary>
    Public Function GetSelectedRTF() As String
        Try

            Dim strNewRTF As String = RTF
            Dim RT As RichTextBox = xFrm.RT1
            Dim rlt As String
            With RT
                Dim Name As Integer = .SelectionStart
                .SelectionStart = 0
                .SelectionLength = .TextLength

                rlt = .SelectedRtf

                ' Reloads the RTF saved at the start. Reassigning .Rtf resets the selection, which
                ' is why the saved caret position is put back only after this line.
                .Rtf = strNewRTF
                .SelectionStart = Name

            End With
            Return rlt
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ' add raw RTF
    Public Sub AddRTF(strRTF As String)
        Try
            Dim RT As RichTextBox = xFrm.RT1
            With RT
                ' A zero-length selection at the end makes SelectedRtf insert rather than replace.
                ' The pasted RTF keeps its own formatting, so the current-format fields are not
                ' applied.
                .SelectionStart = .TextLength
                .SelectionLength = 0

                .SelectedRtf = strRTF
            End With
        Catch ex As Exception

        End Try
    End Sub ' AddRTF

    ' add some piece of text to the RTF, with formatting being
    ' controlled by the current format fields
    ' if AddNewLine argument is True, then the text is ended
    ' with a newLine -- AddLine passes a True
    Public Sub AddText(ByVal strText As String, _
                       Optional ByVal blnAddNewLine As Boolean = False)
        Try
            Dim RT As RichTextBox = xFrm.RT1
            With RT
                ' A start one past the length is clamped to the end of the text. The formatting
                ' set next on the empty selection then applies to the text inserted below.
                .SelectionStart = .Text.Length + 1

                ' take attributes from the current format fields
                .SelectionFont = New Drawing.Font(_FontName, _EMSize, _FontStyle)
                .SelectionColor = _Color
                ' Centered paragraphs get zero indents so the margins do not shift the centering.
                ' Other alignments use the stored left and right indents.
                If _Alignment <> HorizontalAlignment.Center Then
                    .SelectionIndent = _Indent
                    .SelectionRightIndent = _RightIndent
                Else
                    .SelectionIndent = 0
                    .SelectionRightIndent = 0
                End If
                .SelectionAlignment = _Alignment

                ' The newline ends the paragraph, so the next AddText begins a new paragraph that
                ' can take its own alignment and indents.
                If blnAddNewLine Then
                    ' use ".SelectedText" so that font information applies
                    ' to the inserted text
                    .SelectedText = strText & Environment.NewLine
                Else
                    ' use ".SelectedText" so that font information applies
                    ' to the inserted text
                    .SelectedText = strText
                End If
            End With
        Catch ex As Exception

        End Try
    End Sub ' AddText

    ''' <summary>
    ''' Resets every format field, including color, which has no parameter and always returns to
    ''' black. Called with no arguments, it restores the same defaults as the field initializers.
    ''' </summary>
    Public Sub rtFormat(Optional ByVal sFontName As String = "Tahoma", Optional ByVal nSize As Single = 10, Optional ByVal eStyle As Drawing.FontStyle = Drawing.FontStyle.Regular, Optional ByVal eAlignment As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal nIndent As Integer = 0, Optional ByVal nRightIndent As Integer = 0)
        _FontName = sFontName
        _EMSize = nSize
        _FontStyle = eStyle
        _Alignment = eAlignment
        _Color = System.Drawing.Color.Black
        _Indent = nIndent
        _RightIndent = nRightIndent
    End Sub

    Public Property rtAlignment() As HorizontalAlignment
        Get
            Return _Alignment
        End Get
        Set(ByVal Value As HorizontalAlignment)
            _Alignment = Value
        End Set
    End Property
    Public Property rtColor() As System.Drawing.Color
        Get
            Return _Color
        End Get
        Set(ByVal Value As System.Drawing.Color)
            _Color = Value
        End Set
    End Property
    Public Property rtFontName() As String
        Get
            Return _FontName
        End Get
        Set(ByVal Value As String)
            _FontName = Value
        End Set
    End Property
    Public Property rtFontSize() As Single
        Get
            Return _EMSize
        End Get
        Set(ByVal Value As Single)
            _EMSize = Value
        End Set
    End Property
    Public Property rtFontStyle() As System.Drawing.FontStyle
        Get
            Return _FontStyle
        End Get
        Set(ByVal Value As System.Drawing.FontStyle)
            _FontStyle = Value
        End Set
    End Property
    Public Sub Clear()
        Try
            Dim RT As RichTextBox = xFrm.RT1
            With RT
                ' After the text is emptied, the default format is applied to the empty selection
                ' so later text starts from defaults. Any format set before Clear is discarded by
                ' rtFormat.
                .Text = ""
                .SelectAll()
                rtFormat()
                .SelectionFont = New Drawing.Font(_FontName, _EMSize, _FontStyle)
                .SelectionAlignment = _Alignment
                .SelectionColor = _Color
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the RTF modally with the given owner. The dialog is disposed explicitly after
    ''' ShowDialog returns, because a form shown modally is not disposed when it closes.
    ''' </summary>
    Public Sub ShowRTFReport(objOwnerForm As Form, strRTF As String, Optional strCaption As String = "System Report")
        Try
            Dim frmShowReport As New frmShowString
            frmShowReport.strCaption = strCaption
            frmShowReport.strText = ""
            frmShowReport.rtfText = strRTF
            frmShowReport.ShowDialog(objOwnerForm)
            frmShowReport.Dispose()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Same as the overload above, but with no owner passed to ShowDialog.
    ''' </summary>
    Public Sub ShowRTFReport( strRTF As String, Optional strCaption As String = "System Report")
        Try
            Dim frmShowReport As New frmShowString
            frmShowReport.strCaption = strCaption
            frmShowReport.strText = ""
            frmShowReport.rtfText = strRTF
            frmShowReport.ShowDialog()
            frmShowReport.Dispose()
        Catch ex As Exception

        End Try

    End Sub

    Public Sub New()
    End Sub

  
End Class
