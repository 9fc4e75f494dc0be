''' <summary>
''' Holds one captured observation: the raw OBX segment text, its value both as a number and as
''' trimmed text, the parameter name as received, and its observation timestamp.
''' </summary>
Friend Class HL7OBXValue
    Public OBXSegmentValue As String = ""
    Public OBXNumericValue As Double = 0
    Public OBXStringValue As String = ""
    Public ParameterName As String = ""
    Public ObservationDate As String = ""
    Public Sub New(segValue As String, numValue As Double, stringValue As String, parmName As String, sObersvatinDate As String)
        OBXSegmentValue = segValue
        OBXNumericValue = numValue
        OBXStringValue = stringValue
        ParameterName = parmName
        ObservationDate = sObersvatinDate
    End Sub
End Class
