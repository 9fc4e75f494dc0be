' Holds one measurement name, the text shown for it and whether it is required. The one-name
' constructor reuses the name as display text. Copy builds a separate instance with the same three
' values, so lists can be handed out without sharing objects.
Option Strict On
Option Explicit On
Public Class InterfaceMeasurement
        Public Property MeasurementName As String = ""
        Public Property IsRequired As Boolean = False
        Public Property DisplayValue As String = ""
        Public Sub New(Optional ByVal sMeasurement As String = "", _
                       Optional ByVal blnRequired As Boolean = False)
            MeasurementName = sMeasurement
            DisplayValue = sMeasurement
            IsRequired = blnRequired
        End Sub
        Public Sub New(ByVal sMeasurement As String, _
                       ByVal sDisplayValue As String, _
                       Optional ByVal blnRequired As Boolean = False)
            MeasurementName = sMeasurement
            DisplayValue = sDisplayValue
            IsRequired = blnRequired
        End Sub
        Public Function Copy() As InterfaceMeasurement
            Return New InterfaceMeasurement(MeasurementName, DisplayValue, IsRequired)
        End Function
    End Class
