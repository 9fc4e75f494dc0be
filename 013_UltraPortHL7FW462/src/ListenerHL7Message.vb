''' <summary>
''' An in-arriving message
''' </summary>
Public Class ListenerHL7Message

    Private _ParentController As UltraPortHL7Controller
    Private _ParentACK As ListenerMessage


    Public Property HL7MessageReceived As HL7Message
    Public Property HL7Acknowledgement As HL7Message

    ''' <summary>
    ''' Writes the type into MSA-1 and the text into MSA-3 of the first MSA segment of the parsed
    ''' acknowledgement. It returns False when there is no acknowledgement, no MSA segment, or any
    ''' exception, so callers must check the result.
    ''' </summary>
    Public Function SetAcknowledgementType(Optional strAcknowledgementType As String = "AA", Optional strAcknowledgementMessage As String = "") As Boolean

        Try
            If IsNothing(HL7Acknowledgement) = True Then Return False
            Dim tMSA As HL7Segment
            tMSA = HL7Acknowledgement.GetSegment("MSA", 1)
            If IsNothing(tMSA) = True Then Return False
            tMSA.Field(1, True).Value = strAcknowledgementType
            tMSA.Field(3, True).Value = strAcknowledgementMessage

            Return True
        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Starts False and is set to True only in the constructor, when the raw message text contains
    ''' TESTMESSAGEHANDLE anywhere.
    ''' </summary>
    Private _IsKeepAliveMessage As Boolean = False

    Public Property IsKeepAliveMessage As Boolean
        Get
            Return _IsKeepAliveMessage
        End Get
        Friend Set(value As Boolean)
            _IsKeepAliveMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the raw message and acknowledgement strings from the listener entry into HL7Message
    ''' objects created by the controller.
    ''' </summary>
    Friend Sub New(oParentController As UltraPortHL7Controller, HL7ACK As ListenerMessage)

        'assign some actual type information
        _ParentController = oParentController
        ' Kept so that SendTheAcknowledgement reads and writes the flag on this same listener
        ' entry.
        _ParentACK = HL7ACK

        With _ParentACK
            'determine if this is just a keep alive
            If InStr(.ThisHL7Message, TESTMESSAGEHANDLE) > 0 Then IsKeepAliveMessage = True

            'load the actual information - 
            HL7MessageReceived = _ParentController.NewHL7Message
            HL7MessageReceived.LoadHL7MessageString(.ThisHL7Message)

            'check to see if there is an aknowledgement -
            If Len(.ThisAcknowledgement) > 0 Then
                HL7Acknowledgement = _ParentController.NewHL7Message
                HL7Acknowledgement.LoadHL7MessageString(.ThisAcknowledgement)
            Else
                ' An empty acknowledgement string leaves this Nothing, so SetAcknowledgementType
                ' returns False and both acknowledgement properties return "".
                HL7Acknowledgement = Nothing
            End If
        End With
    End Sub

    Public ReadOnly Property AcknowledgementErrorMessage As String
        Get
            Try
                If IsNothing(HL7Acknowledgement) = True Then Return ""
                Dim tMSA As HL7Segment
                tMSA = HL7Acknowledgement.GetSegment("MSA", 1)
                If IsNothing(tMSA) = True Then Return ""
                ' Reads only component 1, subcomponent 1 of MSA-3, so any further components or
                ' repetitions of the text are dropped.
                Return tMSA.Field(3, True).ComponentValue(1, 1)

            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property

    Public ReadOnly Property AcknowledgementType As String
        Get
            Try
                If IsNothing(HL7Acknowledgement) = True Then Return ""
                Dim tMSA As HL7Segment
                tMSA = HL7Acknowledgement.GetSegment("MSA", 1)
                If IsNothing(tMSA) = True Then Return ""
                ' Same lookup as AcknowledgementErrorMessage but on MSA-1; "" means no
                ' acknowledgement, no MSA segment, or a failed read.
                Return tMSA.Field(1, True).ComponentValue(1, 1)

            Catch ex As Exception
                Return ""
            End Try

        End Get

    End Property


    ''' <summary>
    ''' Holds no state of its own and passes straight through to the listener entry's
    ''' SendThisAcknowledgement flag.
    ''' </summary>
    Public Property SendTheAcknowledgement As Boolean
        Set(value As Boolean)
            _ParentACK.SendThisAcknowledgement = value

        End Set
        Get
            Return _ParentACK.SendThisAcknowledgement
        End Get
    End Property

End Class
