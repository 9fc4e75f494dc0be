''' <summary>
''' One search rule: a message matches when any instance of SegmentName has field FieldNumber
''' meeting SearchOperator against SearchValue (text comparisons; case-sensitive).
''' </summary>
Public Class HL7MatchingEngine
    Public Property SegmentName As String = ""
    Public Property FieldNumber As Integer = 0
    Public Property SearchOperator As HL7SearchOperatorENUM = HL7SearchOperatorENUM.HL7Search_IsEqualTo
    Public Property SearchValue As String = ""

    Public Sub New(strSegmentName As String, nFieldNumber As Integer, enSearchOperator As HL7SearchOperatorENUM, strSearchValue As String)
        SegmentName = strSegmentName
        FieldNumber = nFieldNumber
        SearchOperator = enSearchOperator
        SearchValue = strSearchValue
    End Sub

    ''' <summary>
    ''' Returns True at the first instance of SegmentName whose field passes, so later instances are
    ''' not read. A message without that segment gives False for every operator, the negated ones
    ''' and IsBlank included, since no value is ever tested.
    ''' </summary>
    Public Function EvaluateHL7Message(oHL7Message As HL7Message) As Boolean
        For Each oSegment As HL7Segment In oHL7Message.GetSegments(SegmentName)
            If EvaluateAValue(oSegment.Field(FieldNumber, True).Value) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Applies SearchOperator to one field value. With an empty SearchValue, BeginsWith and
    ''' Contains are True for any value and their negated forms are False. An operator value not
    ''' listed here throws NotSupportedException, which passes straight out of EvaluateHL7Message.
    ''' </summary>
    Private Function EvaluateAValue(strValue As String) As Boolean
        Select Case SearchOperator
            Case HL7SearchOperatorENUM.HL7Search_IsEqualTo : Return strValue = SearchValue
            Case HL7SearchOperatorENUM.HL7Search_IsNotEqualTo : Return strValue <> SearchValue
            Case HL7SearchOperatorENUM.HL7Search_BeginsWith : Return strValue.StartsWith(SearchValue)
            Case HL7SearchOperatorENUM.HL7Search_DoesNotBeginWith : Return Not strValue.StartsWith(SearchValue)
            Case HL7SearchOperatorENUM.HL7Search_Contains : Return strValue.Contains(SearchValue)
            Case HL7SearchOperatorENUM.HL7Search_DoesNotContain : Return Not strValue.Contains(SearchValue)
            Case HL7SearchOperatorENUM.HL7Search_IsBlank : Return strValue.Length = 0
            Case HL7SearchOperatorENUM.HL7Search_IsNotBlank : Return strValue.Length > 0
            Case Else : Throw New NotSupportedException("Search operator " & SearchOperator.ToString & " is not supported")
        End Select
    End Function
End Class
