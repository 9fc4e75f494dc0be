''' <summary>
''' Checks the header fields of a received HL7 message against rules read from an XML string, and
''' marks the reply with a reject acknowledgement when one fails. The constructor turns the first
''' eleven child elements of the XML root into MSHEvaluator rules in MyEvaluators, matched by
''' position to MSHEvaluatorIDX. EvaluateMSH then runs each rule against its header field in fixed
''' order and stops at the first failure, writing that rule's message into the reply as a CE or AR
''' acknowledgement. Problems are recorded through SetError, IsError and LastError rather than
''' thrown, and the constructor must finish loading the rules before EvaluateMSH can use them.
''' </summary>
Friend Class MSHSegmentEvaluator

#Region "constructor"
    Friend Sub New(ByVal strValidationXML As String)
        Try
            ' An empty string turns every slot into enDontEvaluate, so EvaluateMSH then passes
            ' every message; a Nothing argument throws here and lands in the Catch.
            If strValidationXML.Length = 0 Then
                For i As Int32 = 0 To MyEvaluators.GetUpperBound(0)
                    MyEvaluators(i) = New MSHEvaluator(MSHFieldEvalutionOperator.enDontEvaluate, "", "")
                Next i
                Exit Sub
            End If
            Dim obHTXML As UltraPortHL7FW462.HTXML = (New UltraPortHL7FW462.UltraPortHL7Controller.HL7Utilities).NewHTXMLDocument


            ' On a parse failure the error is recorded and the constructor leaves before any slot
            ' in MyEvaluators is assigned.
            If obHTXML.OpenFromString(strValidationXML) = False Then SetError(obHTXML.LastError) : Exit Sub

            Dim o As List(Of Xml.XmlElement) = Nothing
            Dim enumOperator = MSHFieldEvalutionOperator.enDontEvaluate, dL As Double = 0
            Dim strVlist As String = ""
            Dim strMSG As String = ""

            o = obHTXML.GetChildElements(obHTXML.GetRootElement)

            ' One child element is needed for each of the eleven slots; children are matched by
            ' position, not by name, so child 0 drives MSH_F03 and child 6 drives MSH_F09_1, and
            ' any children past the eleventh are ignored.
            If o.Count < 11 Then
                For i As Int32 = 0 To MyEvaluators.GetUpperBound(0)
                    MyEvaluators(i) = New MSHEvaluator(MSHFieldEvalutionOperator.enDontEvaluate, "", "")
                Next
                SetError("Invalid XML in ValidationsXML")
                Exit Sub
            End If
            For i As Int32 = 0 To MyEvaluators.GetUpperBound(0)
                ' A missing VTYPE defaults to "0", which is enDontEvaluate; a non-numeric VTYPE
                ' throws into the Catch, leaving this and later slots unassigned.
                enumOperator = CInt(obHTXML.GetAttribute(o(i), "VTYPE", "0"))
                dL = CDbl(obHTXML.GetAttribute(o(i), "FIELD", "0"))
                ' VLIST items must be separated by Chr(167), because Evaluate wraps both the list
                ' and the value in that character to match whole items.
                strVlist = obHTXML.GetAttribute(o(i), "VLIST", "")
                strMSG = obHTXML.GetAttribute(o(i), "MSG", "")
                MyEvaluators(i) = New MSHEvaluator(enumOperator, strMSG, strVlist)
            Next
            obHTXML = Nothing
            ' The error state is cleared only once all eleven slots are loaded.
            ClearErrors()
        Catch ex As Exception
            SetError(ex.Message)
        End Try
    End Sub
#End Region

#Region "enums"
    ''' <summary>
    ''' Operators a rule can apply: skip the field, require a non-blank value, require a value found
    ''' in the list, or require a value absent from the list.
    ''' </summary>
    Enum MSHFieldEvalutionOperator
        'Evaluator Type
        enDontEvaluate = 0
        enRequired = 1
        enReqiredList = 2
        enRequiredNOTList = 3
    End Enum
#End Region

#Region "evaluator helper object"
    ''' <summary>
    ''' Holds one field's rule and error text; Failed keeps the result of the most recent Evaluate
    ''' call.
    ''' </summary>
    Private Class MSHEvaluator
        Public MyOperator As MSHFieldEvalutionOperator = MSHFieldEvalutionOperator.enDontEvaluate
        Public MyErrorMessage As String = ""
        Public Failed As Boolean = False
        Private MyValidationList As String = ""
        Private _ValidationList As String = ""
        Public Property ValidationList As String
            Get
                Return _ValidationList
            End Get
            Set(value As String)
                Try
                    _ValidationList = value
                    If value.Length > 0 Then
                        MyValidationList = (Chr(167) & _ValidationList & Chr(167)).ToUpper
                    End If
                Catch ex As Exception

                End Try
            End Set
        End Property

        ''' <summary>
        ''' Returns True when the value fails the rule, the opposite sense of EvaluateMSH's return
        ''' value.
        ''' </summary>
        Public Function Evaluate(ByVal strValue As String) As Boolean
            Try
                Failed = False
                If MyOperator = MSHFieldEvalutionOperator.enDontEvaluate Then Return Failed
                If strValue Is Nothing Then strValue = ""
                ' A blank or whitespace-only value fails every operator except enDontEvaluate.
                Failed = strValue.Trim.Length <= 0
                If Failed Then Return Failed
                ' Wrapping both sides in Chr(167) forces a whole-item match, and uppercasing both
                ' makes it case-insensitive despite the binary compare: list "ADT§ORM" becomes
                ' "§ADT§ORM§", so "adt" gives "§ADT§", found at 1, while "AD" gives "§AD§", found
                ' nowhere.
                Dim strEval As String = (Chr(167) & strValue.Trim & Chr(167)).ToUpper, strList As String = (Chr(167) & ValidationList & Chr(167)).ToUpper, x As Int32 = 0
                x = InStr(1, strList, strEval, CompareMethod.Binary)
                ' Only enReqiredList fails when the value is missing; every other operator takes
                ' the Else branch and fails when the value is found, so enRequired with an empty
                ' list, searching "§§", fails only on blank input.
                If MyOperator = MSHFieldEvalutionOperator.enReqiredList Then
                    Failed = IIf(x = 0, True, False)
                Else
                    Failed = IIf(x = 0, False, True)
                End If
                Return Failed
            Catch ex As Exception
                ' Any exception during the check counts as a failure.
                Failed = True
                Return Failed
            End Try
        End Function

        Public Sub New(ByVal enumOP As MSHFieldEvalutionOperator, ByVal sErrorMessage As String, ByVal sValidation As String)
            Failed = False
            MyErrorMessage = sErrorMessage
            ' Assigned through the property so its setter runs.
            ValidationList = sValidation
            MyOperator = enumOP
        End Sub

    End Class
#End Region

#Region "evaluator segment properties"
    Private strID As String = ""

    ''' <summary>
    ''' Set only by EvaluateMSH, reporting whether the last run stopped on a failed field.
    ''' </summary>
    Public Property EvaluationFailed As Boolean
        Get
            Return blnFailed
        End Get
        Private Set(value As Boolean)
            blnFailed = value
        End Set
    End Property

#End Region

#Region "privates"
    Private blnFailed As Boolean = False
    Private blnIsError As Boolean = False
    Private strLastError As String = ""
#End Region

#Region "properties"
    Public Property ID As String
        Get
            Return strID
        End Get
        Set(value As String)
            strID = value
        End Set
    End Property
    Public ReadOnly Property IsError As Boolean
        Get
            Return blnIsError
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            Return strLastError
        End Get
    End Property
#End Region

#Region "error control"
    Friend Sub ClearErrors()
        Try
            SetError("")
        Catch ex As Exception

        End Try
    End Sub

    Friend Sub SetError(ByVal strMessage As String)
        Try
            ' An empty message clears IsError and any other text sets it; a Nothing message throws
            ' and is swallowed, leaving the previous state unchanged.
            blnIsError = IIf(strMessage.Length = 0, False, True)
            strLastError = strMessage
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "evaluator"
    ''' <summary>
    ''' Upper bound 10 gives eleven slots, one for each MSHEvaluatorIDX member, whose values 0 to 10
    ''' index this array directly.
    ''' </summary>
    Private MyEvaluators(10) As MSHEvaluator
    Private ReadOnly Property Evaluator(ByVal idx As MSHEvaluatorIDX) As MSHEvaluator
        Get
            Return MyEvaluators(idx)
        End Get
    End Property

    ''' <summary>
    ''' Member order must match the order of the child elements in the validation XML; field 9 is
    ''' split into message type and event.
    ''' </summary>
    Private Enum MSHEvaluatorIDX
        MSH_F03
        MSH_F04
        MSH_F05
        MSH_F06
        MSH_F07
        MSH_F08
        MSH_F09_1
        MSH_F09_2
        MSH_F10
        MSH_F11
        MSH_F12
    End Enum

    ''' <summary>
    ''' Returns True when all header fields pass and False at the first failing field, after the
    ''' reply's acknowledgement has been set from that field's rule.
    ''' </summary>
    Public Function EvaluateMSH(ByRef obReply As UltraPortHL7FW462.ListenerHL7Message) As Boolean
        Try
            'Returning false indicates failure for use of the outer function

            Dim idx As MSHEvaluatorIDX
            ' Reset at the start so a pass does not report the previous run's failure.
            EvaluationFailed = False

            idx = MSHEvaluatorIDX.MSH_F03
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_SendingApplication)
            If MyEvaluators(idx).Failed = True Then
                ' With UseCACEAcks True a failure sends "CE", otherwise "AR"; either way the
                ' rule's MSG attribute becomes the acknowledgement text.
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            ' Each later field is reached only if every earlier one passed, so at most one
            ' acknowledgement is set per call.
            idx = MSHEvaluatorIDX.MSH_F04
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_SendingFacility)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F05
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_ReceivingApplication)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If


            idx = MSHEvaluatorIDX.MSH_F06
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_ReceivingFacility)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F07
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_MessageDate)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F08
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_Security)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F09_1
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_MessageType)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F09_2
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_MessageEvent)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F10
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_MessageControlID)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F11
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_TestProdFlag)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If

            idx = MSHEvaluatorIDX.MSH_F12
            MyEvaluators(idx).Evaluate(obReply.HL7MessageReceived.MSH_HL7Version)
            If MyEvaluators(idx).Failed = True Then
                If UseCACEAcks Then
                    obReply.SetAcknowledgementType("CE", MyEvaluators(idx).MyErrorMessage)
                Else
                    obReply.SetAcknowledgementType("AR", MyEvaluators(idx).MyErrorMessage)
                End If
                EvaluationFailed = True
                Return False
            End If
            ' All eleven fields passed or were skipped.
            Return True
        Catch ex As Exception
            ' An exception, such as an unassigned slot, is recorded and the message is reported as
            ' passing with EvaluationFailed left False.
            SetError(ex.Message)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Defaults to False, so failures produce "AR" unless a caller sets this.
    ''' </summary>
    Public Property UseCACEAcks As Boolean = False
#End Region

End Class
