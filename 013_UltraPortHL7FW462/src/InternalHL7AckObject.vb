''' <summary>
''' Assembles one framed message from text arriving in chunks. AddString drops text before the begin
''' marker, finds an end marker even across chunk borders, cuts what follows it and ignores later
''' chunks. HL7String returns the result without markers, and Clear readies the object for the next
''' message.
''' </summary>
Friend Class InternalHL7AckObject
    Friend SB As New Text.StringBuilder("")
    Friend BOM As String = ""
    Friend EOM As String = ""
    Friend HasBOM As Boolean = False
    Friend HasEOM As Boolean = False
    Public Sub New(sBOM As String, sEOM As String)
        BOM = sBOM
        EOM = sEOM
    End Sub
    Public ReadOnly Property IsComplete As Boolean
        Get
            If HasBOM And HasEOM Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property HL7String As String
        Get
            ' Until both markers have been seen, callers get an empty string.
            If Not IsComplete Then Return ""
            HL7String = Replace(Replace(SB.ToString(), BOM, ""), EOM, "")
        End Get
    End Property
    Public Sub AddString(strToAdd As String)
        Dim Pos As Integer
        Dim WorkString As String = strToAdd
        If Len(WorkString) = 0 Then Exit Sub
        Dim ShouldAdd As Boolean = False
        If Not HasBOM Then
            Pos = InStr(WorkString, BOM)
            If Pos = 0 Then Exit Sub
            If Pos = 1 Then
                HasBOM = True
                ShouldAdd = True
            Else
                ' Text before the begin marker is discarded, so the buffer always starts with the
                ' marker.
                WorkString = Mid(WorkString, Pos)
                HasBOM = True
                ShouldAdd = True
            End If
        End If
        If Not HasEOM Then
            Dim Tail As String = ""
            ' Keeping the last Len(EOM)-1 buffered characters lets a marker split across chunks be
            ' found, e.g. a two-character marker whose first character ended the previous chunk.
            If SB.Length > 0 AndAlso Len(EOM) > 1 Then Tail = Right(SB.ToString(), Len(EOM) - 1)
            Pos = InStr(Tail & WorkString, EOM)
            If Pos = 0 Then
                ShouldAdd = True
            Else
                HasEOM = True
                ShouldAdd = True
                ' Converts the match back to a WorkString position; it is zero or negative when
                ' the marker began in Tail, e.g. Pos 1 with a one-character Tail gives 0, keeping
                ' one character.
                Pos = Pos - Len(Tail)
                If Pos + Len(EOM) - 1 < Len(WorkString) Then
                    WorkString = Mid(WorkString, 1, Pos + Len(EOM) - 1)
                End If
            End If
        End If
        If ShouldAdd Then SB.Append(WorkString)
    End Sub
    Public Sub Clear()
        SB.Clear()
        SB = New Text.StringBuilder("")
        HasBOM = False
        HasEOM = False
    End Sub
End Class
