' Pairs a measurement name with a required flag. Copy is Friend-only and returns a new instance,
' letting MindRayProfile hand out and take in lists without sharing entries with callers.
Option Explicit On
Option Strict On
Public Class MindRayMeasurement
    Public Property MeasurementName As String = ""
    Public Property IsRequired As Boolean = False

    Public Sub New(Optional ByVal sMeasurement As String = "",
                   Optional ByVal blnRequired As Boolean = False)
        MeasurementName = sMeasurement
        IsRequired = blnRequired
    End Sub
    Friend Function Copy() As MindRayMeasurement
        Return New MindRayMeasurement With
               {
                    .MeasurementName = Me.MeasurementName,
                    .IsRequired = Me.IsRequired
               }
    End Function
End Class
