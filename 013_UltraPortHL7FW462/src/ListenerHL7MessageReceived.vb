''' <summary>
''' The one public way to the ListenerHL7Message of a received message, for listeners outside the
''' framework (004's TCPIPListeners): the ListenerMessage holds the listener's framing and ACK
''' options, and its acknowledgement is populated from the message's MSH as ListenerMessage does it.
''' </summary>
Partial Public Class ListenerHL7Message
    Public Shared Function FromReceivedMessage(oController As UltraPortHL7Controller, strHL7Message As String,
                                               strBOM As String, strEOM As String, strSegmentDelimiter As String,
                                               blnUseMsgEventInACK As Boolean, nUseMSH10InACK As Integer) As ListenerHL7Message
        Dim oMessage As New ListenerMessage
        With oMessage
            .BOM = strBOM
            .EOM = strEOM
            .SegmentDelimiter = strSegmentDelimiter
            .UseMsgEventInACK = blnUseMsgEventInACK
            .UseMSH10InAck = nUseMSH10InACK
            .ThisHL7Message = strHL7Message
            .PopulateAcknowledgment()
            .BuildThisAcknowledgement()
        End With
        Return New ListenerHL7Message(oController, oMessage)
    End Function
End Class
