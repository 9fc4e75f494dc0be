''' <summary>
''' Applies per-segment rewrite rules ("macros") to parsed HL7 messages, re-encodes a message's
''' delimiters, and saves or restores the macro list as XML. EvaluateAnHL7Message walks every
''' segment. For each enabled macro whose SegmentName matches, it may first test the macro's
''' condition with EvaluateHL7Field, then hands the segment to TransFormafield, which dispatches on
''' the upper-cased macro name and rewrites one component of one field. Macros come from
''' GetBlankHL7Macro, which fixes their CTFParameter definitions; ValidateParmList then fills those
''' from the comma-separated ParmListString, and Load follows the same two steps when reading a
''' script. The shared _ParentController, set by the constructor, supplies delimiters, random
''' integers and XML documents to every instance and to CTFParameter.Validate. Most failures are
''' caught and reported through ValidationError strings rather than thrown.
''' </summary>
Friend Class HL7TransformationEngine

    ''' <summary>
    ''' Rewrites a message's field, segment and encoding characters in two passes: every old
    ''' delimiter first becomes a placeholder, then each placeholder becomes the new delimiter.
    ''' Going through placeholders lets delimiters trade places. For example, if component "^"
    ''' becomes "~" while repeat "~" becomes "^", replacing directly would merge both into one
    ''' character after the first Replace, and the second Replace could not tell them apart.
    ''' </summary>
    Private Class lcReencoder
        ''' <summary>
        ''' Each placeholder is a three-character string that differs from the others only in its
        ''' middle character, so every old delimiter maps to a distinct marker. Any text in the
        ''' message that already contains one of these sequences would be turned into a delimiter in
        ''' the second pass.
        ''' </summary>
        Public Property rpComponent As String = Chr(0) & Chr(6) & Chr(0)
        Public Property rpRepeat As String = Chr(0) & Chr(1) & Chr(0)
        Public Property rpEscape As String = Chr(0) & Chr(2) & Chr(0)
        Public Property rpSubComponent As String = Chr(0) & Chr(3) & Chr(0)
        Public Property rpField As String = Chr(0) & Chr(4) & Chr(0)
        Public Property rpSegment As String = Chr(0) & Chr(5) & Chr(0)
        ''' <summary>
        ''' These hold the target delimiters. An empty string means "keep the message's current
        ''' delimiter" for that group, because ReencodeHL7 only acts on a group whose target has
        ''' nonzero length.
        ''' </summary>
        Public Property strComponent As String = ""
        Public Property strRepeat As String = ""
        Public Property strEscape As String = ""
        Public Property strSubComponent As String = ""
        Public Property strField As String = ""
        Public Property strSegment As String = ""
        ''' <summary>
        ''' Keeps the four target encoding characters as one string so ReencodeHL7 can compare them
        ''' with the message's in a single test. It stays empty unless exactly four characters were
        ''' supplied.
        ''' </summary>
        Property strEncodingCharacters As String = ""
        ''' <summary>
        ''' Field and segment targets are stored as given. Encoding characters are taken only when
        ''' exactly four are passed, in the order component, repeat, escape, subcomponent:
        ''' "^~\&amp;" gives component "^", repeat "~", escape "\" and subcomponent "&amp;". Any
        ''' other length, including an empty string, leaves strComponent empty, so the encoding
        ''' characters are left alone.
        ''' </summary>
        Public Sub New(ByVal strEncoding As String, strFieldValue As String, strSegmentValue As String)
            strField = strFieldValue
            strSegment = strSegmentValue
            If Len(strEncoding) = 4 Then
                strEncodingCharacters = strEncoding
                strComponent = Left(strEncoding, 1)
                strSubComponent = Right(strEncoding, 1)
                strRepeat = Mid(strEncoding, 2, 1)
                strEscape = Mid(strEncoding, 3, 1)
            End If


        End Sub
        ''' <summary>
        ''' Returns the message text with the requested delimiters swapped. It returns the untouched
        ''' Value when no target differs from the current delimiter, and an empty string if any step
        ''' throws.
        ''' </summary>
        Public Function ReencodeHL7(ByVal oMsg As HL7Message) As String
            Try
                Dim strResp As String = oMsg.Value
                ' Built in the same component, repeat, escape, subcomponent order as
                ' strEncodingCharacters, so a plain string comparison tells whether any of the
                ' four differs.
                Dim strEncodingChars As String = oMsg.ComponentDelimiter & oMsg.RepeatDelimiter & oMsg.EscapeDelimiter & oMsg.SubComponentDelimiter
                Dim strFieldSep As String = oMsg.FieldDelimiter
                Dim strSegmentDelimter As String = oMsg.SegmentDelimiter
                Dim blnReencode As Boolean = False
                ' First pass. A group is moved to placeholders only when its target is set and
                ' differs from the current delimiter; blnReencode records whether any group needs
                ' the second pass.
                If Len(Me.strField) > 0 Then
                    If Me.strField <> strFieldSep Then
                        'Replace all instances of the current field delimiter with a placeholder
                        strResp = Replace(strResp, oMsg.FieldDelimiter, rpField)
                        blnReencode = True
                    End If
                End If
                If Len(Me.strComponent) > 0 Then
                    ' The four encoding characters move as one group. If any one differs, all four
                    ' go to placeholders and the second pass writes all four back, so the
                    ' characters that did not change are rewritten to themselves.
                    If (Me.strEncodingCharacters <> strEncodingChars) Then
                        blnReencode = True
                        'Replace all instances of the component, encoding, subcomponent and escape delimiters with placeholders
                        strResp = Replace(strResp, oMsg.RepeatDelimiter, rpRepeat)
                        strResp = Replace(strResp, oMsg.ComponentDelimiter, rpComponent)
                        strResp = Replace(strResp, oMsg.SubComponentDelimiter, rpSubComponent)
                        strResp = Replace(strResp, oMsg.EscapeDelimiter, rpEscape)
                    End If
                End If
                If Len(Me.strSegment) > 0 Then
                    If Me.strSegment <> strSegmentDelimter Then
                        blnReencode = True
                        'Replace all instances of the segment delimiter with a placeholder
                        strResp = Replace(strResp, oMsg.SegmentDelimiter, rpSegment)
                    End If
                End If
                ' Nothing differs, so the text is returned exactly as read, and no trailing
                ' segment delimiter is added.
                If Not blnReencode Then
                    ReencodeHL7 = strResp
                    Exit Function
                End If
                ' The second pass repeats the first pass's conditions, so only groups that were
                ' turned into placeholders are converted back. If the two sets of conditions ever
                ' disagreed, placeholders would remain in the output.
                If Len(Me.strField) > 0 Then
                    If Me.strField <> strFieldSep Then
                        'Replace the field delimiter placeholder with the new field delimiter
                        strResp = Replace(strResp, Me.rpField, Me.strField)
                    End If
                End If
                If Len(Me.strComponent) > 0 Then
                    If (Me.strEncodingCharacters <> strEncodingChars) Then
                        'Replace the component, encoding, subcomponent and escape placeholders with the new delimiters
                        strResp = Replace(strResp, Me.rpRepeat, Me.strRepeat)
                        strResp = Replace(strResp, Me.rpComponent, Me.strComponent)
                        strResp = Replace(strResp, Me.rpSubComponent, Me.strSubComponent)
                        strResp = Replace(strResp, Me.rpEscape, Me.strEscape)
                    End If
                End If
                ' After segment delimiters are swapped, the result is made to end with the new
                ' delimiter. With a target of a single carriage return, text ending in a field
                ' value gains one carriage return, while text already ending in one is left as is.
                If Len(Me.strSegment) > 0 Then
                    If Me.strSegment <> strSegmentDelimter Then
                        'Replace all instances of the segment delimiter placeholder
                        strResp = Replace(strResp, Me.rpSegment, Me.strSegment)
                        'Check to see if the end of the string already has a segment delimiter
                        If Right(strResp, Len(Me.strSegment)) <> Me.strSegment Then
                            'No segment delimiter at end so add one
                            strResp = strResp & Me.strSegment
                        End If
                    End If
                End If
                ReencodeHL7 = strResp
            Catch ex As Exception
                ' Any exception discards the partial work and yields an empty string.
                ' ReEncodeHL7String passes that empty string on, because the exception never
                ' reaches its own Catch.
                ReencodeHL7 = ""
            End Try

        End Function


    End Class

    ''' <summary>
    ''' Describes one rewrite rule: the segment, field and component it targets, the named operation
    ''' TransFormafield performs there, that operation's parameters, and an optional condition in
    ''' oSearchAtom. Instances normally come from GetBlankHL7Macro, so _Parms already holds the
    ''' parameter definitions the operation reads by position.
    ''' </summary>
    Friend Class HL7TransformationMacro
        ''' <summary>
        ''' Holds the parameter slots in the order TransFormafield reads them: _Parms(0) takes the
        ''' first comma-separated value of ParmListString, _Parms(1) the second, and so on. AddParm
        ''' appends to it and Clear empties it.
        ''' </summary>
        Friend _Parms As New System.Collections.Generic.List(Of HL7TransformationEngine.CTFParameter)
        Friend Property Instructions As String = ""
        ''' <summary>
        ''' Set by GetBlankHL7Macro for operations that reshape the existing component value, and
        ''' for unknown names. DisplayName uses it to show a leading "[Source Data]" argument.
        ''' </summary>
        Friend Property RequiresDataValue As Boolean = False
        Friend Property MacroName As String = ""
        Friend Property FieldNumber As Integer = 0
        Friend Property ComponentNumber As Integer = 0
        Friend Property SegmentName As String = ""
        ''' <summary>
        ''' When True, EvaluateAnHL7Message runs the macro only on segments whose field passes
        ''' EvaluateHL7Field. The per-repeat loops in TransFormafield then also consult
        ''' EvaluateAValue.
        ''' </summary>
        Friend Property IsConditional As Boolean = False
        ''' <summary>
        ''' The condition used when IsConditional is True. Load copies the macro's segment, field
        ''' and component into it, and ValidateMacroScript checks it with IsValid.
        ''' </summary>
        Friend oSearchAtom As HL7MatchingInstruction = Nothing
        ''' <summary>
        ''' Raw user text such as "5,0". ValidateParmList splits it into the ValueString of each
        ''' _Parms entry, and MacroScriptXML saves it unchanged as PARMLIST.
        ''' </summary>
        Friend Property ParmListString As String = ""
        ''' <summary>
        ''' Holds the last message from ValidateParmList. It can be non-empty even when validation
        ''' returns True, in the "too many parameters" case.
        ''' </summary>
        Friend Property ValidationError As String = ""
        Friend Property DataValue As String = ""
        ''' <summary>
        ''' When False, TransFormafield changes only the first repeat of the field. When True, it
        ''' loops over every repeat and, for most operations, asks EvaluateAValue about each repeat
        ''' first.
        ''' </summary>
        Friend Property UpdateAllInstances As Boolean = True
        Friend Property IsEnabled As Boolean = True

        ''' <summary>
        ''' Refreshes every parameter's ValueString from ParmListString. The Boolean result is
        ''' discarded, so callers must read ValidationError to learn whether the list was accepted.
        ''' </summary>
        Friend Sub UpdateParmList()
            ValidateParmList()
        End Sub

        ''' <summary>
        ''' Per-repeat condition used by the TransFormafield loops. A macro that is not conditional
        ''' accepts every value. For a conditional macro, repeats after the first are refused unless
        ''' the search atom searches all repeating fields, so with UpdateAllInstances True but
        ''' SearchAllRepeatingFields False only repeat 1 can change. Any exception, for example from
        ''' an unset oSearchAtom, is returned as False.
        ''' </summary>
        Public Function EvaluateAValue(strValue As String, Optional ByVal lngRepeat As Long = 1) As Boolean
            Try
                If Not IsConditional Then Return True
                If lngRepeat > 1 Then
                    If Not oSearchAtom.SearchAllRepeatingFields Then Return False
                End If
                Return oSearchAtom.EvaluateAValue(strValue)

            Catch ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Updates the _Parms collection with the values parsed off the ParameterList string 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ValidateParmList() As Boolean
            ' Rules, in order: no parameter definitions means success whatever the text; an empty
            ' trimmed list fails; RandomSelection and StaticValue keep the whole text, commas
            ' included, in the first parameter; otherwise values are split on commas and matched
            ' to parameters by position. Example for PadLeft with "5,0": parameter 1 gets "5" and
            ' passes its 1-50 range, and parameter 2 gets "0".
            Try
                ValidationError = ""
                If _Parms.Count = 0 Then Return True
                ParmListString = ParmListString.Trim
                If Len(ParmListString) = 0 Then
                    ValidationError = "Required Parameters are missing."
                    Return False
                End If
                If MacroName.ToUpper = "RANDOMSELECTION" Or MacroName.ToUpper = "STATICVALUE" Then
                    'No parsing - just check to see that Parameter list is not just a bunch of commas
                    If Len(Replace(ParmListString, ",", "").Trim) = 0 Then
                        ValidationError = "Required parameters are missing. Your list of items must contain actuall values."
                        Return False
                    End If
                    ' Keeping the text unsplit lets a StaticValue contain commas and leaves
                    ' RandomSelection to split its own list when it runs. Only parameter 0 is set;
                    ' any further definitions keep whatever they held before.
                    _Parms(0).ValueString = ParmListString
                    Return True
                End If
                'Create the parameter array
                Dim strp() As String = Split(ParmListString, ",")
                ' UBound is one less than the number of values, so "a,b,c" (UBound 2) against two
                ' parameters sets this message. The extra value is ignored, and if the rest
                ' validate the function still returns True with the message left in
                ' ValidationError.
                If UBound(strp) >= _Parms.Count Then
                    ValidationError = "You have entered too many parameters"
                    'Not treated as an error
                End If
                Dim i As Integer = 0
                ' A parameter with no matching value fails if it is required, reporting its
                ' 1-based number. An optional one is cleared so that no value from an earlier
                ' parse remains.
                For i = 0 To _Parms.Count - 1
                    ' Loop through the _Parms array performing validation of each value
                    With _Parms(i)
                        If i <= UBound(strp) Then
                            ' Each value is trimmed before CTFParameter.Validate checks emptiness,
                            ' delimiter characters and numeric range. The first parameter that
                            ' fails stops the loop, and the message carries its 1-based number and
                            ' the parameter's own reason.
                            .ValueString = strp(i).Trim
                            If Not .Validate() Then
                                ValidationError = "Invalid value entered in parameter #" & (i + 1).ToString & ". Details=" & .ValidationError
                                Return False
                            End If
                        Else
                            'parameter value NOT in parameter list
                            If .IsRequired Then
                                ValidationError = "Parameter #" & (i + 1).ToString & " is required"
                                Return False
                            Else
                                .ValueString = ""
                            End If
                        End If
                    End With
                Next
                'All done
                Return True

            Catch ex As Exception
                ValidationError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The order of AddParm calls fixes which comma-separated position each parameter takes in
        ''' ParmListString and which _Parms index TransFormafield reads.
        ''' </summary>
        Friend Sub AddParm(ByVal oParm As CTFParameter)
            _Parms.Add(oParm)
        End Sub
        ''' <summary>
        ''' Must account for sub-component/repeat searches
        ''' </summary>
        ''' <param name="oSeg"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function EvaluateHL7Field(ByVal oSeg As HL7Segment) As HL7SearchResultEnum

            ' Tests the macro's condition against field FieldNumber of the segment and returns
            ' SearchResult_True as soon as any candidate value matches. The field number comes
            ' from the macro, while the component comes from the search atom; Load sets both from
            ' the same saved numbers. Exceptions become SearchResult_Error, which
            ' EvaluateAnHL7Message treats the same as False.
            Try
                Dim strValues() As String
                Dim oField As HL7Field = oSeg.GetField(Me.FieldNumber, True)
                Dim lngRepeats As Long = oField.FieldInstances
                ' A component of zero or less compares the whole field value, all repeats and
                ' components together, as a single candidate.
                If oSearchAtom.Component <= 0 Then
                    'Evaluate as a unit
                    ReDim strValues(0)
                    strValues(0) = oField.Value
                Else
                    If oSearchAtom.SearchAllRepeatingFields Then
                        ' The array is sized to the repeat count: with 3 repeats, the component of
                        ' repeats 1, 2 and 3 fills slots 0 to 2. A repeat count of zero gives an
                        ' empty array, so no value is tested and the result is SearchResult_False.
                        ReDim strValues(lngRepeats - 1)
                        For i = 0 To lngRepeats - 1
                            strValues(i) = oField.ComponentValue(oSearchAtom.Component, i + 1)
                        Next
                    Else
                        'SearchAllRepeatingFields is False  so do NOT loop through all repeats
                        ReDim strValues(0)
                        strValues(0) = oField.ComponentValue(oSearchAtom.Component, 1)
                    End If
                End If
                ' Stops at the first match, so repeats after it are not evaluated.
                For i = 0 To UBound(strValues)
                    If oSearchAtom.EvaluateAValue(strValues(i)) Then Return HL7SearchResultEnum.SearchResult_True
                Next
                Return HL7SearchResultEnum.SearchResult_False

            Catch ex As Exception
                Return HL7SearchResultEnum.SearchResult_Error
            End Try

        End Function

        ''' <summary>
        ''' Tests the condition against DataValue instead of a segment field. A macro that is not
        ''' conditional always passes, and errors count as not passing.
        ''' </summary>
        Friend Function EvaluateConditional() As Boolean
            Try
                If Not Me.IsConditional Then Return True

                Return oSearchAtom.EvaluateAValue(Me.DataValue)
            Catch ex As Exception
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Builds a summary of the macro's target and current values. Segment "PID", field 5,
        ''' component 1 and Replace values "A" and "B" give "[PID.5.1] Replace(A, B)", and a
        ''' conditional macro gets "{Conditional}" in front. Empty values are left out entirely. The
        ''' counter i, not the loop index j, decides when ", " is needed, so skipping the first
        ''' value leaves no leading comma. An exception returns its message as the display text.
        ''' </summary>
        Friend Function DisplayValue() As String
            'Name(p1,p2)
            Try
                Dim strResp As String = "[" & SegmentName & "." & FieldNumber.ToString & "." & ComponentNumber.ToString & "] " & MacroName & "("
                If IsConditional Then
                    strResp = "{Conditional}" & strResp
                End If
                If Me.Parmcount = 0 Then
                    strResp = strResp & ")"
                    Return strResp
                End If
                Dim i As Integer = 0
                For j As Integer = 0 To _Parms.Count - 1
                    With _Parms(j)
                        If Len(.ValueString) > 0 Then
                            i += 1
                            If i = 1 Then
                                strResp = strResp & .ValueString
                            Else
                                strResp = strResp & ", " & .ValueString
                            End If
                        End If
                    End With
                Next
                strResp = strResp & ")"
                Return strResp
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Builds a signature from parameter definitions rather than values. Traced for PadLeft it
        ''' yields "PadLeft([Source Data],intNumberOfCharacters, strPadCharacter)", and each
        ''' optional parameter is prefixed "[optional] ".
        ''' </summary>
        Friend Function DisplayName() As String
            'Name(p1,p2)
            Try
                Dim strResp As String = Me.MacroName & "("

                If Me.RequiresDataValue Then
                    strResp = strResp & "[Source Data]"
                End If

                If Me.Parmcount = 0 Then
                    strResp = strResp & ")"
                    Return strResp
                End If
                ' The comma after "[Source Data]" is added only when parameters follow, so a
                ' parameterless macro that requires data shows as "Name([Source Data])".
                If Me.RequiresDataValue Then
                    strResp = strResp & ","
                End If
                For i = 0 To _Parms.Count - 1
                    With _Parms(i)
                        If i = 0 Then
                            If Not .IsRequired Then
                                strResp = strResp & "[optional] " & .Name
                            Else
                                strResp = strResp & .Name
                            End If
                        Else
                            If Not .IsRequired Then
                                strResp = strResp & ", [optional] " & .Name
                            Else
                                strResp = strResp & ", " & .Name
                            End If

                        End If

                    End With
                Next
                strResp = strResp & ")"
                Return strResp
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function
        ''' <summary>
        ''' Removes the parameter definitions, not just their values. Afterwards ValidateParmList
        ''' treats the macro as parameterless and accepts any list text.
        ''' </summary>
        Friend Sub Clear()
            _Parms.Clear()
        End Sub
        Friend ReadOnly Property Parmcount As Integer
            Get
                Return _Parms.Count
            End Get
        End Property

    End Class


    ''' <summary>
    ''' One positional parameter of a macro. It holds a definition (name, required flag, numeric and
    ''' range rules) set by GetBlankHL7Macro, plus the ValueString that ValidateParmList fills and
    ''' TransFormafield reads.
    ''' </summary>
    Friend Class CTFParameter
        Friend Property Name As String = ""
        Friend Property Index As Integer = 0
        ''' <summary>
        ''' Parameters are required unless GetBlankHL7Macro switches this off; an omitted optional
        ''' parameter is cleared to an empty string by ValidateParmList.
        ''' </summary>
        Friend Property IsRequired As Boolean = True
        Friend Property ValueString As String = ""
        Friend Property ValueIsNumeric As Boolean = False
        ''' <summary>
        ''' Inclusive numeric bounds, applied only when ValueIsNumeric is True and the two bounds
        ''' differ. Left at 0 and 0, the value is only checked for being a number.
        ''' </summary>
        Friend Property NumberRangeStart As Integer = 0
        Friend Property NumberRangeEnd As Integer = 0
        Friend Property ValidationError As String = ""

        ''' <summary>
        ''' Equal bounds, including the default 0 and 0, mean "no range"; any two different bounds
        ''' make the value ranged.
        ''' </summary>
        Friend ReadOnly Property IsRangedValue As Boolean
            Get
                If NumberRangeEnd = NumberRangeStart Then Return False Else Return True
            End Get
        End Property

        ''' <summary>
        ''' Checks run in order: a required value that is empty fails; an optional value that is
        ''' empty passes with no further checks; then delimiter characters are checked; then numeric
        ''' form and range. ValidationError is reset at the start of each call and holds the reason
        ''' for a failure.
        ''' </summary>
        Friend Function Validate() As Boolean
            Try
                ValidationError = ""
                If IsRequired And Len(ValueString) = 0 Then
                    ValidationError = Me.Name & " is required"
                    Return False
                End If

                If Len(ValueString) = 0 Then
                    Return True
                End If


                'Character escape check
                Dim strBad As String = ""
                ' Rejects values containing the field, component or repeat delimiter taken from
                ' the shared controller, because such a value written into a component would split
                ' it into extra fields, components or repeats. The three are tested one character
                ' each, at positions 1 to 3 of strBad, so each delimiter is taken as a single
                ' character.
                With _ParentController
                    strBad = .FieldDelimiter & .ComponentDelimiter & .RepeatDelimiter
                End With
                Dim i As Integer = 0
                For i = 1 To 3
                    If ValueString.Contains(Mid(strBad, i, 1)) Then
                        ValidationError = "Parameters CANNOT contain the characters {" & strBad & "}"
                        Return False
                    End If
                Next
                ' Numeric checks apply only when ValueIsNumeric is set. A non-number gets a
                ' message that mentions the range when one is defined.
                If ValueIsNumeric Then
                    Dim lngTest As Integer
                    If Not IsNumeric(ValueString) Then
                        If IsRangedValue Then
                            ValidationError = Me.Name & " must be a number between " & Me.NumberRangeStart.ToString & " and " & Me.NumberRangeEnd.ToString
                            Return False
                        Else
                            ValidationError = Me.Name & " must be a number"
                            Return False
                        End If
                    End If

                    ' IsNumeric accepts decimals and CInt rounds them, so the range test sees the
                    ' rounded number: against 1 to 50, "50.4" becomes 50 and passes, while "50.6"
                    ' becomes 51 and fails.
                    lngTest = CInt(ValueString)
                    If Me.IsRangedValue Then
                        'Ranged Numeric
                        If lngTest < NumberRangeStart Or lngTest > NumberRangeEnd Then
                            ValidationError = Me.Name & " must be a number between " & Me.NumberRangeStart.ToString & " and " & Me.NumberRangeEnd.ToString
                            Return False
                        End If
                    End If
                End If
                Return True

            Catch ex As Exception
                ValidationError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Only the name is set; every other rule keeps its default until GetBlankHL7Macro changes
        ''' it.
        ''' </summary>
        Sub New(ByVal strParameterName As String)
            Name = strParameterName
        End Sub

    End Class

 
    ''' <summary>
    ''' Engine-level error text. EvaluateAnHL7Message, ReplaceItem and ValidateMacroScript reset it,
    ''' and most failures set it, including exceptions caught inside TransFormafield.
    ''' </summary>
    Friend Property ValidationError As String = ""
    ''' <summary>
    ''' Value lists for the random generators. Each starts empty, is filled on first use by its
    ''' Load...IntoSortedList call, and is then reused for the life of the engine. Values are picked
    ''' by position with GetByIndex, not by key.
    ''' </summary>
    Private MyStateNames As New System.Collections.SortedList
    Private MyCityNames As New System.Collections.SortedList
    Private MyStreetNames As New System.Collections.SortedList
    Private MyLastNames As New System.Collections.SortedList
    Private MyFirstNames As New System.Collections.SortedList
    Private MyMaleFirstNames As New System.Collections.SortedList
    Private MyFemaleFirstNames As New System.Collections.SortedList
    ''' <summary>
    ''' The alphabet that RandomString picks from, using 1-based Mid positions 1 to 26.
    ''' </summary>
    Private Const sUPPERCASE As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>
    ''' Shared, so it belongs to the class rather than to each engine. Constructing another engine
    ''' with a different controller replaces it for every existing engine and for
    ''' CTFParameter.Validate.
    ''' </summary>
    Private Shared _ParentController As UltraPortHL7Controller
 
    ''' <summary>
    ''' Macros in execution order. The public members take 1-based positions and convert them to
    ''' this list's 0-based indexes.
    ''' </summary>
    Private _MyMacros As New List(Of HL7TransformationMacro)
    Friend Sub New(ByVal oParentController As UltraPortHL7Controller)
        _ParentController = oParentController
    End Sub

    ''' <summary>
    ''' An empty optional argument means "leave that delimiter group unchanged". For example,
    ''' strFieldDelimiter "!" with the others empty changes only the field separators. ReencodeHL7
    ''' catches its own errors and returns "", so the fallback to the original Value applies only
    ''' when the call itself throws.
    ''' </summary>
    Friend Function ReEncodeHL7String(ByVal oMsg As HL7Message, Optional ByVal strEncodingChars As String = "", _
        Optional ByVal strFieldDelimiter As String = "", Optional ByVal strSegmentDelimiter As String = "") As String
        Dim oRencoder As New lcReencoder(strEncodingChars, strFieldDelimiter, strSegmentDelimiter)
        Try
            Return oRencoder.ReencodeHL7(oMsg)
        Catch ex As Exception
            Return oMsg.Value
        End Try
    End Function

    ''' <summary>
    ''' Applies all macros in place to the message's segment objects. Segments are handled in order,
    ''' and for each one the macros run in list order, so a later macro sees values an earlier one
    ''' changed on the same segment. A macro aimed at a segment name that occurs several times runs
    ''' once per occurrence. The result is False if any TransFormafield call recorded an error, but
    ''' the remaining macros still run.
    ''' </summary>
    Friend Function EvaluateAnHL7Message(ByVal oHL7Message As HL7Message) As Boolean
        Try
            ValidationError = ""
            With oHL7Message
                Dim i As Integer = 0
                Dim n As Integer = .Segmentcount
                'Cycle through each segment of the message
                For i = 1 To n
                    With .GetSegment(i)
                        ' The segment name is upper-cased, but the macro's SegmentName is compared
                        ' as stored, so a macro whose SegmentName holds lower-case letters never
                        ' matches.
                        Dim strSegName As String = .SegmentName.ToUpper
                        ' Now for every segment found in the incoming message... Iterate through all active macros
                        Dim lngMacro As Integer = 0
                        For lngMacro = 0 To _MyMacros.Count - 1
                            With _MyMacros(lngMacro)
                                ' Disabled macros stay in the list, and in any saved script, but
                                ' are skipped here.
                                If .IsEnabled = True And .SegmentName = strSegName Then
                                    ' If a macro is found with a matching segment name then
                                    ' 1.If not a conditional macro then apply the macro change
                                    ' 2.If a conditional macro then evaluate the segment's designated field to apply the condition
                                    Dim bRun As Boolean = True
                                    ' If there are any conditional logic then evaluat
                                    If .IsConditional Then
                                        'Evaluate the field
                                        If .EvaluateHL7Field(oHL7Message.GetSegment(i)) <> HL7SearchResultEnum.SearchResult_True Then
                                            ' Only SearchResult_True lets a conditional macro run;
                                            ' SearchResult_Error from a failed evaluation skips
                                            ' the macro without setting ValidationError.
                                            bRun = False
                                        End If
                                    End If
                                    ' The macro from the list and a fresh GetSegment(i) are passed
                                    ' rather than the With targets, so TransFormafield works on
                                    ' the same segment object the condition just tested.
                                    If bRun Then
                                        ' If all conditional logic passed then run the macro
                                        Me.TransFormafield(_MyMacros(lngMacro), oHL7Message.GetSegment(i))

                                    End If
                                End If
                            End With
                        Next
                    End With
                Next
            End With
            Return Len(ValidationError) = 0
        Catch ex As Exception
            ValidationError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites one component of one field in oSeg according to oMacro.MacroName. Each operation
    ''' has two modes. With UpdateAllInstances False it changes repeat 1 directly, without calling
    ''' EvaluateAValue, since a conditional macro already passed EvaluateHL7Field. With it True it
    ''' loops over repeats 1 to FieldInstances, and most operations change a repeat only if
    ''' EvaluateAValue accepts that repeat's current value. Exceptions, including a missing _Parms
    ''' entry, end the method and are stored in ValidationError. An unknown name changes nothing.
    ''' </summary>
    Friend Sub TransFormafield(ByVal oMacro As HL7TransformationMacro, ByVal oSeg As HL7Segment)
        Try
            Dim intField As Integer = oMacro.FieldNumber
            Dim intComponent As Integer = oMacro.ComponentNumber
            ' Padding makes sure the target field exists before it is written; a macro on field 12
            ' of a segment with 8 fields first pads the segment to 12 fields.
            If oSeg.FieldCount < intField Then
                oSeg.PadFieldsTo(intField)
            End If
            ' Every branch acts on this field through the With block; the branches that copy
            ' between fields fetch a second field of the same segment.
            With oSeg.GetField(intField, True)
                Dim strMacro As String = oMacro.MacroName.ToUpper

                ' Names are compared upper-cased, so the case of the stored MacroName does not
                ' matter here, unlike SegmentName in EvaluateAnHL7Message.
                If strMacro = "StaticValue".ToUpper Then
                    ' Replaces the value in component with the value in Parm(1) only if ALL the optional conditions 
                    ' have evaluated to True (or the field in the microcode IsConditional property is set to False). 
                    ' Replaces the component value of ALL repeats if the UpdateAllInstances property of the macro is True

                    'Replace the 1st component value in the field with the specified value
                    Dim strValue As String = oMacro._Parms(0).ValueString
                    ' The first parameter is written unchanged; ValidateParmList stored the whole
                    ' list text there, so "A,B" writes "A,B".
                    If Not oMacro.UpdateAllInstances Then
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        ' Each repeat is tested on its current value before it is overwritten.
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next

                    End If
                    Exit Sub
                End If

                ' DefaultValue never calls EvaluateAValue, even in the all-repeats loop: whether
                ' each repeat is empty is its only condition. A repeat holding only spaces has
                ' nonzero length and is kept.
                If strMacro = "DefaultValue".ToUpper Then
                    'Set the value ONLY if the selected component is empty
                    Dim strValue As String = oMacro._Parms(0).ValueString
                    If Not oMacro.UpdateAllInstances Then
                        If Len(.ComponentValue(intComponent, 1)) = 0 Then
                            .ComponentValue(intComponent, 1) = strValue
                        End If
                    Else
                        For k = 1 To .FieldInstances
                            If Len(.ComponentValue(intComponent, k)) = 0 Then
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next

                    End If
                ElseIf strMacro = "Prefix".ToUpper Then
                    ' Prefix concatenates even onto an empty component: prefix "X-" turns "123"
                    ' into "X-123", and an empty value into "X-".
                    Dim strPrefix As String = oMacro._Parms(0).ValueString
                    Dim strValue As String = ""
                    If Not oMacro.UpdateAllInstances Then
                        strValue = .ComponentValue(intComponent, 1)
                        .ComponentValue(intComponent, 1) = strPrefix & strValue
                    Else
                        For k = 1 To .FieldInstances
                            strValue = .ComponentValue(intComponent, k)
                            If oMacro.EvaluateAValue(strValue, k) Then
                                .ComponentValue(intComponent, k) = strPrefix & strValue
                            End If
                        Next

                    End If
                ElseIf strMacro = "Suffix".ToUpper Then
                    ' Suffix mirrors Prefix at the end of the value: suffix "-A" turns "123" into
                    ' "123-A".
                    Dim strSuffix As String = oMacro._Parms(0).ValueString
                    Dim strValue As String = ""
                    If Not oMacro.UpdateAllInstances Then
                        strValue = .ComponentValue(intComponent, 1)
                        .ComponentValue(intComponent, 1) = strValue & strSuffix
                    Else
                        For k = 1 To .FieldInstances
                            strValue = .ComponentValue(intComponent, k)
                            If oMacro.EvaluateAValue(strValue, k) Then
                                .ComponentValue(intComponent, k) = strValue & strSuffix
                            End If
                        Next
                    End If
                ElseIf strMacro = "Replace".ToUpper Then
                    ' Replace needs two parameters, and an empty search text leaves the field
                    ' unchanged. Matching is case-insensitive through CompareMethod.Text: search
                    ' "abc" with replacement "Z" turns "xABCy" into "xZy". The InStr test skips
                    ' the write when nothing matches, and an empty replacement deletes the
                    ' matches.
                    Dim strToFind As String = oMacro._Parms(0).ValueString
                    Dim strReplaceWith As String = oMacro._Parms(1).ValueString
                    Dim strValue As String = ""
                    If Len(strToFind) > 0 Then
                        If Not oMacro.UpdateAllInstances Then
                            strValue = .ComponentValue(intComponent, 1)
                            If Len(strValue) > 0 Then
                                If InStr(strValue, strToFind, CompareMethod.Text) > 0 Then
                                    strValue = Replace(strValue, strToFind, strReplaceWith, , , CompareMethod.Text)
                                    .ComponentValue(intComponent, 1) = strValue
                                End If
                            End If
                        Else
                            For k = 1 To .FieldInstances
                                strValue = .ComponentValue(intComponent, k)
                                If oMacro.EvaluateAValue(strValue, k) Then
                                    If Len(strValue) > 0 Then
                                        If InStr(strValue, strToFind, CompareMethod.Text) > 0 Then
                                            strValue = Replace(strValue, strToFind, strReplaceWith, , , CompareMethod.Text)
                                            .ComponentValue(intComponent, k) = strValue
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                ElseIf strMacro = "Scrub".ToUpper Then
                    ' Scrub deletes every occurrence of its search text. Unlike Replace it passes
                    ' no CompareMethod, so InStr and Replace follow the project's Option Compare
                    ' setting.
                    Dim strToFind As String = oMacro._Parms(0).ValueString
                    Dim strValue As String = ""
                    If Len(strToFind) > 0 Then
                        If Not oMacro.UpdateAllInstances Then
                            strValue = .ComponentValue(intComponent, 1)
                            If Len(strValue) > 0 Then
                                If InStr(strValue, strToFind) > 0 Then
                                    strValue = Replace(strValue, strToFind, "")
                                    .ComponentValue(intComponent, 1) = strValue
                                End If
                            End If
                        Else
                            For k = 1 To .FieldInstances
                                strValue = .ComponentValue(intComponent, k)
                                If oMacro.EvaluateAValue(strValue, k) Then
                                    If Len(strValue) > 0 Then
                                        If InStr(strValue, strToFind) > 0 Then
                                            strValue = Replace(strValue, strToFind, "")
                                            .ComponentValue(intComponent, k) = strValue
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                ElseIf strMacro = "SwapComponent".ToUpper Then
                    'swap the values
                    Dim oConv As New HL7NumberConverter
                    ' The partner component number comes from HL7NumberConverter, and a parameter
                    ' it cannot convert becomes 0.
                    oConv.Convert(oMacro._Parms(0).ValueString.Trim)
                    Dim intSwapped As Integer = IIf(oConv.Converted, CInt(oConv.NumericValue), 0)
                    Dim strValue As String = ""
                    Dim strReplace As String = ""
                    ' Swapping a component with itself is skipped. Both values are read before
                    ' either is written, so component 2 "A" and component 4 "B" end up as "B" and
                    ' "A".
                    If intSwapped <> intComponent Then
                        If Not oMacro.UpdateAllInstances Then
                            strReplace = .ComponentValue(intSwapped, 1)
                            strValue = .ComponentValue(intComponent, 1)

                            .ComponentValue(intSwapped, 1) = strValue
                            .ComponentValue(intComponent, 1) = strReplace
                        Else
                            For k = 1 To .FieldInstances
                                strReplace = .ComponentValue(intSwapped, k)
                                strValue = .ComponentValue(intComponent, k)

                                ' In the all-repeats loop the condition is tested on the selected
                                ' component's value, not on the partner's.
                                If oMacro.EvaluateAValue(strValue, k) Then
                                    .ComponentValue(intSwapped, k) = strValue
                                    .ComponentValue(intComponent, k) = strReplace
                                End If
                            Next
                        End If
                    End If
                ElseIf strMacro = "CopyTOFieldIfEmpty".ToUpper Then
                    ' Parameter 0 names the target field and parameter 1 the target component, and
                    ' Local_ConvertToInteger turns either into 0 if it is not a number. A target
                    ' field of 0 does nothing, and copying a component onto itself is skipped.
                    Dim intTarget As Integer = Local_ConvertToInteger(oMacro._Parms(1).ValueString.Trim, 0)
                    Dim intTargetField As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim strValue As String = ""
                    If intTargetField > 0 Then
                        If Not (intTargetField = intField And intTarget = intComponent) Then
                            ' The target field comes from the same segment; a target beyond the
                            ' padded range relies on GetField's second argument, as the selected
                            ' field does.
                            Dim oTargetField As HL7Field = oSeg.GetField(intTargetField, True)

                            If Not oMacro.UpdateAllInstances Then
                                If Len(oTargetField.ComponentValue(intTarget, 1)) = 0 Then
                                    strValue = .ComponentValue(intComponent, 1)
                                    oTargetField.ComponentValue(intTarget, 1) = strValue
                                End If
                            Else
                                For k = 1 To .FieldInstances
                                    ' Only empty target repeats receive a value, with repeat k of
                                    ' the source filling repeat k of the target. Emptiness is
                                    ' tested before the condition, so EvaluateAValue is asked only
                                    ' about repeats that would change.
                                    If Len(oTargetField.ComponentValue(intTarget, k)) = 0 Then
                                        strValue = .ComponentValue(intComponent, k)
                                        If oMacro.EvaluateAValue(strValue, k) Then
                                            oTargetField.ComponentValue(intTarget, k) = strValue
                                        End If
                                    End If
                                Next

                            End If
                        End If
                    End If
                ElseIf strMacro = "CopyTOField".ToUpper Then
                    ' Copy value to 1st instance of target component in another field
                    Dim intTarget As Integer = Local_ConvertToInteger(oMacro._Parms(1).ValueString.Trim, 0)
                    ' Same parameter layout and guards as CopyTOFieldIfEmpty, but the target is
                    ' overwritten whatever it holds, including with an empty source value.
                    Dim intTargetField As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim strValue As String = ""
                    If intTargetField > 0 Then
                        If Not (intTargetField = intField And intTarget = intComponent) Then
                            Dim oTargetField As HL7Field = oSeg.GetField(intTargetField, True)

                            If Not oMacro.UpdateAllInstances Then
                                strValue = .ComponentValue(intComponent, 1)
                                oTargetField.ComponentValue(intTarget, 1) = strValue

                            Else
                                For k = 1 To .FieldInstances
                                    strValue = .ComponentValue(intComponent, k)
                                    If oMacro.EvaluateAValue(strValue, k) Then
                                        oTargetField.ComponentValue(intTarget, k) = strValue
                                    End If
                                Next
                            End If
                        End If
                    End If
                ElseIf strMacro = "CopyFrom".ToUpper Then
                    ' Copy value from 1st instance of desired component in SAME field
                    Dim intTarget As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    ' CopyFrom pulls into the selected component from the component named in
                    ' parameter 0 of the same field, the reverse direction of CopyTO.
                    Dim strBeforeValue As String = ""
                    Dim strValue As String = ""
                    If intTarget <> intComponent Then
                        If Not oMacro.UpdateAllInstances Then
                            strBeforeValue = .ComponentValue(intComponent, 1)
                            strValue = .ComponentValue(intTarget, 1)
                            .ComponentValue(intComponent, 1) = strValue
                        Else
                            For k = 1 To .FieldInstances
                                strBeforeValue = .ComponentValue(intComponent, k)
                                strValue = .ComponentValue(intTarget, k)
                                ' The condition is tested on the value about to be overwritten,
                                ' not on the value being copied in.
                                If oMacro.EvaluateAValue(strBeforeValue, k) Then
                                    .ComponentValue(intComponent, k) = strValue
                                End If
                            Next
                        End If
                    End If
                ElseIf strMacro = "CopyFromField".ToUpper Then
                    'Copy 1st instance of a component from another field
                    Dim intTarget As Integer = Local_ConvertToInteger(oMacro._Parms(1).ValueString.Trim, 0)
                    ' CopyFromField reads the field in parameter 0 and the component in parameter
                    ' 1 of the same segment; a field of 0 or the selected component itself is
                    ' skipped.
                    Dim intSourceField As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim strBeforeValue As String = ""
                    Dim strValue As String = ""
                    If intSourceField > 0 Then
                        If Not (intSourceField = intField And intTarget = intComponent) Then
                            Dim oSourceField As HL7Field = oSeg.GetField(intSourceField, True)

                            If Not oMacro.UpdateAllInstances Then
                                strBeforeValue = .ComponentValue(intComponent, 1)
                                strValue = oSourceField.ComponentValue(intTarget, 1)
                                .ComponentValue(intComponent, 1) = strValue

                            Else
                                For k = 1 To .FieldInstances
                                    strBeforeValue = .ComponentValue(intComponent, k)
                                    strValue = oSourceField.ComponentValue(intTarget, k)
                                    ' Repeat k of the source fills repeat k of the selected field;
                                    ' a source with fewer repeats yields whatever ComponentValue
                                    ' returns for a missing repeat.
                                    If oMacro.EvaluateAValue(strBeforeValue, k) Then
                                        .ComponentValue(intComponent, k) = strValue
                                    End If
                                Next
                            End If
                        End If
                    End If
                ElseIf strMacro = "CopyTO".ToUpper Then
                    'Copy the value of the current component to a different component in the same field
                    Dim intTarget As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    ' CopyTO writes the selected component into the component named by parameter 0
                    ' of the same field, with the condition tested on the source value.
                    Dim strValue As String = ""
                    If intTarget <> intComponent Then
                        If Not oMacro.UpdateAllInstances Then
                            strValue = .ComponentValue(intComponent, 1)
                            .ComponentValue(intTarget, 1) = strValue
                        Else
                            For k = 1 To .FieldInstances
                                strValue = .ComponentValue(intComponent, k)
                                If oMacro.EvaluateAValue(strValue, k) Then
                                    .ComponentValue(intTarget, k) = strValue
                                End If
                            Next
                        End If
                    End If

                ElseIf strMacro = "CopyToIfEmpty".ToUpper Then
                    'Overwrite a DIFFERENT component WITHIN the selected field with the current value
                    'There are NO checks to prevent against the possibility of Parm(1) being a mulirptpeating value
                    'If Parm(1) is a multi repeating value then the target of the copy is still only component 1
                    Dim intTarget As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    ' Same as CopyTO, but only target repeats that are empty are filled; emptiness
                    ' is tested before the condition.
                    Dim strValue As String = ""
                    If intTarget <> intComponent Then
                        If Not oMacro.UpdateAllInstances Then
                            If Len(.ComponentValue(intTarget, 1)) = 0 Then
                                strValue = .ComponentValue(intComponent, 1)
                                .ComponentValue(intTarget, 1) = strValue
                            End If
                        Else
                            For k = 1 To .FieldInstances
                                ' Each repeat is treated separately, so in a field with two
                                ' repeats where only repeat 2's target is empty, only repeat 2
                                ' changes.
                                If Len(.ComponentValue(intTarget, k)) = 0 Then
                                    strValue = .ComponentValue(intComponent, k)
                                    If oMacro.EvaluateAValue(strValue, k) Then
                                        .ComponentValue(intTarget, k) = strValue
                                    End If
                                End If
                            Next
                        End If
                    End If

                    ' New Feb 26, 2013 ----------------------------------------------
                ElseIf strMacro = "RandomStreetName".ToUpper Then
                    'Assign a random street name
                    If Not oMacro.UpdateAllInstances Then
                        ' The generator is called again for each repeat, so repeats get
                        ' independent random values. The generators return "Unknown" instead of
                        ' throwing when their list or random source fails.
                        .ComponentValue(intComponent, 1) = Me.RandomStreetName
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = Me.RandomStreetName
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomState".ToUpper Then
                    'Assign a random state abbreviation
                    If Not oMacro.UpdateAllInstances Then
                        ' State abbreviations come from the lazily loaded MyStateNames list.
                        .ComponentValue(intComponent, 1) = Me.RandomStateAbbreviation
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = Me.RandomStateAbbreviation
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomCityName".ToUpper Then
                    'Assign a random city name
                    If Not oMacro.UpdateAllInstances Then
                        ' City names come from the lazily loaded MyCityNames list.
                        .ComponentValue(intComponent, 1) = Me.RandomCityName
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = Me.RandomCityName
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomStreetAddress".ToUpper Then
                    'Assign a random street number followed by a value random street name
                    If Not oMacro.UpdateAllInstances Then
                        ' RandomStreetAddress combines a four-digit random number and a street
                        ' name into one component value.
                        .ComponentValue(intComponent, 1) = Me.RandomStreetAddress
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = Me.RandomStreetAddress
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "Blank".ToUpper Then
                    'Blank value
                    If Not oMacro.UpdateAllInstances Then
                        ' Writes an empty string; compare HL7Null, which writes two double quotes.
                        .ComponentValue(intComponent, 1) = ""
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = ""
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "DateStamp".ToUpper Then
                    ' Date and time stamps are taken once before the write, so every repeat gets
                    ' the same value. These formats use local time, and "HH" is the 24-hour hour.
                    Dim strValue As String = Date.Now.ToString("yyyyMMdd")
                    If Not oMacro.UpdateAllInstances Then
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "DateTimeStamp1".ToUpper Then
                    ' Same as DateStamp with hours and minutes added, yyyyMMddHHmm.
                    Dim strValue As String = Date.Now.ToString("yyyyMMddHHmm")
                    If Not oMacro.UpdateAllInstances Then
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "DateTimeStamp2".ToUpper Then
                    ' Same as DateStamp with hours, minutes and seconds added, yyyyMMddHHmmss.
                    Dim strValue As String = Date.Now.ToString("yyyyMMddHHmmss")
                    If Not oMacro.UpdateAllInstances Then
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "GUID".ToUpper Then
                    If Not oMacro.UpdateAllInstances Then
                        ' Guid.ToString gives 32 hex digits in five hyphen-separated groups; it is
                        ' upper-cased here.
                        Dim strValue As String = System.Guid.NewGuid.ToString.ToUpper
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                ' A new GUID is made for each repeat, unlike the date stamps,
                                ' which share one value.
                                Dim strValue As String = System.Guid.NewGuid.ToString.ToUpper
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "HL7MessageControlID".ToUpper Then
                    If Not oMacro.UpdateAllInstances Then
                        ' Control IDs come from the controller's RandomData each time one is
                        ' written.
                        Dim strValue As String = _ParentController.RandomData.UniqueHL7ControlID
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = _ParentController.RandomData.UniqueHL7ControlID
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "HL7Null".ToUpper Then
                    If Not oMacro.UpdateAllInstances Then
                        ' The literal """""" is two double-quote characters, the same value the
                        ' HL7Null property returns.
                        .ComponentValue(intComponent, 1) = """"""
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                .ComponentValue(intComponent, k) = """"""
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "HL7TableLookUp1".ToUpper Then
                    ' The four table lookup macros have parameter definitions in GetBlankHL7Macro,
                    ' but this dispatch leaves the field untouched for all of them.
                    Exit Sub
                ElseIf strMacro = "HL7TableLookUp2".ToUpper Then
                    Exit Sub
                ElseIf strMacro = "HL7TableLookUp3".ToUpper Then
                    Exit Sub
                ElseIf strMacro = "HL7TableLookUp4".ToUpper Then
                    Exit Sub
                ElseIf strMacro = "PadLeft".ToUpper Then
                    ' Parameter 0 gives the target width, and the pad character is the first
                    ' character of parameter 1 after trimming. String.PadLeft never shortens:
                    ' width 5 with "0" turns "42" into "00042", and "123456" stays as it is.
                    Dim intCnt As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim strChar As String = oMacro._Parms(1).ValueString.Trim
                    strChar = Left(strChar, 1)
                    If Not oMacro.UpdateAllInstances Then
                        Dim strTemp As String = .ComponentValue(intComponent, 1).PadLeft(intCnt, CChar(strChar))
                        .ComponentValue(intComponent, 1) = strTemp
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = .ComponentValue(intComponent, k).PadLeft(intCnt, CChar(strChar))
                                .ComponentValue(intComponent, k) = strTemp
                            End If
                        Next

                    End If
                    Exit Sub
                ElseIf strMacro = "PadRight".ToUpper Then
                    ' Mirror of PadLeft on the right: width 5 with "*" turns "42" into "42***".
                    Dim intCnt As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim strChar As String = oMacro._Parms(1).ValueString.Trim
                    strChar = Left(strChar, 1)
                    If Not oMacro.UpdateAllInstances Then
                        Dim strTemp As String = .ComponentValue(intComponent, 1).PadRight(intCnt, CChar(strChar))
                        .ComponentValue(intComponent, 1) = strTemp
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = .ComponentValue(intComponent, k).PadRight(intCnt, CChar(strChar))
                                .ComponentValue(intComponent, k) = strTemp
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "RandomAge".ToUpper Then
                    ' Parameters are the minimum then the maximum age in years, and each written
                    ' date comes from a separate RandomAge call.
                    Dim intMinYears As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim intMaxYears As Integer = Local_ConvertToInteger(oMacro._Parms(1).ValueString.Trim, 0)
                    If Not oMacro.UpdateAllInstances Then
                        Dim strTemp As String = RandomAge(intMinYears, intMaxYears)
                        .ComponentValue(intComponent, 1) = strTemp
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = RandomAge(intMinYears, intMaxYears)
                                .ComponentValue(intComponent, k) = strTemp
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "RandomFemaleFirstName".ToUpper Then
                    'Assign a random FEMALE first name
                    If Not oMacro.UpdateAllInstances Then
                        ' Female first names come from the lazily loaded MyFemaleFirstNames list.
                        Dim strTemp As String = RandomFemaleFirstName()
                        .ComponentValue(intComponent, 1) = strTemp
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = RandomFemaleFirstName()
                                .ComponentValue(intComponent, k) = strTemp
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomFirstName".ToUpper Then
                    'Assign a random first name (MALE or FEMALE)
                    If Not oMacro.UpdateAllInstances Then
                        ' Names come from MyFirstNames, a list separate from the male and female
                        ' lists.
                        Dim strTemp As String = RandomFirstName()
                        .ComponentValue(intComponent, 1) = strTemp
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = RandomFirstName()
                                .ComponentValue(intComponent, k) = strTemp
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomLastName".ToUpper Then
                    'Assign a random last name
                    If Not oMacro.UpdateAllInstances Then
                        Dim strTemp As String = RandomLastName()
                        .ComponentValue(intComponent, 1) = strTemp
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = RandomLastName()
                                .ComponentValue(intComponent, k) = strTemp
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomMaleFirstName".ToUpper Then
                    'Assign a random MALE first name
                    If Not oMacro.UpdateAllInstances Then
                        ' Male first names come from the lazily loaded MyMaleFirstNames list.
                        Dim strTemp As String = RandomMaleFirstName()
                        .ComponentValue(intComponent, 1) = strTemp
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = RandomMaleFirstName()
                                .ComponentValue(intComponent, k) = strTemp
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomNumber".ToUpper Then
                    'Assign a random number
                    Dim intCnt As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    If Not oMacro.UpdateAllInstances Then
                        Dim strValue As String = RandomNumberString(intCnt)
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = RandomNumberString(intCnt)
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomPastDate".ToUpper Then
                    If Not oMacro.UpdateAllInstances Then
                        ' RandomPastDate already returns a string, so ToString leaves it
                        ' unchanged.
                        Dim strValue As String = RandomPastDate.ToString
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = RandomPastDate.ToString
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "RandomPastDateTime".ToUpper Then
                    ' Validation keeps each bound within 1 to 99999, but each bound is checked on
                    ' its own.
                    Dim intMinDays As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim intMaxDays As Integer = Local_ConvertToInteger(oMacro._Parms(1).ValueString.Trim, 0)
                    If Not oMacro.UpdateAllInstances Then
                        Dim strValue As String = RandomPastDateTime(intMinDays, intMaxDays)
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = RandomPastDateTime(intMinDays, intMaxDays)
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "RandomSelection".ToUpper Then
                    'Assign a random selection
                    Dim strList As String = oMacro._Parms(0).ValueString
                    ' The list is the raw first parameter, commas included, as ValidateParmList
                    ' keeps it for RandomSelection; RandomSelection splits and trims it on each
                    ' call.
                    If Not oMacro.UpdateAllInstances Then
                        Dim strValue As String = RandomSelection(strList)
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = RandomSelection(strList)
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next

                    End If

                    Exit Sub
                ElseIf strMacro = "RandomSSN".ToUpper Then
                    'Assign a random SSN (nnn-nn-nnnn)
                    If Not oMacro.UpdateAllInstances Then
                        ' A new SSN-shaped value in the form nnn-nn-nnnn is generated for each
                        ' repeat.
                        Dim strValue As String = RandomSSN()
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = RandomSSN()
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "RandomString".ToUpper Then
                    'Assign a random alphabetical string in uppercase
                    Dim intCnt As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    If Not oMacro.UpdateAllInstances Then
                        Dim strValue As String = RandomString(intCnt)
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = RandomString(intCnt)
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If

                    Exit Sub
                ElseIf strMacro = "RandomStringLower".ToUpper Then
                    'Assign a random alphabetical string in lowercase
                    Dim intCnt As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    If Not oMacro.UpdateAllInstances Then
                        ' The True argument asks RandomString for lowercase letters.
                        Dim strValue As String = RandomString(intCnt, True)
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = RandomString(intCnt, True)
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "RandomTelephone".ToUpper Then
                    If Not oMacro.UpdateAllInstances Then
                        ' A new telephone-shaped value in the form (nnn) nnn-nnnn is generated for
                        ' each repeat.
                        Dim strValue As String = Me.RandomPhoneNumber
                        .ComponentValue(intComponent, 1) = strValue
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strValue As String = Me.RandomPhoneNumber
                                .ComponentValue(intComponent, k) = strValue
                            End If
                        Next
                    End If
                    Exit Sub
                ElseIf strMacro = "SubString".ToUpper Then
                    ' Start positions are 1-based, as in Mid. An omitted optional length is
                    ' cleared to "" by ValidateParmList and converts to 0 here, meaning "to the
                    ' end".
                    Dim intStartPosition As Integer = Local_ConvertToInteger(oMacro._Parms(0).ValueString.Trim, 0)
                    Dim intLength As Integer = Local_ConvertToInteger(oMacro._Parms(1).ValueString.Trim, 0)
                    If Not oMacro.UpdateAllInstances Then
                        Dim strTemp As String = .ComponentValue(intComponent, 1)
                        ' A start of 0, or one past the end of the value, leaves the component
                        ' unchanged. With "ABCDEFG", start 3 and length 2 give "CD", and start 3
                        ' with no length gives "CDEFG".
                        If intStartPosition > 0 And intStartPosition <= Len(strTemp) Then
                            If intLength > 0 Then
                                strTemp = Mid(strTemp, intStartPosition, intLength)
                            Else
                                strTemp = Mid(strTemp, intStartPosition)
                            End If
                            .ComponentValue(intComponent, 1) = strTemp
                        End If
                    Else
                        For k = 1 To .FieldInstances
                            If oMacro.EvaluateAValue(.ComponentValue(intComponent, k), k) Then
                                Dim strTemp As String = .ComponentValue(intComponent, k)
                                If intStartPosition > 0 And intStartPosition <= Len(strTemp) Then
                                    If intLength > 0 Then
                                        strTemp = Mid(strTemp, intStartPosition, intLength)
                                    Else
                                        strTemp = Mid(strTemp, intStartPosition)
                                    End If
                                    .ComponentValue(intComponent, k) = strTemp
                                End If
                            End If
                        Next
                    End If
                    Exit Sub
                End If

            End With
            Exit Sub
        Catch ex As Exception
            ' Errors are not rethrown; EvaluateAnHL7Message detects them only through this
            ' property.
            ValidationError = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Converts text with HL7NumberConverter and then to Integer with CInt, which rounds. Returns
    ''' intDefault when the text is not a number.
    ''' </summary>
    Private Function Local_ConvertToInteger(ByVal strValue As String, Optional ByVal intDefault As Integer = 0) As Integer
        Dim oCon As New HL7NumberConverter(strValue)
        If Not oCon.Converted Then
            Return intDefault
        Else
            Return CInt(oCon.NumericValue)
        End If
    End Function

    ''' <summary>
    ''' Reports the first pair of macros aimed at the same segment, field and component, using
    ''' 1-based positions; macros at positions 2 and 5 give "Macros #2 and #5 ...". The scan starts
    ''' from the lowest outer index, so the lower position is always named first. The macro name is
    ''' not compared, so two different operations on one component still count as duplicates.
    ''' </summary>
    Friend Function HasDuplicates() As Boolean
        Try
      
            With _MyMacros
                If .Count < 2 Then Return False
                Dim i As Integer = 0
                Dim j As Integer = 0
                For i = 0 To .Count - 1
                    For j = 0 To _MyMacros.Count - 1
                        If j <> i Then
                            With _MyMacros(j)
                                ' Uses And, so all three comparisons are evaluated for every pair;
                                ' each pair is examined twice, once in each order.
                                If .SegmentName = _MyMacros(i).SegmentName And .ComponentNumber = _MyMacros(i).ComponentNumber And .FieldNumber = _MyMacros(i).FieldNumber Then
                                    ValidationError = "Macros #" & (i + 1).ToString & " and #" & (j + 1).ToString & " both reference the same Segment, field and component."
                                    Return True
                                End If
                            End With
                        End If
                    Next
                Next
            End With
            Return False
        Catch ex As Exception
            ValidationError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes a 1-based position. A position out of range is caught and reported through
    ''' ValidationError instead of being thrown.
    ''' </summary>
    Friend Sub ReplaceItem(ByVal index As Integer, ByVal oMacro As HL7TransformationMacro)
        Try
            ValidationError = ""
            _MyMacros(index - 1) = oMacro
        Catch ex As Exception
            ValidationError = ex.Message
        End Try
    End Sub
    Friend ReadOnly Property Count As Integer
        Get
            Return _MyMacros.Count
        End Get
    End Property
    ''' <summary>
    ''' This is the default property, so engine(1) returns the first macro. Positions outside 1 to
    ''' Count return Nothing instead of throwing.
    ''' </summary>
    Default Friend ReadOnly Property item(ByVal index As Integer) As HL7TransformationMacro
        Get
            'Returns the item at the index position
            'The position is 1-based
            If index < 1 Or index > _MyMacros.Count Then

                Return Nothing
            Else
                Return _MyMacros(index - 1)
            End If
        End Get
    End Property
    Friend Sub Clear()
        _MyMacros.Clear()
    End Sub
    ''' <summary>
    ''' Takes a 1-based position with no range check, so an invalid position throws from
    ''' List.RemoveAt to the caller.
    ''' </summary>
    Friend Sub RemoveAt(ByVal idx As Integer)
        'index is 1-based
        _MyMacros.RemoveAt(idx - 1)
    End Sub
    ''' <summary>
    ''' Any exception from the list is swallowed, and ValidationError is not set.
    ''' </summary>
    Friend Sub Add(ByVal oMacro As HL7TransformationMacro)
        Try
            _MyMacros.Add(oMacro)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the macro list with the contents of an HTXML document. Each macro starts from
    ''' GetBlankHL7Macro, so its parameter definitions exist before ValidateParmList fills them from
    ''' PARMLIST. A macro whose parameters fail validation is still added, with the reason kept in
    ''' that macro's own ValidationError.
    ''' </summary>
    Private Function Load(ByVal oxml As HTXML) As Boolean
        Try
            With oxml
                Dim selRoot As System.Xml.XmlElement = .GetRootElement
               
                ' The root name is checked before Clear, so a document of the wrong kind leaves
                ' the current macros in place.
                If selRoot.Name <> "HL7TRANSFORMATIONSCRIPT" Then
                    ValidationError = "The XML value does NOT contain an UltraPort HL7 Transformation Script"
                    Return False
                End If
                ' From here on, any failure, including a non-numeric MACROCOUNT rejected by CInt,
                ' leaves the list empty or partly loaded.
                Me.Clear()
                Dim lngCount As Integer = CInt(.GetAttribute(selRoot, "MACROCOUNT", "0"))
                ' MACROCOUNT is used only to return early on zero; otherwise every child node is
                ' read, whatever the count says.
                If lngCount = 0 Then
                    Return True
                End If

                'Load the Macros
                Dim nlstMacros As System.Xml.XmlNodeList = .GetRootChildren
                Dim i As Integer = 0
                For i = 0 To nlstMacros.Count - 1
                    Dim strMacro As String = .GetAttribute(nlstMacros.Item(i), "MACRONAME", "")
                    ' An unknown MACRONAME still produces a macro through the Case Else branch, so
                    ' it is kept and saved again, but it does nothing when run.
                    Dim oMacro As HL7TransformationMacro = Me.GetBlankHL7Macro(strMacro)

                    oMacro.ParmListString = .GetAttribute(nlstMacros.Item(i), "PARMLIST", "")
                    oMacro.SegmentName = .GetAttribute(nlstMacros.Item(i), "SEGMENTNAME", "")
                    oMacro.FieldNumber = CInt(.GetAttribute(nlstMacros.Item(i), "FIELDNUMBER", "0"))
                    oMacro.ComponentNumber = CInt(.GetAttribute(nlstMacros.Item(i), "COMPONENTNUMBER", "0"))
                    ' MacroScriptXML writes Booleans as "True" or "False", which CBool reads back.
                    ' A missing attribute defaults to "0", which reads as False, so a script
                    ' without UPDATEALLINSTANCES loads with it False even though a new macro
                    ' defaults to True.
                    oMacro.IsEnabled = CBool(.GetAttribute(nlstMacros.Item(i), "ISENABLED", "0"))
                    oMacro.IsConditional = CBool(.GetAttribute(nlstMacros.Item(i), "ISCONDITIONAL", "0"))
                    oMacro.UpdateAllInstances = CBool(.GetAttribute(nlstMacros.Item(i), "UPDATEALLINSTANCES", "0"))
                    ' The operator is stored as the integer value of the enum and cast back here.
                    oMacro.oSearchAtom.SearchOperator = CType(CInt(.GetAttribute(nlstMacros.Item(i), "SEARCHOPERATOR", "0")), HL7SearchOperatorENUM)
                    oMacro.oSearchAtom.SetValues(.GetAttribute(nlstMacros.Item(i), "SEARCHPARMS", ""))
                    oMacro.oSearchAtom.SearchAllRepeatingFields = CBool(.GetAttribute(nlstMacros.Item(i), "SEARCHALLINSTANCES", "0"))
                    ' The search atom gets the macro's segment, field and component, so the
                    ' component EvaluateHL7Field compares comes from the saved COMPONENTNUMBER.
                    oMacro.oSearchAtom.Segment = oMacro.SegmentName
                    oMacro.oSearchAtom.Field = oMacro.FieldNumber
                    oMacro.oSearchAtom.Component = oMacro.ComponentNumber
                    ' Parses PARMLIST into parameter values now, so TransFormafield can read
                    ' _Parms without another parse.
                    oMacro.ValidateParmList()
                    Me.Add(oMacro)

                Next
            End With
            Return True

        Catch ex As Exception
            ValidationError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks that the file exists, then opens it through the controller's XML helper. Each failure
    ''' returns False with the reason in ValidationError.
    ''' </summary>
    Friend Function LoadFromFile(ByVal strFileName As String)
        Try
            If Not IsFile(strFileName) Then
                ValidationError = strFileName & " not found."
                Return False
            End If

            Dim oXML As HTXML = _ParentController.Utilities.NewHTXMLDocument
            If Not oXML.OpenFromFile(strFileName, True) Then
                ValidationError = "Error opening transformation script file."
                Return False
            End If
            ' Load decides the rest; a file that opens but is not a transformation script fails
            ' there.
            Return Load(oXML)

        Catch ex As Exception
            ValidationError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses the XML text and hands it to Load; a parse failure includes the helper's LastError in
    ''' ValidationError.
    ''' </summary>
    Friend Function LoadFromXML(ByVal sXML As String) As Boolean
        Try
            Dim oXML As HTXML = _ParentController.Utilities.NewHTXMLDocument
            With oXML
                If Not .OpenFromString(sXML) Then
                    ValidationError = "Invalid XML. " & .LastError
                    Return False
                End If
            End With

            Return Load(oXML)

        Catch ex As Exception
            ValidationError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the list in the format Load reads: a root with MACROCOUNT, and one MACRO element per
    ''' macro in list order. INDEX, UPDATED, NOTEPADVERSION and CODEOBJECTS are written but Load
    ''' does not read them, so order on reload comes from document order alone. Returns "" on
    ''' failure.
    ''' </summary>
    Friend Function MacroScriptXML() As String
        Try

            Dim strXML As String = "<HL7TRANSFORMATIONSCRIPT></HL7TRANSFORMATIONSCRIPT>"
            Dim oXML As HTXML = _ParentController.Utilities.NewHTXMLDocument
            ' The fixed literal gives the root element the name Load requires.
            oXML.OpenFromString(strXML)
            Dim selRoot As System.Xml.XmlElement = oXML.GetRootElement
            With oXML
                .SetAttribute(selRoot, "MACROCOUNT", _MyMacros.Count.ToString)
                ' UPDATED uses the local culture's long date and short time formats and is
                ' informational only.
                .SetAttribute(selRoot, "UPDATED", System.DateTime.Now.ToLongDateString & " at " & System.DateTime.Now.ToShortTimeString)
                .SetAttribute(selRoot, "NOTEPADVERSION", My.Application.Info.Version.ToString)
                .SetAttribute(selRoot, "CODEOBJECTS", "Yes")
                'Create the Sub Nodes
                Dim selNode As System.Xml.XmlElement = Nothing
                Dim i As Integer = 0

                For i = 0 To _MyMacros.Count - 1
                    With _MyMacros(i)
                        ' Each macro gets a fresh MACRO element appended under the root, keeping
                        ' list order.
                        strXML = "<MACRO></MACRO>"
                        selNode = oXML.XMLAddNode(selRoot, strXML, -1)
                        oXML.SetAttribute(selNode, "INDEX", (i + 1).ToString)
                        oXML.SetAttribute(selNode, "ISENABLED", .IsEnabled.ToString)
                        oXML.SetAttribute(selNode, "MACRONAME", .MacroName)
                        oXML.SetAttribute(selNode, "PARMLIST", .ParmListString)
                        oXML.SetAttribute(selNode, "ISCONDITIONAL", .IsConditional.ToString)
                        oXML.SetAttribute(selNode, "SEGMENTNAME", .SegmentName)
                        oXML.SetAttribute(selNode, "FIELDNUMBER", .FieldNumber.ToString)
                        oXML.SetAttribute(selNode, "COMPONENTNUMBER", .ComponentNumber.ToString)
                        oXML.SetAttribute(selNode, "UPDATEALLINSTANCES", .UpdateAllInstances.ToString)
                        oXML.SetAttribute(selNode, "SEARCHALLINSTANCES", .oSearchAtom.SearchAllRepeatingFields.ToString)
                        ' The enum is written as its integer so Load can cast it back.
                        oXML.SetAttribute(selNode, "SEARCHOPERATOR", CStr(CInt(.oSearchAtom.SearchOperator)))
                        oXML.SetAttribute(selNode, "SEARCHPARMS", .oSearchAtom.ValueList)

                    End With
                Next
                Return .XML
            End With

        Catch ex As Exception
            ValidationError = ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Checks every macro and stops at the first failure. An empty script is invalid here, although
    ''' Load accepts zero macros.
    ''' </summary>
    Friend Function ValidateMacroScript() As Boolean
        Try
            Dim i As Integer = 0
            ValidationError = ""
            If _MyMacros.Count = 0 Then
                ValidationError = "Script contains no transformation macros"
                Return False
            End If
            For i = 0 To _MyMacros.Count - 1
                With _MyMacros(i)
                    ' ValidateParmList parses ParmListString again, so this check also refreshes
                    ' every parameter's value.
                    If Not .ValidateParmList Then
                        ValidationError = "Error in Macro #" & (i + 1).ToString & ". Details: " & .ValidationError
                        Return False
                    End If
                    ' The condition is checked only when it will be used.
                    If .IsConditional Then
                        If Not .oSearchAtom.IsValid Then
                            ValidationError = "There is an error in the conditional matching instruction in Macro #" & (i + 1).ToString
                            Return False
                        End If
                    End If
                End With
            Next
            Return True
        Catch ex As Exception
            ValidationError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Factory for macros. It matches the name without regard to case and returns a macro with the
    ''' standard name spelling, its parameter definitions in positional order, and Instructions
    ''' text. Unknown names keep the given name and set RequiresDataValue, but get no parameters, so
    ''' ValidateParmList accepts them and TransFormafield leaves the field unchanged. An exception
    ''' returns a macro with an empty name.
    ''' </summary>
    Public Function GetBlankHL7Macro(ByVal strMacroName As String) As HL7TransformationMacro
        Try
            ' Returns a blank macro with the name and other properties set to default
            Select Case strMacroName.ToUpper
                ' The name is copied in its standard spelling, so a script saved as "staticvalue"
                ' reloads as "StaticValue".
                Case "StaticValue".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "StaticValue"
                        Dim parm As New CTFParameter("strValue")
                        .AddParm(parm)
                        .Instructions = "Replaces the component value with the value passed in parameter 1 [" & parm.Name & "]"
                    End With
                    Return oMacro
                Case "Replace".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "Replace"
                        Dim parm1 As New CTFParameter("strValueToFind")
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("strValueToReplaceWith")
                        .AddParm(parm2)
                        .Instructions = "If the value passed in [" & parm1.Name & "] exists in the selected component data it will be replaced with the value passed in [" & parm2.Name & "]. The search value is NOT case-sensitive. All actions are within the selected HL7 segment."
                    End With
                    Return oMacro
                Case "Scrub".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "Scrub"
                        Dim parm1 As New CTFParameter("strScrubValue")
                        .AddParm(parm1)
                        .Instructions = "Removes ALL instances of the value passed in parameter 1 [" & parm1.Name & "] from the component data. NOTE: Parameter 1 is NOT case-sensitive. Example: If parameter 1 is ABC then the component value ABCDEF would be changed to DEF, component value AbCdEf would be changed to dEf."
                    End With
                    Return oMacro
                Case "Prefix".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "Prefix"
                        Dim parm As New CTFParameter("strPrefix")
                        .AddParm(parm)
                        .Instructions = "Adds the value passed in parameter 1 [" & parm.Name & "] to the beginning of the component value"
                    End With
                    Return oMacro
                Case "Suffix".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "Suffix"
                        Dim parm As New CTFParameter("strSuffix")
                        .AddParm(parm)
                        .Instructions = "Adds the value passed in parameter 1 [" & parm.Name & "] to the end of the component value"
                    End With
                    Return oMacro
                Case "DefaultValue".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "DefaultValue"
                        Dim parm As New CTFParameter("strValue")
                        .AddParm(parm)
                        .Instructions = "Replaces the component value with the value passed in parameter 1 [" & parm.Name & "] ONLY if the selected component value is empty"
                    End With
                    Return oMacro
                Case "Blank".ToUpper
                    ' Parameterless macros are built with object initializers. With no _Parms,
                    ' ValidateParmList accepts any list text for them.
                    Return New HL7TransformationMacro With {.MacroName = "Blank", .Instructions = "Clears the component value."}
                Case "SwapComponent".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "SwapComponent"
                        ' Marked numeric with no range, so any number passes validation; the
                        ' converted value is used as a component number in the same field.
                        Dim parm As New CTFParameter("intComponentNumber")
                        parm.ValueIsNumeric = True
                        .AddParm(parm)
                        .Instructions = "Swaps the component data in component #intComponentNumber with the value in the selected component. All actions are within the selected HL7 field."
                    End With
                    Return oMacro
                Case "CopyTo".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "CopyTo"
                        Dim parm As New CTFParameter("intComponentNumber")

                        parm.ValueIsNumeric = True
                        .AddParm(parm)
                        .Instructions = "Replaces the component data in component #intComponentNumber with the value in the selected component. All actions are within the selected HL7 field."
                    End With
                    Return oMacro
                Case "CopyToIfEmpty".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "CopyToIfEmpty"
                        Dim parm As New CTFParameter("intComponentNumber")
                        parm.ValueIsNumeric = True
                        .AddParm(parm)
                        .Instructions = "Replaces the component data in #intComponentNumber with the value in the selected component ONLY if component #intComponent is empty.All actions are within the selected HL7 field."
                    End With
                    Return oMacro
                Case "CopyToField".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "CopyToField"
                        Dim parm1 As New CTFParameter("intFieldNumber")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("intComponentNumber")
                        parm2.ValueIsNumeric = True
                        .AddParm(parm2)
                        .Instructions = "Replaces the component data in field #intFieldNumber, component #intComponent with the value in the selected component. All actions are within the selected HL7 segment."
                    End With
                    Return oMacro

                ' The stored name keeps the capital "TO" to match the dispatch string in
                ' TransFormafield, although matching ignores case.
                Case "CopyTOFieldIfEmpty".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "CopyTOFieldIfEmpty"
                        Dim parm1 As New CTFParameter("intFieldNumber")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("intComponentNumber")
                        parm2.ValueIsNumeric = True
                        .AddParm(parm2)
                        .Instructions = "Replaces the component data in field #intFieldNumber, component #intComponent with the value in the selected component ONLY if the target field/component is empty. All actions are within the selected HL7 segment."
                    End With
                    Return oMacro

                Case "DateStamp".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "DateStamp", .Instructions = "Replaces the value with the current system date (yyyymmdd)"}
                Case "DateTimeStamp1".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "DateTimeStamp1", .Instructions = "Replaces the value with the current system date and time to the minute (yyyymmddhhmm)"}
                Case "DateTimeStamp2".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "DateTimeStamp2", .Instructions = "Replaces the value with the current system date and time to the second (yyyymmddhhmmss)"}
                Case "GUID".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "GUID", .Instructions = "Replaces the value with a system-generated GUID (Globally Unique Identifier)"}
                Case "HL7MessageControlID".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "HL7MessageControlID", .Instructions = "Replaces the value with a system-generated HL7 compliant Message Control ID (MSH 10.1)"}
                Case "HL7Null".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "HL7Null", .Instructions = "Replaces the component value with an HL7 explicit NULL (" & Chr(34) & Chr(34) & ")."}
                ' The lookup macros only define parameters and Instructions here; running them
                ' leaves the field unchanged.
                Case "HL7TableLookUp1".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "HL7TableLookUp1"
                        Dim parm1 As New CTFParameter("intTableID")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("strTableCodeKey")
                        .AddParm(parm2)
                        Dim parm3 As New CTFParameter("strDefaultIfNotFound")
                        ' An optional trailing parameter is cleared to "" when the list omits it.
                        parm3.IsRequired = False
                        .AddParm(parm3)
                        .Instructions = "Replaces the component data with the return value of a table lookup into the internal HL7 table with id # [" & parm1.Name & "]. It will look up the coded value [" & parm2.Name & "]. If passed, the optional 3rd parameter [" & parm3.Name & "] will be returned if coded value [" & parm2.Name & "] is not found in the table."
                    End With
                    Return oMacro
                Case "HL7TableLookUp2".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "HL7TableLookUp2"
                        Dim parm1 As New CTFParameter("intTableID")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("strTableCodeKey")
                        .AddParm(parm2)

                        Dim parm3 As New CTFParameter("intComponentToReplace")
                        parm3.ValueIsNumeric = True
                        ' Range bounds are inclusive, so 1 and 50 both pass.
                        parm3.NumberRangeStart = 1
                        parm3.NumberRangeEnd = 50
                        .AddParm(parm3)

                        Dim parm4 As New CTFParameter("strDefaultIfNotFound")
                        parm4.IsRequired = False
                        .AddParm(parm4)
                        .Instructions = "Like HL7TableLookup1 this method replaces the component data with the return value of a table lookup into the internal HL7 table with id # [" & parm1.Name & "]. It will look up the coded value [" & parm2.Name & "]. Parameter 3 [" & parm3.Name & "] will indicate a different component within the same HL7 field which will be updated. If passed, the optional 4th parameter [" & parm4.Name & "] will be returned if coded value [" & parm2.Name & "] is not found in the table."
                    End With
                    Return oMacro
                Case "HL7TableLookUp3".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "HL7TableLookUp3"
                        Dim parm1 As New CTFParameter("intTableID")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)

                        Dim parm2 As New CTFParameter("strDefaultIfNotFound")
                        parm2.IsRequired = False
                        .AddParm(parm2)
                        .Instructions = "Replaces the component data with the return value of a table lookup into the internal HL7 table with id # [" & parm1.Name & "]. It will look up the coded value (the original value in the selected component). If passed, the optional 2nd parameter [" & parm2.Name & "] will be returned if coded value is not found in the table. If 2nd parameter is not passed and the coded value is not found in the table then the value of the component is not changed."
                    End With
                    Return oMacro
                Case "HL7TableLookUp4".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "HL7TableLookUp4"
                        Dim parm1 As New CTFParameter("intTableID")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)

                        Dim parm2 As New CTFParameter("intComponentToReplace")
                        parm2.ValueIsNumeric = True
                        parm2.NumberRangeStart = 1
                        parm2.NumberRangeEnd = 50
                        .AddParm(parm2)

                        Dim parm3 As New CTFParameter("strDefaultIfNotFound")
                        parm3.IsRequired = False
                        .AddParm(parm3)
                        .Instructions = "Like HL7TableLookup3 this replaces the component data with the return value of a table lookup into the internal HL7 table with id # [" & parm1.Name & "]. It will look up the coded value (the original value in the selected component) and replaces the component value in another component within the same HL7 Field indicated in parameter #2 [" & parm2.Name & "]. If passed, the optional 3rd parameter [" & parm3.Name & "] will be returned if coded value is not found in the table. If 3rd parameter is not passed and the coded value is not found in the table then the value of the target component will be changed to the value of the selected component."
                    End With
                    Return oMacro
                Case "PadLeft".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "PadLeft"
                        ' RequiresDataValue only affects how DisplayName labels the macro.
                        .RequiresDataValue = True
                        Dim parm1 As New CTFParameter("intNumberOfCharacters")
                        parm1.ValueIsNumeric = True
                        ' The width is limited to 1 to 50 characters.
                        parm1.NumberRangeStart = 1
                        parm1.NumberRangeEnd = 50
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("strPadCharacter")
                        .AddParm(parm2)
                        .Instructions = "Increases the length of the component value to [" & parm1.Name & "] characters in length by padding to the left with [" & parm2.Name & "]. If the original value is equal to or longer than [" & parm1.Name & "] characters in length it will be left unchanged."
                    End With
                    Return oMacro
                Case "PadRight".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "PadRight"
                        .RequiresDataValue = True
                        Dim parm1 As New CTFParameter("intNumberOfCharacters")
                        parm1.ValueIsNumeric = True
                        parm1.NumberRangeStart = 1
                        parm1.NumberRangeEnd = 50
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("strPadCharacter")
                        .AddParm(parm2)
                        .Instructions = "Increases the length of the component value to [" & parm1.Name & "] characters in length by padding to the right with [" & parm2.Name & "]. If the original value is equal to or greater than [" & parm1.Name & "] characters in length it will be left unchanged."
                    End With
                    Return oMacro
                Case "RandomStreetAddress".ToUpper
                    'Random Generators---------------- ----August 2008
                    Return New HL7TransformationMacro With {.MacroName = "RandomStreetAddress", .Instructions = "Replaces the value with a random 4 digit street number and a random street name from an internal database with over 2000 unique street names"}
                Case "RandomCityName".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomCityName", .Instructions = "Replaces the value with a random city name from an internal database of over 1000 city names"}
                Case "RandomState".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomState", .Instructions = "Replaces the value with a random U.S. State abbreviation from an internal database"}
                Case "RandomStreetName".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomStreetName", .Instructions = "Replaces the value with a random street name from an internal database with over 2000 unique street names"}
                Case "RandomFemaleFirstName".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomFemaleFirstName", .Instructions = "Replaces the value with a random FEMALE first name from an internal database of over 800 unique values"}
                Case "RandomFirstName".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomFirstName", .Instructions = "Replaces the value with a random first name from an internal database of over 1000 unique values"}
                Case "RandomLastName".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomLastName", .Instructions = "Replaces the value with a random last name (surname) from an internal database of over 1000 unique values"}
                Case "RandomMaleFirstName".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomMaleFirstName", .Instructions = "Replaces the value with a random MALE first name from an internal database of over 800 unique values"}
                Case "RandomNumber".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "RandomNumber"
                        Dim parm1 As New CTFParameter("intNumberOfDigits")
                        ' Unlike intNumberOfCharacters in RandomString, this parameter is not
                        ' marked numeric, so any non-empty text passes validation.
                        .AddParm(parm1)
                        .Instructions = "Replaces the value with a randomly generated number which is " & parm1.Name & " digits in length"
                    End With
                    Return oMacro
                Case "RandomPastDate".ToUpper
                    ' RandomPastDate reaches back at most 27740 days (365 times 76).
                    Return New HL7TransformationMacro With {.MacroName = "RandomPastDate", .Instructions = "Replaces the value with a random date from the past (1 day to 75 years formatted yyyymmdd"}
                Case "RandomPastDateTime".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "RandomPastDateTime"
                        Dim parm1 As New CTFParameter("intMinimumDays")
                        parm1.ValueIsNumeric = True
                        parm1.NumberRangeStart = 1
                        ' Each of the two bounds is validated separately within 1 to 99999.
                        parm1.NumberRangeEnd = 99999
                        .AddParm(parm1)

                        Dim parm2 As New CTFParameter("intMaximumDays")
                        parm2.ValueIsNumeric = True
                        parm2.NumberRangeStart = 1
                        parm2.NumberRangeEnd = 99999
                        .AddParm(parm2)
                        .Instructions = "Replaces the value with a random datetime from the range [intMinimumDays] to [intMaximumDays] in the past  formatted yyyymmddhhmm"
                    End With
                    Return oMacro
                Case "RandomAge".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "RandomAge"
                        Dim parm1 As New CTFParameter("intMinimumYears")
                        parm1.ValueIsNumeric = True
                        parm1.NumberRangeStart = 1
                        parm1.NumberRangeEnd = 99999
                        .AddParm(parm1)

                        Dim parm2 As New CTFParameter("intMaximumYears")
                        parm2.ValueIsNumeric = True
                        parm2.NumberRangeStart = 1
                        parm2.NumberRangeEnd = 99999
                        .AddParm(parm2)
                        .Instructions = "Replaces the value with a random date from the past which (if evaluated as a date of birth) would result in the person's age being between [intMinimumYearss] to [intMaximumYears] old (formatted yyyymmdd)"
                    End With
                    Return oMacro
                Case "RandomSelection".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "RandomSelection"
                        Dim parm1 As New CTFParameter("CommaDelimitedList")
                        .AddParm(parm1)
                        .Instructions = "Replaces the component value with a random selection from the item list in parameter 1 [" & parm1.Name & "] which must be a comma delimited list of items (Example: Lab1, Lab2, Lab3)."
                    End With
                    Return oMacro
                Case "RandomSSN".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomSSN", .Instructions = "Replaces the value with a randomly generated 9 digit number formatted as USA social security number 'nnn-nn-nnnn'"}
                Case "RandomString".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "RandomString"
                        Dim parm1 As New CTFParameter("intNumberOfCharacters")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)
                        .Instructions = "Replaces the value with a randomly generated alphabetical value (Upper Case) which is [" & parm1.Name & "] characters in length"
                    End With
                    Return oMacro
                Case "RandomTelephone".ToUpper
                    Return New HL7TransformationMacro With {.MacroName = "RandomTelephone", .Instructions = "Replaces the value with a randomly generated 10 digit number formatted as USA telephone number '(nnn) nn-nnnn'"}
                Case "SubString".ToUpper
                    Dim oMacro As New HL7TransformationMacro
                    With oMacro
                        .MacroName = "SubString"
                        ' RequiresDataValue here marks that the operation cuts the existing value.
                        .RequiresDataValue = True
                        Dim parm1 As New CTFParameter("intStartingPosition")
                        parm1.ValueIsNumeric = True
                        .AddParm(parm1)
                        Dim parm2 As New CTFParameter("intNumberOfCharacters")
                        parm2.ValueIsNumeric = True
                        ' The second parameter is optional; when omitted, SubString keeps
                        ' everything from the start position.
                        parm2.IsRequired = False
                        .AddParm(parm2)
                        .Instructions = "Replaces the component value with a substring beginning at position [" & parm1.Name & "] and extending to position [" & parm2.Name & "]. If the optional second parameter [" & parm2.Name & "] is omitted then the entire value from position [" & parm1.Name & "] is returned."
                    End With
                    Return oMacro
                ' Unknown names keep the caller's spelling so they survive a save and reload
                ' unchanged.
                Case Else
                    'Undefined Macro
                    Return New HL7TransformationMacro With {.MacroName = strMacroName, .RequiresDataValue = True, .Instructions = "UNDEFINED MACRO. Will not alter the value of the component data at all"}
            End Select


        Catch ex As Exception
            ' An exception returns a macro with no name and no parameters, which matches no
            ' dispatch branch.
            Return New HL7TransformationMacro
        End Try
    End Function

    ''' <summary>
    ''' Two double-quote characters, the same value the HL7Null macro writes.
    ''' </summary>
    Public ReadOnly Property HL7Null() As String
        Get
            Return Chr(34) & Chr(34)
        End Get
    End Property
    ''' <summary>
    ''' Picks one comma-separated item at random and trims it. An empty list gives "", and a single
    ''' item is returned without a random draw. For "Lab1, Lab2, Lab3", UBound is 2, so
    ''' RandomInteger(1, 3) minus 1 selects a 0-based index; the chosen item is trimmed to "Lab2"
    ''' rather than " Lab2".
    ''' </summary>
    Public Function RandomSelection(ByVal selectionList As String) As String
        Try
            Dim strList As String = selectionList.Trim
            If Len(strList) = 0 Then
                Return ""
            End If
            Dim list() As String = Split(strList, ",")
            'If only one item then there is no need to randomize
            If UBound(list) = 0 Then
                Return list(0).Trim
            End If
            'Generate an index

            Dim lngIdx As Integer = _ParentController.Utilities.RandomInteger(1, UBound(list) + 1) - 1
            Return list(lngIdx).Trim
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Formats nine random digits as nnn-nn-nnnn: "123456789" becomes "123-45-6789".
    ''' </summary>
    Public Function RandomSSN() As String
        Try
            ' RandomNumberString returns "" on failure, and the Mid calls then produce "--".
            Dim strTemp As String = Me.RandomNumberString(9)
            Return Mid(strTemp, 1, 3) & "-" & Mid(strTemp, 4, 2) & "-" & Right(strTemp, 4)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Formats ten random digits as a telephone number: "1234567890" becomes "(123) 456-7890".
    ''' </summary>
    Public Function RandomPhoneNumber() As String
        Try
            'Returns a telephone number as (nnn) nnn-nnnn
            Dim strNumber As String = RandomNumberString(10)
            Dim strValue As String = "(" & Mid(strNumber, 1, 3)
            ' Right takes the last four digits, positions 7 to 10.
            strValue = strValue & ") " & Mid(strNumber, 4, 3) & "-" & Right(strNumber, 4)
            Return strValue
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the controller's next control ID, or "" if the controller is unavailable.
    ''' </summary>
    Public Function HL7MessageControlID() As String
        Try
            Return _ParentController.RandomData.UniqueHL7ControlID
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a random string of letters of exactly intLength characters, upper case unless
    ''' blnLowerCase is set. A length of 0 or less returns "".
    ''' </summary>
    Public Function RandomString(ByVal intLength As Integer, Optional ByVal blnLowerCase As Boolean = False) As String
        Try

            If intLength <= 0 Then Return ""
            Dim strResp As String = ""
            ' The loop runs while the length is at most intLength, so it builds one extra letter,
            ' and Left trims it: for 3, four letters are drawn and the first three kept.
            While Len(strResp) <= intLength
                Dim intPos As Integer = _ParentController.Utilities.RandomInteger(1, 26)
                strResp = strResp & Mid(sUPPERCASE, intPos, 1)
            End While
            If blnLowerCase Then strResp = strResp.ToLower
            strResp = Left(strResp, intLength)
            Return strResp
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Builds exactly intLength digits by concatenating whole random integers and cutting the
    ''' result. A length of 0 or less returns "".
    ''' </summary>
    Public Function RandomNumberString(ByVal intLength As Integer) As String
        Try
            If intLength <= 0 Then Return ""
            Dim strResp As String = ""
            ' Whole numbers of varying width are appended until the string is longer than
            ' intLength. For 4, "482" then "91027" gives "48291027", which is cut to "4829".
            While Len(strResp) <= intLength
                Dim intPos As Integer = _ParentController.Utilities.RandomInteger(1, 99999)
                strResp = strResp & intPos.ToString
            End While
            strResp = Left(strResp, intLength)
            Return strResp
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Picks a female first name by position. RandomInteger(1, Count) minus 1 gives a 0-based index
    ''' for GetByIndex, and any failure returns "Unknown".
    ''' </summary>
    Public Function RandomFemaleFirstName() As String
        Dim intMax As Integer
        Try
            If MyFemaleFirstNames.Count = 0 Then
                MyFemaleFirstNames = LoadFemaleFirstNamesIntoSortedList()
            End If

            ' The list is filled first, so Count is nonzero unless the loader returned an empty
            ' list.
            intMax = _ParentController.Utilities.RandomInteger(1, MyFemaleFirstNames.Count) - 1
            Return CStr(MyFemaleFirstNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Same as RandomFemaleFirstName, using the male list.
    ''' </summary>
    Public Function RandomMaleFirstName() As String
        Dim intMax As Integer
        Try
            If MyMaleFirstNames.Count = 0 Then
                MyMaleFirstNames = LoadMaleFirstNamesIntoSortedList()
            End If

            intMax = _ParentController.Utilities.RandomInteger(1, MyMaleFirstNames.Count) - 1
            Return CStr(MyMaleFirstNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Returns a yyyyMMdd date that gives a year difference from today between intMinYears and
    ''' intMaxYears. A first guess is made in days, then corrected a month at a time; any failure
    ''' returns "Unknown".
    ''' </summary>
    Public Function RandomAge(ByVal intMinYears As Integer, ByVal intMaxYears As Integer) As String
        'Determines a date of birth which computes to an age between min and max years
        Try
            Dim strResp As String = ""
            ' Return a date (in yyyymmdd) which is within a past period
            'between these 2 values
            Dim lngMinDays As Integer = intMinYears * 365
            ' Years are turned into days at 365 per year, ignoring leap days, so the first guess
            ' can be a few days off; the loop below corrects it.
            Dim lngMaxDays As Integer = intMaxYears * 365
            ' For 20 to 30 years the guess is 7300 to 10950 days back.
            Dim nDays As Integer = _ParentController.Utilities.RandomInteger(lngMinDays, lngMaxDays)
            Dim dtTemp As Date = Date.Now.AddDays(nDays * -1)
            'compute the age
            nDays = DateDiff(DateInterval.Year, dtTemp, Date.Now)
' DateDiff by Year counts calendar-year boundaries crossed, not completed birthdays. The loop
' moves the date back a month when the difference is too small and forward a month when it is too
' large, until the difference fits.
Start:
            If nDays >= intMinYears And nDays <= intMaxYears Then
                strResp = dtTemp.ToString("yyyyMMdd")
                Return strResp
            ElseIf nDays < intMinYears Then
                dtTemp = DateAdd(DateInterval.Month, -1, dtTemp)
            ElseIf nDays > intMaxYears Then
                dtTemp = DateAdd(DateInterval.Month, 1, dtTemp)
            End If
            nDays = DateDiff(DateInterval.Year, dtTemp, Date.Now)
            ' A date moved forward past today gives a negative difference, and today's date is
            ' returned instead of looping.
            If nDays < 0 Then
                strResp = Date.Now.ToString("yyyyMMdd")
                Return strResp
            Else
                GoTo Start

            End If
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function

    ''' <summary>
    ''' Returns yyyyMMddHHmm for a random number of days in the past. The hour is the current time
    ''' of day, because AddDays keeps it, and the minutes are replaced with 00, 15, 30 or 45.
    ''' </summary>
    Public Function RandomPastDateTime(ByVal intMinDays As Integer, ByVal intMaxDays As Integer) As String
        Try
            Dim strResp As String = ""
            ' Return a date (in yyyymmddhhmm) which is within a past period
            'between these 2 values
            Dim nDays As Integer = _ParentController.Utilities.RandomInteger(intMinDays, intMaxDays)
            ' The day count is negated so the date moves into the past.
            Dim dtTemp As Date = Date.Now.AddDays(nDays * -1)
            strResp = dtTemp.ToString("yyyyMMddHH")
            ' Choices 1 to 4 map to the four quarter-hour minute values below.
            Dim intFour As Integer = _ParentController.Utilities.RandomInteger(1, 4)
            Select Case intFour
                Case 1
                    strResp = strResp & "00"
                Case 2
                    strResp = strResp & "15"
                Case 3
                    strResp = strResp & "30"
                Case 4
                    strResp = strResp & "45"
            End Select
            Return strResp
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Returns a random yyyyMMdd date between 1 and 27740 days before today, or "Unknown" on
    ''' failure.
    ''' </summary>
    Public Function RandomPastDate() As String
        Try
            Dim strResp As String = ""
            ' Return a date (in yyyymmdd) which is within a past period
            'between 1 day and 76 years
            Dim nMaxDays As Integer = 365 * 76
            ' RandomInteger supplies the day count; a result outside 1 to 27740 would still be
            ' turned into a past date.
            Dim nDays As Integer = _ParentController.Utilities.RandomInteger(1, nMaxDays)
            Dim dtTemp As Date = Date.Now.AddDays(nDays * -1)
            strResp = dtTemp.ToString("yyyyMMdd")
            Return strResp
        Catch ex As Exception
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Picks a street name by position. RandomInteger(0, Count) minus 1 can give -1, which is
    ''' raised to 0, so the first name is favoured slightly. Any failure returns "Unknown".
    ''' </summary>
    Public Function RandomStreetName() As String
        Dim intMax As Integer
        Try
            If MyStreetNames.Count = 0 Then
                MyStreetNames = LoadStreetNamesIntoSortedList()
            End If

            ' The lower bound here is 0, unlike the name generators that use 1, which is why the
            ' clamp is needed.
            intMax = _ParentController.Utilities.RandomInteger(0, MyStreetNames.Count) - 1
            If intMax < 0 Then intMax = 0
            Return CStr(MyStreetNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Returns four random digits, a space and a random street name, for example "4829 " followed
    ''' by the name; any failure returns "Unknown".
    ''' </summary>
    Public Function RandomStreetAddress() As String
        Dim intMax As Integer
        Try
            If MyStreetNames.Count = 0 Then
                MyStreetNames = LoadStreetNamesIntoSortedList()
            End If

            intMax = _ParentController.Utilities.RandomInteger(0, MyStreetNames.Count) - 1
            If intMax < 0 Then intMax = 0
            ' Uses the same street list and index rule as RandomStreetName.
            Return RandomNumberString(4) & " " & CStr(MyStreetNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Picks a city name with the same 0-based draw and clamp as RandomStreetName.
    ''' </summary>
    Public Function RandomCityName() As String
        Dim intMax As Integer
        Try
            If MyCityNames.Count = 0 Then
                MyCityNames = LoadCityNamesIntoSortedList()
            End If

            intMax = _ParentController.Utilities.RandomInteger(0, MyCityNames.Count) - 1
            If intMax < 0 Then intMax = 0
            Return CStr(MyCityNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Picks a state abbreviation with the same draw and clamp as RandomStreetName.
    ''' </summary>
    Public Function RandomStateAbbreviation() As String
        Dim intMax As Integer
        Try
            If MyStateNames.Count = 0 Then
                MyStateNames = LoadStateNamesIntoSortedList()
            End If

            intMax = _ParentController.Utilities.RandomInteger(0, MyStateNames.Count) - 1
            If intMax < 0 Then intMax = 0
            Return CStr(MyStateNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Picks from the combined first-name list with the same draw and clamp as RandomStreetName.
    ''' </summary>
    Public Function RandomFirstName() As String
        Dim intMax As Integer
        Try
            If MyFirstNames.Count = 0 Then
                MyFirstNames = LoadFirstNamesIntoSortedList()
            End If

            intMax = _ParentController.Utilities.RandomInteger(0, MyFirstNames.Count) - 1
            If intMax < 0 Then intMax = 0
            Return CStr(MyFirstNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function
    ''' <summary>
    ''' Picks a last name with the same 1-based draw as the male and female first-name generators.
    ''' </summary>
    Public Function RandomLastName() As String
        Dim intMax As Integer
        Try
            If MyLastNames.Count = 0 Then
                MyLastNames = LoadLastNamesIntoSortedList()
            End If

            ' RandomInteger(1, Count) minus 1 gives a 0-based index; no clamp is applied here.
            intMax = _ParentController.Utilities.RandomInteger(1, MyLastNames.Count) - 1
            Return CStr(MyLastNames.GetByIndex(intMax))
        Catch
            Return "Unknown"
        End Try
    End Function


    ''' <summary>
    ''' Returns its argument unchanged, matching what the StaticValue macro writes for a plain
    ''' value.
    ''' </summary>
    Public Function StaticValue(strValue As String) As String
        Return strValue
    End Function
End Class
