''' <summary>
''' The outcome of a check such as ToInteger: Success, and the message for each outcome.
''' </summary>
Public Class BOOLEANResultClass
    Public Property Success As Boolean = False
    Public Property SuccessMessage As String = ""
    Public Property ErrorMessageString As String = ""
End Class
