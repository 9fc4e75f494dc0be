Imports System.Threading
Imports SchemaEngineAPI
Imports UltraPortHL7FW462

''' <summary>
''' Runs one framework listener per profile. Each framed message (BOM ... EOM, split across reads or
''' several in one read) is checked against the profile's MSH rules, imported through the profile's
''' API key and answered with the acknowledgement the profile asks for. Listener handles are the
''' profiles' short names.
''' </summary>
Friend Class TCPIPListeners

    ''' <summary>
    ''' Every event here carries the profile's short name as its handle, the same key that
    ''' GetMessagesCount, GetAcksCount and GetDisplayStatus look runners up by.
    ''' </summary>
    Public Event ListenerStarted(ByVal sListenerHandle As String, ByVal nPortNumber As Integer)
    Public Event ListenerStartError(ByVal sListenerHandle As String, ByVal strErrorMessage As String)
    Public Event ListenerStoppedNormally(ByVal sListenerHandle As String, ByVal nPortNumber As Integer)
    Public Event ListenerStoppedAbNormally(ByVal sListenerHandle As String, ByVal nPortNumber As Integer, ByVal strReasonForStopping As String)
    Public Event ListenerError(ByVal sListenerHandle As String, ByVal strErrorMessage As String)
    Public Event ListenerHeartbeat(ByVal sListenerHandle As String, ByVal nOpenConnections As Integer)
    Public Event CodeBlueEvent(ByVal sListenerHandle As String, ByVal nPortNumber As Integer)
    Public Event ConnectionAccepted(ByVal sListenerHandle As String, ByVal intNumberOfConnections As Integer)
    Public Event ConnectionDropped(ByVal sListenerHandle As String, ByVal intNumberOfConnections As Integer)
    Public Event HL7MessageReceived(ByVal sListenerHandle As String, ByVal strMessageID As String, ByVal sAckType As String)
    Public Event AcknowledgementSent(ByVal sListenerHandle As String, ByVal AckSent As HL7Message)
    Public Event FileAccessError(ByVal sListenerHandle As String, ByVal strErrorMessage As String)
    Public Event SystemError(ByVal sListenerHandle As String, ByVal sErrorMessage As String)
    ' No profile setting calls for a proxy or for per-profile file maintenance: these are declared
    ' for their handlers and never raised.
    Public Event ProxyError(ByVal strProfileID As String, ByVal strErrorMessage As String)
    Public Event ProxyStarted(ByVal strProfileID As String, ByVal ProxyPortNumber As Integer, ByVal ProxySendToIP As String)
    Public Event ProxyStopped(ByVal strProfileID As String)
    Public Event ProxyMessageDelivered(ByVal strProfileID As String, ByVal oMessage As HL7Message)
    Public Event FileMaintenanceCompleted(ByVal strProfileID As String, ByVal sFolder As String, ByVal NumberOfFilesPurged As Integer)
    Public Event FileMaintenanceStarted(ByVal strProfileID As String, ByVal sFolder As String)
    Public Event FileMaintenancePurgingFile(ByVal strProfileID As String, ByVal strFileName As String)

    ''' <summary>
    ''' Cleared at the start of StartAllListeners and StopAllListeners, then set on each failure
    ''' during that pass, so LastError describes only the current start or stop.
    ''' </summary>
    Public Property LastException As New HL7Exception
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Public ReadOnly Property Running As Boolean
        Get
            Return _Running
        End Get
    End Property

    ''' <summary>
    ''' True after a start only when at least one runner reached "Listening"; StopAllListeners sets
    ''' it back to False.
    ''' </summary>
    Private _Running As Boolean = False
    Private MyController As UltraPortHL7Controller
    Private MyProfiles As List(Of ListenerProfile)
    ''' <summary>
    ''' Rebuilt on every StartAllListeners; the old runners are stopped first and then discarded.
    ''' </summary>
    Private MyRunners As New List(Of ProfileRunner)

    ''' <summary>One profile's listener, framing buffer, database connection and counters.</summary>
    Private Class ProfileRunner
        Public Profile As ListenerProfile
        Public Listener As SimpleIPListener
        Public Database As clsAnyDatabaseConnection
        ''' <summary>
        ''' BOM, EOM and SegmentDelimiter stay empty until StartAllListeners decodes them from the
        ''' profile.
        ''' </summary>
        Public BOM As String = ""
        Public EOM As String = ""
        Public SegmentDelimiter As String = ""
        ''' <summary>
        ''' Holds the unframed tail of earlier reads until its EOM arrives. ProcessData reads and
        ''' writes it only while holding the runner's lock.
        ''' </summary>
        Public Buffer As String = ""
        ''' <summary>
        ''' Both counters are raised with Interlocked.Increment and read without a lock by the
        ''' Get...Count functions.
        ''' </summary>
        Public MessagesCount As Integer = 0
        Public AcksCount As Integer = 0
        Public DisplayStatus As String = "Offline"
        ''' <summary>
        ''' Starts at the runner's creation, so the idle timeout is measured from start-up until the
        ''' first message arrives.
        ''' </summary>
        Public LastActivity As Date = Now
        Public Connections As Integer = 0
        ''' <summary>
        ''' Stopping marks a stop that StopAllListeners asked for. CodeBlue is set by Heartbeat and
        ''' read by the ListenerStopped handler to decide whether to restart.
        ''' </summary>
        Public Stopping As Boolean = False
        Public CodeBlue As Boolean = False
    End Class

    Public Sub New(ByVal oController As UltraPortHL7Controller, ByVal oProfiles As List(Of ListenerProfile))
        MyController = oController
        MyProfiles = oProfiles
    End Sub

    Public Function StartAllListeners() As Boolean
        Dim blnAllStarted As Boolean = True
        LastException.Clear()
        ' Stops the listeners from an earlier start before their runners are cleared, so none
        ' keeps running without being tracked.
        If _Running Then StopAllListeners()
        MyRunners.Clear()
        For Each oProfile As ListenerProfile In MyProfiles
            Dim r As New ProfileRunner With {.Profile = oProfile}
            Try
                With MyController.Utilities
                    ' The profile keeps the framing as "-"-separated hex text. SOMString becomes
                    ' the segment delimiter that message parsing uses.
                    r.BOM = .FromAsciiHexString(oProfile.BOMString, "-")
                    r.EOM = .FromAsciiHexString(oProfile.EOMString, "-")
                    r.SegmentDelimiter = .FromAsciiHexString(oProfile.SOMString, "-")
                End With
                ' A key that cannot be read or run still starts the listener: each message is then
                ' answered with the key's refusal.
                Try
                    r.Database = New clsAnyDatabaseConnection(New APIKeyReader(oProfile.APIKeyFile, MyController))
                Catch ex As Exception
                    r.Database = Nothing
                End Try
                ' Each handler below captures its own r, so a callback works only on its profile's
                ' buffer, counters and flags.
                r.Listener = MyController.NewSimpleIPListener(oProfile.HL7PortNumber, oProfile.ProfileID, oProfile.ProfileShortName)
                ' The ByRef reply receives the framed acknowledgements for every whole message in
                ' this read, joined together. It is "" when there are none.
                AddHandler r.Listener.DataArrival, Sub(sID As String, sData As String, ByRef sReply As String) sReply = ProcessData(r, sData)
                AddHandler r.Listener.ConnectionAccepted, Sub(sID As String, nConnections As Integer, sSocketID As String, ByRef sInitialResponse As String)
                                                              r.Connections = nConnections
                                                              RaiseEvent ConnectionAccepted(r.Profile.ProfileShortName, nConnections)
                                                          End Sub
                AddHandler r.Listener.ListenerError, Sub(sID As String, sSource As String, sMessage As String)
                                                         RaiseEvent ListenerError(r.Profile.ProfileShortName, sMessage)
                                                     End Sub
                ' Heartbeat's result goes back through the ByRef flag. True asks the framework
                ' listener for a code blue.
                AddHandler r.Listener.ListenerHeartbeat, Sub(sID As String, sSource As String, ByRef blnCodeBlue As Boolean) blnCodeBlue = Heartbeat(r)
                ' Decides between three cases: a requested stop (ignored here), a code-blue
                ' restart, or an abnormal stop that is reported.
                AddHandler r.Listener.ListenerStopped, Sub(sID As String, sMessage As String, enState As SimpleIPListener.IPListenerState)
                                                           If r.Stopping Then Exit Sub
                                                           ' A code blue stops the listener with its connections; it listens again at once.
                                                           If r.CodeBlue AndAlso r.Listener.Start() Then
                                                               r.CodeBlue = False
                                                               Exit Sub
                                                           End If
                                                           r.DisplayStatus = "Stopped"
                                                           RaiseEvent ListenerStoppedAbNormally(r.Profile.ProfileShortName, r.Profile.HL7PortNumber, sMessage)
                                                       End Sub
                ' The runner is added before Start, so a failed start still shows "Start Error"
                ' through GetDisplayStatus.
                MyRunners.Add(r)
                If r.Listener.Start() Then
                    r.DisplayStatus = "Listening"
                    RaiseEvent ListenerStarted(oProfile.ProfileShortName, oProfile.HL7PortNumber)
                Else
                    r.DisplayStatus = "Start Error"
                    blnAllStarted = False
                    LastException.SetException("Listener [" & oProfile.ProfileShortName & "] could not start on port " & oProfile.HL7PortNumber.ToString & ": " & r.Listener.LastError, "StartAllListeners()", 440101)
                    RaiseEvent ListenerStartError(oProfile.ProfileShortName, r.Listener.LastError)
                End If
            Catch ex As Exception
                ' If the exception came before MyRunners.Add, this runner is not in the list, and
                ' GetDisplayStatus keeps answering "Offline" for the profile.
                r.DisplayStatus = "Start Error"
                blnAllStarted = False
                LastException.SetException(ex.Message, "StartAllListeners()", 440102)
                RaiseEvent ListenerStartError(oProfile.ProfileShortName, ex.Message)
            End Try
        Next
        ' Running and the return value can differ. For example, with three profiles where one
        ' fails to start, the function returns False while Running is True.
        _Running = MyRunners.Exists(Function(x) x.DisplayStatus = "Listening")
        Return blnAllStarted
    End Function

    Public Function StopAllListeners() As Boolean
        Dim blnAllStopped As Boolean = True
        LastException.Clear()
        For Each r As ProfileRunner In MyRunners
            Try
                ' Runners that never started, or that already stopped, are skipped. Stopping is
                ' set before StopListener so the ListenerStopped handler returns without reporting
                ' an abnormal stop.
                If r.DisplayStatus <> "Listening" Then Continue For
                r.Stopping = True
                r.Listener.StopListener("")
                r.DisplayStatus = "Offline"
                RaiseEvent ListenerStoppedNormally(r.Profile.ProfileShortName, r.Profile.HL7PortNumber)
            Catch ex As Exception
                blnAllStopped = False
                LastException.SetException(ex.Message, "StopAllListeners()", 440103)
            End Try
        Next
        ' Cleared even when one StopListener threw; that failure shows only in the return value
        ' and LastError.
        _Running = False
        Return blnAllStopped
    End Function

    Public Function GetMessagesCount(ByVal sShortName As String) As Integer
        ' Find returns the first runner with that short name. An unknown name gives 0 here and
        ' "Offline" from GetDisplayStatus.
        Dim r As ProfileRunner = MyRunners.Find(Function(x) x.Profile.ProfileShortName = sShortName)
        Return If(r Is Nothing, 0, r.MessagesCount)
    End Function
    Public Function GetAcksCount(ByVal sShortName As String) As Integer
        Dim r As ProfileRunner = MyRunners.Find(Function(x) x.Profile.ProfileShortName = sShortName)
        Return If(r Is Nothing, 0, r.AcksCount)
    End Function
    Public Function GetDisplayStatus(ByVal sShortName As String) As String
        Dim r As ProfileRunner = MyRunners.Find(Function(x) x.Profile.ProfileShortName = sShortName)
        Return If(r Is Nothing, "Offline", r.DisplayStatus)
    End Function

    ''' <summary>
    ''' The idle timeout asks the framework listener for a code blue when no message came in for the
    ''' profile's IDLETIMEOUT minutes: it drops the idle connections and listens again.
    ''' </summary>
    Private Function Heartbeat(ByVal r As ProfileRunner) As Boolean
        ' Raised on every heartbeat, whether or not the listener is idle.
        RaiseEvent ListenerHeartbeat(r.Profile.ProfileShortName, r.Connections)
        If Not r.Profile.UseIdleTimeOut Then Return False
        ' With IdleTimeOutMinutes = 10 and the last message at minute 0, this returns False until
        ' minute 10; from then on it asks for a code blue.
        If Now < r.LastActivity.AddMinutes(r.Profile.IdleTimeOutMinutes) Then Return False
        ' Resetting LastActivity means the next code blue needs another full idle period, even if
        ' no message comes in.
        r.LastActivity = Now
        r.CodeBlue = True
        RaiseEvent CodeBlueEvent(r.Profile.ProfileShortName, r.Profile.HL7PortNumber)
        Return True
    End Function

    ''' <summary>
    ''' Adds what arrived to the profile's buffer and answers every whole framed message in it; a
    ''' message whose EOM has not arrived yet waits for the next read.
    ''' </summary>
    Private Function ProcessData(ByVal r As ProfileRunner, ByVal strData As String) As String
        Dim strReplies As String = ""
        ' All connections of one profile share this runner's buffer, so reads are handled one at a
        ' time per profile.
        SyncLock r
            r.Buffer &= strData
            Do
                ' InStr is 1-based and returns 0 when the string is not found.
                Dim nBOM As Integer = InStr(r.Buffer, r.BOM)
                If nBOM = 0 Then
                    ' Without a BOM, none of the buffered text can start a message, so it is all
                    ' dropped.
                    r.Buffer = ""
                    Exit Do
                End If
                ' The EOM is searched for only after the BOM, so an EOM inside or before the BOM
                ' cannot end the frame.
                Dim nEOM As Integer = InStr(nBOM + r.BOM.Length, r.Buffer, r.EOM)
                If nEOM = 0 Then
                    ' Bytes before the BOM are dropped; the partial frame waits for the next read.
                    r.Buffer = Mid(r.Buffer, nBOM)
                    Exit Do
                End If
                ' Takes the frame with both markers. Example with a 1-char BOM and a 2-char EOM:
                ' nBOM = 3 and nEOM = 20 give Mid(buffer, 3, 19), which is characters 3 to 21; the
                ' buffer then continues from 22.
                Dim strMessage As String = Mid(r.Buffer, nBOM, nEOM - nBOM + r.EOM.Length)
                r.Buffer = Mid(r.Buffer, nEOM + r.EOM.Length)
                strReplies &= ProcessMessage(r, strMessage)
            Loop
        End SyncLock
        Return strReplies
    End Function

    ''' <summary>Returns the framed acknowledgement to send, or "" when none is sent.</summary>
    Private Function ProcessMessage(ByVal r As ProfileRunner, ByVal strMessage As String) As String
        Dim p As ListenerProfile = r.Profile
        Try
            ' Set before parsing, so even a message that later throws holds off the idle timeout.
            r.LastActivity = Now
            ' Counted before any processing, so messages that end in SystemError are included.
            Interlocked.Increment(r.MessagesCount)
            ' The framing, delimiter and the two profile flags are passed in so the message can
            ' build its own acknowledgement.
            Dim oMsg As ListenerHL7Message = ListenerHL7Message.FromReceivedMessage(MyController, strMessage, r.BOM, r.EOM, r.SegmentDelimiter, p.UseMsgEventInNak, p.UseMSH10InACK)
            Dim blnSend As Boolean
            If oMsg.IsKeepAliveMessage Then
                ' The keep-alive is answered at once with the test reply, without an import.
                oMsg.SetAcknowledgementType(If(p.UseCACEAcks, "CA", "AA"), "Hello World Back!")
                blnSend = True
            Else
                Dim blnValid As Boolean = True
                If p.MSHValidation Then
                    ' A new evaluator is built from the profile's XML for each message.
                    Dim oEvaluator As New MSHSegmentEvaluator(p.MSHValidationXML) With {.UseCACEAcks = p.UseCACEAcks}
                    blnValid = oEvaluator.EvaluateMSH(oMsg)
                End If
                ' A message that fails EvaluateMSH is not imported. Its acknowledgement type is
                ' whatever the message holds after the evaluation.
                If blnValid Then ImportMessage(r, oMsg)
                Select Case p.AckType
                    Case ListenerEXMain.WaitForAckTypeEnum.enAlways
                        blnSend = True
                    Case ListenerEXMain.WaitForAckTypeEnum.enNever
                        blnSend = False
                    Case Else
                        ' Automatic: an acknowledgement goes back only when its MSA-1 holds a code.
                        blnSend = oMsg.AcknowledgementType.Length > 0
                End Select
            End If
            ' Raised for every message, before the acknowledgement and whether or not one is sent.
            RaiseEvent HL7MessageReceived(p.ProfileShortName, oMsg.HL7MessageReceived.MSH_MessageControlID, oMsg.AcknowledgementType)
            WriteTrafficLog(r, oMsg, blnSend)
            ' GovernorWait is in milliseconds and runs inside the runner's lock, so it also delays
            ' this profile's later messages and this read's reply.
            If p.GovernorWait > 0 Then Thread.Sleep(p.GovernorWait)
            ' A message with no built acknowledgement gets no reply, even under enAlways.
            If Not blnSend OrElse IsNothing(oMsg.HL7Acknowledgement) Then Return ""
            Interlocked.Increment(r.AcksCount)
            RaiseEvent AcknowledgementSent(p.ProfileShortName, oMsg.HL7Acknowledgement)
            ' The reply is framed with the same BOM and EOM that the profile receives with.
            Return r.BOM & oMsg.HL7Acknowledgement.Value & r.EOM
        Catch ex As Exception
            ' A failed message sends no reply. Later frames in the same read are still processed,
            ' because ProcessData's loop continues.
            RaiseEvent SystemError(p.ProfileShortName, ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Imports through the profile's API key. A key that is not runnable is a rejection (AR, or CR
    ''' with USECACE); a failed import is an error (AE, or CE); each carries the reason in MSA-3.
    ''' </summary>
    Private Sub ImportMessage(ByVal r As ProfileRunner, ByVal oMsg As ListenerHL7Message)
        Dim p As ListenerProfile = r.Profile
        ' Database is Nothing when the key could not be read in StartAllListeners.
        If IsNothing(r.Database) OrElse Not r.Database.IsRunnable Then
            Dim strReason As String = If(IsNothing(r.Database), "The API key could not be read.", r.Database.LastException.ExceptionMessage)
            oMsg.SetAcknowledgementType(If(p.UseCACEAcks, "CR", "AR"), strReason)
            Exit Sub
        End If
        ' Success is set first; the block below replaces it only if the import fails.
        oMsg.SetAcknowledgementType(If(p.UseCACEAcks, "CA", "AA"))
        ' Imports on one connection run one at a time.
        SyncLock r.Database
            ' An empty string from ImportHL7Message means the import failed, and its LastException
            ' holds the reason.
            If r.Database.ImportHL7Message(oMsg, p.IncludeMessageIDInACKS, p.RunStoredProcedure, p.StoredProcedureName).Length = 0 Then
                oMsg.SetAcknowledgementType(If(p.UseCACEAcks, "CE", "AE"), r.Database.LastException.ExceptionMessage)
            End If
        End SyncLock
    End Sub

    Private Sub WriteTrafficLog(ByVal r As ProfileRunner, ByVal oMsg As ListenerHL7Message, ByVal blnAckSent As Boolean)
        If Not r.Profile.KeepTrafficLog Then Exit Sub
        Try
            ' One tab-separated line per message: time, MSH-10, type^event, the ack code or "NO
            ' ACK", and the acknowledgement's error text.
            Dim strLine As String = Now.ToString(ModDatabase.DTFormatUniversal) & vbTab & oMsg.HL7MessageReceived.MSH_MessageControlID & vbTab &
                oMsg.HL7MessageReceived.MSH_MessageType & "^" & oMsg.HL7MessageReceived.MSH_MessageEvent & vbTab &
                If(blnAckSent, oMsg.AcknowledgementType, "NO ACK") & vbTab & oMsg.AcknowledgementErrorMessage & Environment.NewLine
            ' Locks the whole class rather than the runner, so profiles that name the same log
            ' file do not append at once.
            SyncLock Me
                IO.File.AppendAllText(r.Profile.Stats_LogFileName, strLine)
            End SyncLock
        Catch ex As Exception
            ' A log failure is only reported; the acknowledgement is still returned.
            RaiseEvent FileAccessError(r.Profile.ProfileShortName, ex.Message)
        End Try
    End Sub

End Class
