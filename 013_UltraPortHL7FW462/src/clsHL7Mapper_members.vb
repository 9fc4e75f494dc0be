' Holds the mapper's shared state: delimiters copied from the controller at construction, the
' event-raising file handler, the message position metrics and the error status. AnalyzeHL7File
' fills MyMetrics through the file handler, and GetHL7MessageString reads messages back by those
' metrics, so analysis must run first. Failures go through SetException into LastException beside
' enError, and ClearErrors resets both.
Partial Friend Class clsHL7Mapper
    Private MyHL7Controller As UltraPortHL7Controller
    Private MSHMarker As String = ""
    Private MyBuffer As String = ""

    Private _MyFileName As String = ""
    ''' <summary>
    ''' Declared WithEvents so its Working and MarkerDetected events reach the mapper's handlers; it
    ''' stays Nothing until AnalyzeHL7File creates it.
    ''' </summary>
    Private WithEvents myFileHandler As clsTextFileHandler = Nothing

    ''' <summary>
    ''' Holds one entry per message and is replaced whole by FindMarkers; callers number messages
    ''' from 1, so message 1 is item 0.
    ''' </summary>
    Public MyMetrics As New List(Of clsMapMetric)
    Private _LastException As New HL7Exception
    Private _enError As HL7FileAnalyzer.EHFA_ErrorType = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError
    Private _BOM As String = ""
    Private _EOM As String = ""
    Private _SOM As String = ""
    Private _MaxLoad As Integer = 0
#Region "public interface"
    Public ReadOnly Property LastException As HL7Exception
        Get
            Return _LastException
        End Get
    End Property
    Public Sub ClearErrors()
        Me.enError = HL7FileAnalyzer.EHFA_ErrorType.EHFA_NoError
        Me.LastException.Clear()
    End Sub
    Private Sub SetException(strErrorMessage As String,
                             Optional strErrorMethod As String = "",
                             Optional nErrorNumber As Integer = 0)
        Try
            ' Errors here are swallowed, so reporting a failure cannot itself throw out of a
            ' caller's Catch block.
            Me.LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception

        End Try
    End Sub
    Public ReadOnly Property LastError() As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    Public Property enError As HL7FileAnalyzer.EHFA_ErrorType
        Get
            Return _enError
        End Get
        Set(value As HL7FileAnalyzer.EHFA_ErrorType)
            _enError = value
        End Set
    End Property
    Public Property BOM As String
        Get
            Return _BOM
        End Get
        Set(value As String)
            _BOM = value
        End Set
    End Property
    Public Property EOM As String
        Get
            Return _EOM
        End Get
        Set(value As String)
            _EOM = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the controller's segment delimiter; retrieved messages get their line endings
    ''' converted to it and always end with it.
    ''' </summary>
    Public Property SOM As String
        Get
            Return _SOM
        End Get
        Set(value As String)
            _SOM = value
        End Set
    End Property
    Public Property MaxLoad As Integer
        Get
            Return _MaxLoad
        End Get
        Set(value As Integer)
            _MaxLoad = value
        End Set
    End Property
    Public ReadOnly Property FileMessageCount As Integer
        Get
            Return MyMetrics.Count
        End Get
    End Property
    Public Property MyFileName As String
        Get
            Return _MyFileName
        End Get
        Set(value As String)
            _MyFileName = value
        End Set
    End Property

#End Region
End Class
