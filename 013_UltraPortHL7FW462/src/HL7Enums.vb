''' <summary>
''' Comparison applied to a field. Greater-than uses numeric value 1, less-than uses value 2, and
''' between uses both. Ignore is -1.
''' </summary>
Public Enum HL7SearchOperatorENUM As Integer
    HL7Search_Ignore = -1
    HL7Search_IsEqualTo = 0
    HL7Search_IsNotEqualTo = 1
    HL7Search_BeginsWith = 2
    HL7Search_Contains = 3
    HL7Search_DoesNotBeginWith = 4
    HL7Search_DoesNotContain = 5
    HL7Search_IsBlank = 6
    HL7Search_IsNotBlank = 7
    HL7Search_IsHL7Null = 8
    HL7Search_IsNotHL7Null = 9
    HL7Search_IsDateValueGreaterThan = 10 'intnumericvalue 1
    HL7Search_IsDateValueLessThan = 11 'intnumericvalue 2
    HL7Search_IsDateValueBetween = 12 'intnumericvalue 1 and 2
    HL7Search_IsNumericValueGreaterThan = 13 'intnumericvalue 1
    HL7Search_IsNumericValueLessThan = 14 'intnumericvalue 2
    HL7Search_IsNumericValueBetween = 15 'intnumericvalue 1 and 2
    HL7Search_IsInLookUpTable = 16 'stringvalue is the named lookup table
    HL7Search_IsNotInLookUpTable = 17 'stringvalue is the named lookup table
End Enum
''' <summary>
''' Error and Ignored are separate from True and False, so the result cannot be treated as a
''' Boolean.
''' </summary>
Public Enum HL7SearchResultEnum As Integer
    SearchResult_Error = -1
    SearchResult_False = 0
    SearchResult_True = 1
    SearchResult_Ignored = 2
End Enum
