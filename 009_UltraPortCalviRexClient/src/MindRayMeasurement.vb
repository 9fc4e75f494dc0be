''' <summary>
''' Pairs a measurement name, kept as given, with a flag marking it required; these default to empty
''' and False.
''' </summary>
Class MindRayMeasurement
    Public Property MeasurementName As String = ""
    Public Property IsRequired() As Boolean = False
    Public Sub New(Optional sMeasurement As String = "", Optional blnRequired As Boolean = False)
        MeasurementName = sMeasurement
        IsRequired = blnRequired
    End Sub
End Class
