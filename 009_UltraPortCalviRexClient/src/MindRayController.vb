Imports System.Net.Sockets

Namespace Global.UPMindRayHL7462

    ''' <summary>
    ''' Talks to the MindRay monitor over TCP: sends the chosen query and reads the MLLP-framed HL7
    ''' messages it answers with. StartInterface blocks until the connection ends or StopInterface.
    ''' </summary>
    Public Class MindRayController
        ''' <summary>
        ''' MLLP framing: vertical tab starts a message, and file separator plus carriage return
        ''' ends it.
        ''' </summary>
        Private Const BOM As String = ChrW(11)
        Private Const EOM As String = ChrW(28) & ChrW(13)
        ''' <summary>
        ''' Code page 28591 (ISO-8859-1) maps each byte 0-255 to one character, so bytes and framing
        ''' characters round-trip unchanged.
        ''' </summary>
        Private ReadOnly MyEncoding As Text.Encoding = Text.Encoding.GetEncoding(28591)
        Private MyActivationHandle As String
        Private MyIPAddress As String
        Private MyPortNumber As Integer
        Private MyClient As TcpClient = Nothing
        ''' <summary>
        ''' Set by StopInterface, usually from another thread while StartInterface is blocked in
        ''' Read.
        ''' </summary>
        Private StopRequested As Boolean = False
        Private MyUtilities As New UltraPortCalviRex472.UltraPortHL7Controller.HL7Utilities

        Public Event DataFromMindray(ByVal sData As String)
        Public Event MessageFromMindray(ByVal sMessage As String)
        Public Event MindRayConnectionError(ByVal nErrorNumber As Integer, ByVal sErrorMessage As String)

        Public Property CreateRawOutputFile As Boolean = False
        ''' <summary>1 to 8; see QueryString.</summary>
        Public Property WhichQueryString As Integer = 8
        ''' <summary>
        ''' Written through its backing field _IsRunning by StartInterface.
        ''' </summary>
        Public ReadOnly Property IsRunning As Boolean = False

        Public Sub New(ByVal activationHandle As String, ByVal ipAddress As String, ByVal portNumber As Integer)
            MyActivationHandle = activationHandle
            MyIPAddress = ipAddress
            MyPortNumber = portNumber
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                ' Works on a local copy, because DisconnectMindRay can set MyClient to Nothing at
                ' any time.
                Dim c = MyClient
                Return c IsNot Nothing AndAlso c.Client IsNot Nothing AndAlso c.Connected
            End Get
        End Property

        ''' <summary>
        ''' Plain HL7 queries. QRD-9 names the messages asked for by their MSH-10 (103 patient, 503
        ''' and 204 measurements). QRD-3 "I" asks for one answer; query 8 ("D") asks for all of them
        ''' again and again.
        ''' </summary>
        Public Function QueryString(ByVal nWhich As Integer) As String
            ' Indexed by nWhich - 1. Queries 7 and 8 ask for the same messages and differ only in
            ' QRD-3.
            Dim aSubjects() As String = {"103", "503", "204", "103~503", "103~204", "503~204", "103~503~204", "103~503~204"}
            ' Any number outside 1 to 8 falls back to query 8.
            If nWhich < 1 OrElse nWhich > 8 Then nWhich = 8
            Dim sDate As String = Now.ToString("yyyyMMddHHmmss")
            ' Example: nWhich = 2 gives MSH-10 "Q2" and the QRD fields "I" (one answer) in QRD-3,
            ' "Q2" in QRD-4 and "503" in QRD-9.
            Return "MSH|^~\&|UltraPort||MindRay||" & sDate & "||QRY^R02|Q" & nWhich.ToString & "|P|2.3.1" & vbCr &
                   "QRD|" & sDate & "|R|" & If(nWhich = 8, "D", "I") & "|Q" & nWhich.ToString & "|||1^RD|ALL|" & aSubjects(nWhich - 1) & "|" & vbCr
        End Function

        Public Sub StartInterface()
            Dim pending As New Text.StringBuilder
            StopRequested = False
            _IsRunning = True
            Try
                MyClient = New TcpClient()
                MyClient.Connect(MyIPAddress, MyPortNumber)
                Dim ns As NetworkStream = MyClient.GetStream()
                ' The query is sent once per connection; everything after it is reading.
                Dim sQuery As String = BOM & QueryString(WhichQueryString) & EOM
                Dim aQuery() As Byte = MyEncoding.GetBytes(sQuery)
                ns.Write(aQuery, 0, aQuery.Length)
                WriteRawOutput(sQuery)
                Dim buf(8191) As Byte
                Do While Not StopRequested
                    ' Blocks until data arrives. A return of 0 means the monitor closed its end.
                    Dim n As Integer = ns.Read(buf, 0, buf.Length)
                    If n = 0 Then
                        If Not StopRequested Then RaiseEvent MindRayConnectionError(10054, "The monitor closed the connection.")
                        Exit Do
                    End If
                    Dim sData As String = MyEncoding.GetString(buf, 0, n)
                    WriteRawOutput(sData)
                    RaiseEvent DataFromMindray(sData)
                    ' pending keeps an unfinished frame across reads until its EOM arrives.
                    pending.Append(sData)
                    Do
                        Dim s As String = pending.ToString
                        Dim nEnd As Integer = s.IndexOf(EOM)
                        If nEnd < 0 Then Exit Do
                        ' Starts from the last BOM before the EOM, so text before it is discarded.
                        ' Example: "xx", BOM, "ABC", EOM gives nStart = 2 and the message "ABC".
                        Dim nStart As Integer = s.LastIndexOf(BOM, nEnd)
                        ' Removes everything through the EOM, including text before the BOM.
                        pending.Remove(0, nEnd + EOM.Length)
                        Dim sMsg As String = s.Substring(nStart + 1, nEnd - nStart - 1)
                        ' Empty or blank frames raise no message event.
                        If sMsg.Trim.Length > 0 Then RaiseEvent MessageFromMindray(sMsg)
                    Loop
                Loop
            Catch ex As SocketException
                ' When StopInterface has closed the client, the exception from the pending Read is
                ' not reported.
                If Not StopRequested Then RaiseEvent MindRayConnectionError(ex.ErrorCode, ex.Message)
            Catch ex As Exception
                If Not StopRequested Then RaiseEvent MindRayConnectionError(-1, ex.Message)
            Finally
                ' Runs on every exit, so the socket is closed and IsRunning is False once
                ' StartInterface returns.
                DisconnectMindRay()
                _IsRunning = False
            End Try
        End Sub

        Public Sub StopInterface()
            StopRequested = True
            DisconnectMindRay()
        End Sub

        Public Sub DisconnectMindRay()
            Try
                Dim c = MyClient
                ' MyClient is set to Nothing before Close, so a second call, from StopInterface
                ' and then from Finally, finds nothing to close.
                MyClient = Nothing
                If c IsNot Nothing Then c.Close()
            Catch ex As Exception
            End Try
        End Sub

        Private Sub WriteRawOutput(ByVal sData As String)
            If Not CreateRawOutputFile Then Exit Sub
            Try
                ' Written with the same encoding it was read with, so the file holds the bytes as
                ' received. Write errors are ignored so the read loop keeps running.
                IO.File.AppendAllText(MyUtilities.InstallationFolder & "Rawoutput.txt", sData, MyEncoding)
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace
