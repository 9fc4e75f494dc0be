''' <summary>
''' The last error an object recorded: its message, the method it came from and its number.
''' </summary>
Public Class HL7Exception
    Private _ExceptionMessage As String = ""
    Private _ExceptionMethod As String = ""
    Private _ExceptionNumber As Integer = 0

    Public Sub New()
    End Sub

    Public ReadOnly Property ExceptionMessage As String
        Get
            Return _ExceptionMessage
        End Get
    End Property
    Public ReadOnly Property ExceptionMethod As String
        Get
            Return _ExceptionMethod
        End Get
    End Property
    Public ReadOnly Property ExceptionNumber As Integer
        Get
            Return _ExceptionNumber
        End Get
    End Property
    Public ReadOnly Property IsException As Boolean
        Get
            Return _ExceptionMessage.Length > 0 OrElse _ExceptionNumber <> 0
        End Get
    End Property
    ''' <summary>
    ''' The message followed by the method and number, e.g. "Port in use [Start() #1001]"; empty
    ''' when there is no error.
    ''' </summary>
    Public ReadOnly Property ExtendedErrorMessage As String
        Get
            If Not IsException Then Return ""
            Return _ExceptionMessage & " [" & _ExceptionMethod & " #" & _ExceptionNumber.ToString & "]"
        End Get
    End Property

    Public Sub Clear()
        _ExceptionMessage = ""
        _ExceptionMethod = ""
        _ExceptionNumber = 0
    End Sub
    Public Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        _ExceptionMessage = If(strErrorMessage, "")
        _ExceptionMethod = If(strErrorMethod, "")
        _ExceptionNumber = nErrorNumber
    End Sub
    Public Sub SetException(oException As HL7Exception)
        SetException(oException.ExceptionMessage, oException.ExceptionMethod, oException.ExceptionNumber)
    End Sub
    Public Function Copy() As HL7Exception
        Dim oCopy As New HL7Exception
        oCopy.SetException(Me)
        Return oCopy
    End Function
End Class
