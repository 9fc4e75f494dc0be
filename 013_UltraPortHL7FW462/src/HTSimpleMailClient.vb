' Sends SMTP email through System.Net.Mail, using connection settings kept in one shared
' HTMailParameters object (MailParms) that the public properties read and write directly. Each
' send first clears the error state and validates the server settings. It then checks the
' recipients (one to five, non-blank, well-formed according to the controller's Utilities) and the
' subject. Only then does it build an SmtpClient and a MailMessage inside Using blocks and send
' them synchronously. The single-address overloads wrap the address in a list and delegate to the
' list overloads, and UseGmailServer fills MailParms with fixed Gmail settings. The send and
' validate methods catch their exceptions, record them in LastException and return False, so
' callers should read LastError after a False result.
Option Explicit On
Imports System.Net.Mail
Imports System.Threading
Public Class HTSimpleMailClient
    '
    Private MyHL7Controller As UltraPortHL7Controller
    ''' <summary>
    ''' The shown code creates this object once and never reassigns it; ClearErrors resets it in
    ''' place, so a reference taken from LastException reflects every later call.
    ''' </summary>
    Private _LastException As New HL7Exception
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    Public ReadOnly Property LastException As HL7Exception
        Get
            Return _LastException
        End Get
    End Property

    Public Sub ClearErrors()
        ' Every send and validate method calls this first, so the error state describes only the
        ' most recent call. Nested calls such as ValidateServerSettings also clear it before they
        ' do their own work.
        LastException.Clear()
    End Sub

    Private Sub SetException(strErrorMessage As String, Optional strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            ' An exception raised while recording an error is swallowed, so error reporting inside
            ' a Catch block cannot itself escape from a public method.
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
        End Try
    End Sub
    '

    Friend MailParms As New HTMailParameters
    Friend Sub New(oParentController As UltraPortHL7Controller)

        ' The controller is kept only for its Utilities email-format check in the send methods.
        MyHL7Controller = oParentController

    End Sub
    ''' <summary>
    ''' This overwrites the from address, display name, password, host, port 587 and SSL flag, but
    ''' leaves HostUserName and EmailBodyIsHTML as they were. It returns the ValidateServerSettings
    ''' result, whose error, if any, stays in LastException.
    ''' </summary>
    Public Function UseGmailServer(YourGmailAddress As String, YourGmailPassword As String, Optional GmailDisplayName As String = "") As Boolean
        '
        Try
            ClearErrors()
            With MailParms
                .FromEmailAddress = YourGmailAddress
                .FromEmailDisplayName = GmailDisplayName
                .HostPassword = YourGmailPassword
                .SMTPHostNameString = "smtp.gmail.com"
                .SMTPHostPortNumber = 587
                .EnableSSL = True
            End With
            '
            Return ValidateServerSettings()
            '
        Catch ex As Exception
            SetException(ex.Message, "UseGmailServer()", 400134)
            Return False
        End Try
    End Function
    Public Function SendEmailMessage(ToEmailAddressList As List(Of String),
                               strSubjectLine As String,
                               strMessageBody As String) As Boolean
        ' The checks run in a fixed order: server settings, recipient count, each address, then
        ' subject, and the first failure returns False with its own number. A Nothing list throws
        ' at Count and is reported through the Catch as 800431.
        Try
            '
            ClearErrors()
            '

            'Check our client settings
            If ValidateServerSettings() = False Then Return False
            '
            If ToEmailAddressList.Count = 0 Then
                SetException("A valid 'Send To' email address is required!", "SendEmailMessage()", 800313)
                Return False
            End If
            ' For example, a list of six addresses is rejected here before any single address is
            ' examined.
            If ToEmailAddressList.Count > 5 Then
                SetException("A maximum of 5 'Send To' email addresses are supported!", "SendEmailMessage()", 800319)
                Return False
            End If
            For i As Integer = 0 To ToEmailAddressList.Count - 1
                ' A whitespace-only entry fails here. A Nothing entry throws at Trim and ends in
                ' the Catch with number 800431 instead of 800313.
                If Len(ToEmailAddressList(i).Trim) = 0 Then
                    SetException("All emails in list must be a valid 'Send To' email address!", "SendEmailMessage()", 800313)
                    Return False
                End If
                '
                If MyHL7Controller.Utilities.StringIsValidEmailFormat(ToEmailAddressList(i)) = False Then
                    SetException("All emails in list must be a valid 'Send To' email address!", "SendEmailMessage()", 800313)
                    Return False
                End If
            Next

            ' Only the subject must be non-blank; an empty body is accepted.
            If Len(strSubjectLine.Trim()) = 0 Then
                SetException("A subject line is required!", "SendEmailMessage()", 800318)
                Return False
            End If

            'Instantiate the client.
            Using smtpClient As New SmtpClient

            ' We also need to pass in our username and password.

            smtpClient.Credentials = New System.Net.NetworkCredential(SMTPServerUserID, SMTPServerPassword)
            ' Port, host, credentials and SSL are read through the properties, which forward to
            ' MailParms, so changes made by UseGmailServer or the setters take effect on the next
            ' send.
            smtpClient.Port = SMTPServerPortNumber
            smtpClient.Host = SMTPServerName
            smtpClient.EnableSsl = RequireSSL

            'Next we tell this email where to go and what to say.
            Using msg As New MailMessage()
            ' UTF-8 encoding is used for the display name, so non-ASCII names are carried in the
            ' From header.
            msg.From = New MailAddress(FromEmailAddress,
                    FromEmailDisplayName, System.Text.Encoding.UTF8)
            For i As Integer = 0 To ToEmailAddressList.Count - 1
                msg.To.Add(ToEmailAddressList(i))
            Next
            '
            msg.Subject = strSubjectLine
            msg.Body = strMessageBody
            msg.IsBodyHtml = EmailBodyIsHTML
            'Change to "Never" to stop these emails from coming to you.
            msg.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure
            ' Replies go to the bare sender address, without the display name.
            msg.ReplyToList.Add(New System.Net.Mail.MailAddress(FromEmailAddress))
            ' Send blocks until the server accepts or rejects the message. If it throws, both
            ' Using blocks dispose the message and client before the Catch records 800431.
            smtpClient.Send(msg)
            End Using
            End Using

            'The following is a hack that will wait for the email to be sent.
            Dim oStart As Date = Date.Now.AddSeconds(1)
            Dim cnt As Integer = 0
            ' This spins until one second after Send returned, so every successful call blocks its
            ' thread for about one extra second.
            Do While Date.Now < oStart
                If cnt > 10000 Then
                    cnt = 0
                    Thread.Sleep(0)
                End If
            Loop
            '
            Return True
            '
        Catch ex As Exception
            SetException(ex.Message, "SendEmailMessage()", 800431)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This is the same as the list overload above, plus an attachment. The file-existence check
    ''' runs before address validation, so a missing file is reported even when the addresses are
    ''' also bad.
    ''' </summary>
    Public Function SendEmailMessage(ToEmailAddressList As List(Of String),
                              strSubjectLine As String,
                              strMessageBody As String,
                              AttachmentFileName As String) As Boolean
        Try
            '
            ClearErrors()
            '

            'Check our client settings
            If ValidateServerSettings() = False Then Return False
            '
            If ToEmailAddressList.Count = 0 Then
                SetException("A valid 'Send To' email address is required!", "SendEmailMessage()", 800313)
                Return False
            End If
            If ToEmailAddressList.Count > 5 Then
                SetException("A maximum of 5 'Send To' email addresses are supported!", "SendEmailMessage()", 800319)
                Return False
            End If
            'Does the attachment exist?
            If IO.File.Exists(AttachmentFileName) = False Then
                ' File.Exists returns False for a Nothing or empty path, so those also end here
                ' rather than in the Catch.
                SetException("Attachment file not found!", "SendEmailMessage()", 800388)
                Return False
            End If
            For i As Integer = 0 To ToEmailAddressList.Count - 1
                If Len(ToEmailAddressList(i).Trim) = 0 Then
                    SetException("All emails in list must be a valid 'Send To' email address!", "SendEmailMessage()", 800313)
                    Return False
                End If
                '
                If MyHL7Controller.Utilities.StringIsValidEmailFormat(ToEmailAddressList(i)) = False Then
                    SetException("All emails in list must be a valid 'Send To' email address!", "SendEmailMessage()", 800313)
                    Return False
                End If
            Next

            If Len(strSubjectLine.Trim()) = 0 Then
                SetException("A subject line is required!", "SendEmailMessage()", 800318)
                Return False
            End If

            'Instantiate the client.
            Using smtpClient As New SmtpClient

            ' We also need to pass in our username and password.

            smtpClient.Credentials = New System.Net.NetworkCredential(SMTPServerUserID, SMTPServerPassword)
            smtpClient.Port = SMTPServerPortNumber
            smtpClient.Host = SMTPServerName
            smtpClient.EnableSsl = RequireSSL

            'Next we tell this email where to go and what to say.
            Using msg As New MailMessage()
            msg.From = New MailAddress(FromEmailAddress,
                    FromEmailDisplayName, System.Text.Encoding.UTF8)
            '
            For i As Integer = 0 To ToEmailAddressList.Count - 1
                msg.To.Add(ToEmailAddressList(i))
            Next

            '
            msg.Subject = strSubjectLine
            msg.Body = strMessageBody
            msg.IsBodyHtml = EmailBodyIsHTML
            'Change to "Never" to stop these emails from coming to you.
            msg.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure
            msg.ReplyToList.Add(New System.Net.Mail.MailAddress(FromEmailAddress))
            'Add the attachment
            Dim att As New System.Net.Mail.Attachment(AttachmentFileName)
            ' Disposing the MailMessage at End Using also disposes its attachments, which releases
            ' the file opened by the Attachment.
            msg.Attachments.Add(att)
            smtpClient.Send(msg)
            End Using
            End Using

            'The following is a hack that will wait for the email to be sent.
            Dim oStart As Date = Date.Now.AddSeconds(1)
            Dim cnt As Integer = 0
            Do While Date.Now < oStart
                If cnt > 10000 Then
                    cnt = 0
                    Thread.Sleep(0)
                End If
            Loop
            '
            Return True
            '
        Catch ex As Exception
            SetException(ex.Message, "SendEmailMessage()", 800431)
            Return False
        End Try
    End Function
    '
    Public Function SendEmailMessage(strToEmailAddress As String,
                              strSubjectLine As String,
                              strMessageBody As String) As Boolean
        Try
            '
            ClearErrors()
            '
            Dim ToEmailAddressList As New List(Of String)
            ToEmailAddressList.Add(strToEmailAddress)
            ' The inner call clears the errors again and leaves its own error state, so its False
            ' result and message pass straight through to the caller.
            Return SendEmailMessage(ToEmailAddressList,
                               strSubjectLine,
                               strMessageBody)
            '
        Catch ex As Exception
            SetException(ex.Message, "SendEmailMessage()", 800431)
            Return False
        End Try
    End Function
    Public Function SendEmailMessage(strToEmailAddress As String,
                              strSubjectLine As String,
                              strMessageBody As String,
                              AttachmentFileName As String) As Boolean
        Try
            ClearErrors()
            Dim ToEmailAddressList As New List(Of String)
            ToEmailAddressList.Add(strToEmailAddress)
            ' This delegates exactly like the overload above, including the attachment-existence
            ' check in the list overload.
            Return SendEmailMessage(ToEmailAddressList,
                              strSubjectLine,
                              strMessageBody,
                              AttachmentFileName)
        Catch ex As Exception
            SetException(ex.Message, "SendEmailMessage()", 800431)
            Return False
        End Try
    End Function
    '
    Public Function ValidateServerSettings() As Boolean
        Try
            '
            ClearErrors()
            '
            If MailParms.ValidateSettings() = True Then Return True
            '
            SetException(MailParms.LastException.ExceptionMessage,
                        "ValidateServerSettings()", MailParms.LastException.ExceptionNumber)
            Return False
            '
        Catch ex As Exception
            ' This number is used only when MailParms.ValidateSettings itself throws, not when it
            ' merely reports invalid settings.
            SetException(ex.Message, "ValidateServerSettings()", 1004439)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The setters store values without checking them; bad values surface only when
    ''' ValidateServerSettings runs at the next send.
    ''' </summary>
    Public Property SMTPServerPortNumber As Integer
        Get
            Return MailParms.SMTPHostPortNumber
        End Get
        Set(value As Integer)
            MailParms.SMTPHostPortNumber = value
        End Set
    End Property
    Public Property SMTPServerPassword As String
        Get
            Return MailParms.HostPassword
        End Get
        Set(value As String)
            MailParms.HostPassword = value
        End Set
    End Property
    '
    Public Property EmailBodyIsHTML As Boolean = False

    Public Property SMTPServerUserID As String
        Get
            ' Reading goes through MailParms.GetHostUserName while writing sets HostUserName, so
            ' the read path is not a plain field read.
            Return MailParms.GetHostUserName()
        End Get
        Set(value As String)
            MailParms.HostUserName = value
        End Set
    End Property

    Public Property FromEmailAddress As String
        Get
            Return MailParms.FromEmailAddress
        End Get
        Set(value As String)
            MailParms.FromEmailAddress = value
        End Set
    End Property

    Public Property FromEmailDisplayName As String
        Get
            ' As with the user ID, the getter reads MailParms.GetDisplayName rather than the field
            ' the setter writes.
            Return MailParms.GetDisplayName()
        End Get
        Set(value As String)
            MailParms.FromEmailDisplayName = value
        End Set
    End Property

    Public Property RequireSSL As Boolean
        Get
            Return MailParms.EnableSSL
        End Get
        Set(value As Boolean)
            MailParms.EnableSSL = value
        End Set
    End Property

    Public Property SMTPServerName As String
        Get
            Return MailParms.SMTPHostNameString
        End Get
        Set(value As String)
            MailParms.SMTPHostNameString = value
        End Set
    End Property
End Class
