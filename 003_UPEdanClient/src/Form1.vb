' Runs as a hidden, one-shot client: on load it parks the form off-screen and starts Timer1, whose
' first tick does all the work. That tick checks the Data folder, validates the profile, connects
' a SimpleSender to the profile's address and port, then waits up to 1.5 seconds for
' MySender_DataArrived to turn the reply into XML and HL7 files and set blnDataBack. The tick and
' the event handler share blnDataBack and LastException. ErrorOut writes failures to the client
' error log, the log is deleted after a successful exchange, and every path ends by closing the
' form.
Imports System.IO
Imports System.Threading
Imports UltraPortCalviRex472
Imports UltraPortCalviRex472.UltraPortHL7Controller

Public Class Form1
    Private WithEvents MySender As SimpleSender = Nothing
    Private MyProfile As New EdanProfile
    Private MyUtilities As New HL7Utilities
    Private MyController As UltraPortHL7Controller
    ''' <summary>
    ''' Set only by MySender_DataArrived, after both output files are written; the tick polls it to
    ''' tell a reply from a timeout.
    ''' </summary>
    Private blnDataBack As Boolean
    ''' <summary>
    ''' Holds failures raised inside MySender_DataArrived, which cannot return a value, so the tick
    ''' can log them after the wait.
    ''' </summary>
    Private LastException As New HL7Exception

    Private Function VerifyFolders() As Boolean
        Try
            Dim strX As String
            strX = MyUtilities.InstallationFolder & "Data\"
            If Directory.Exists(strX) = False Then
                Directory.CreateDirectory(strX)
                ' Waits before re-checking so a folder that was just created is seen; if it still
                ' does not exist, the user is told and the run stops.
                MyUtilities.BlockAndWaitFor(10)
                If Directory.Exists(strX) = False Then
                    Dim sMsg As String = "Error creating the 'Data' subfolder in the installation folder. This is a required folder and the current user must have rights to create, alter and delete it."
                    ErrorBox(sMsg, "EdanClient - VerifyFolders()")
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ErrorBox(ex.Message, "EdanClient - VerifyFolders()")
            Return False
        End Try
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Top = 0
        ' Places the form two widths left of the screen edge, e.g. Width 300 gives Left -600, so
        ' it stays out of sight until Activated hides it.
        Me.Left = Me.Width * 2 * -1
        Timer1.Enabled = True
        Timer1.Start()
    End Sub

    Private Sub ErrorOut(ByVal sErrorMessage As String)
        Try
            Dim sFileName As String = MyProfile.ClientErrorLogFileName
            Dim sBody As String = "An error occurred in UltraPortEdanClient.exe at " & Now.ToLongDateString & " " & Now.ToLongTimeString & "...." & Environment.NewLine & Environment.NewLine & sErrorMessage
            ' WriteAllText replaces any earlier log, so the file holds only the latest error;
            ' write failures are swallowed so that logging never raises.
            File.WriteAllText(sFileName, sBody)
        Catch ex As Exception
        End Try
    End Sub

    Sub ErrorBox(ByVal sMsg As String, Optional ByVal sTitle As String = "Error")
        Dim bType As MessageBoxButtons = MessageBoxButtons.OK
        Dim iType As MessageBoxIcon = MessageBoxIcon.Error
        MessageBox.Show(sMsg, sTitle, bType, iType)
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            ' Disabled first so the work runs once and a slow tick cannot be re-entered.
            Timer1.Enabled = False
            If VerifyFolders() = False Then
                Me.Close()
                Exit Sub
            End If
            MyController = New UltraPortCalviRex472.UltraPortHL7Controller(ACTIVATIONHANDLE)
            If MyProfile.Validate = False Then
                ErrorOut(MyProfile.LastException.ExtendedErrorMessage)
                Me.Close()
                Exit Sub
            End If
            MySender = MyController.NewSimpleSender(MyProfile.IPAddress, MyProfile.PortNumber)
            MySender.PacketSize = 4096
            ' Reset before connecting so that only this session's reply and errors are judged.
            blnDataBack = False
            LastException.Clear()
            With MySender
                If .Connect(True) = False Then
                    ErrorOut(.LastException.ExtendedErrorMessage)
                    Me.Close()
                    Exit Sub
                End If
                ' The loop pumps messages with DoEvents while polling blnDataBack and gives up at
                ' the 1.5-second ceiling; a parse error in the handler also leaves the flag False,
                ' which is why LastException is checked before the no-reply case.
                Dim dtCeiling As Date = Now.AddSeconds(1.5)
                Do While blnDataBack = False
                    Application.DoEvents()
                    If Now >= dtCeiling Then
                        Exit Do
                    End If
                Loop
                If LastException.IsException = True Then
                    ErrorOut(LastException.ExtendedErrorMessage)
                    .Disconnect()
                    Me.Close()
                    Exit Sub
                End If
                If blnDataBack = False Then
                    ErrorOut("Connected to Monitor IP and Port but received no reply.")
                    .Disconnect()
                    Me.Close()
                    Exit Sub
                End If
                .Disconnect()
                ' A successful run removes the previous error log, so a log that is present after
                ' a run signals a failure.
                If IO.File.Exists(MyProfile.ClientErrorLogFileName) = True Then
                    KillFile(MyProfile.ClientErrorLogFileName)
                End If
                Me.Close()
            End With
        Catch ex As Exception
            Timer1.Enabled = False
            ErrorOut(ex.Message)
            Me.Close()
        End Try
    End Sub

    Private Sub KillFile(ByVal sFileName As String)
        Try
            File.Delete(sFileName)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MySender_DataArrived(RouterID As String, strSocketData As String, nConnectedToPort As Integer, strConnectedToIPAddress As String) Handles MySender.DataArrived
        Try
            Dim sDate As String = MyUtilities.HL7DateTimeStamp
            Dim strHL7FileName As String = MyProfile.HL7FileName
            Dim strXMLFileName As String = MyProfile.XMLDataFilename
            '
            Dim oMSG As New XMLHL7Message(strSocketData, MyController)
            If oMSG.IsError = True Then
                LastException.SetException(oMSG.LastException.ExceptionMessage, oMSG.LastException.ExceptionMethod, oMSG.LastException.ExceptionNumber)
                Exit Sub
            End If
            If oMSG.BuildHL7() = False Then
                LastException.SetException(oMSG.LastException.ExceptionMessage, oMSG.LastException.ExceptionMethod, oMSG.LastException.ExceptionNumber)
                Exit Sub
            End If
            ' blnDataBack is raised only after both writes, so a failure in either write lands in
            ' the Catch and is reported as an error rather than as a reply.
            MyUtilities.WriteStringToFile(strXMLFileName, oMSG.XMLValue)
            MyUtilities.WriteStringToFile(strHL7FileName, oMSG.HL7String)
            blnDataBack = True
        Catch ex As Exception
            LastException.SetException(ex.Message, "DataArrival()", 400043)
        End Try
    End Sub

    Private Sub Form1_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            Me.Hide()
        Catch ex As Exception
        End Try
    End Sub

End Class
