''' <summary>
''' Holds SMTP sending settings and checks them before use. Instead of throwing, it records each
''' failing check in a shared HL7Exception. Callers set the properties and call ValidateSettings; on
''' False they read LastError or LastException, and ClearErrors resets that state between attempts.
''' GetHostUserName and GetDisplayName fall back to the sender address when their own fields are
''' empty.
''' </summary>
Class HTMailParameters
    Private _LastException As HL7Exception = New HL7Exception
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
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any failure while recording the error is swallowed, so reporting an error does not raise a
    ''' second exception from inside a caller's Catch block.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
        End Try
    End Sub
    Public Property SMTPHostNameString As String = ""
    Public Property SMTPHostPortNumber As Integer = 0
    Public Property FromEmailAddress As String = ""
    Public Property FromEmailDisplayName As String = ""
    Public Property HostUserName As String = ""
    Public Property HostPassword As String = ""
    Public Property EnableSSL As Boolean = True
    Function GetHostUserName() As String
        ' Len returns 0 for Nothing as well as for an empty string, so an unset user name also
        ' falls back to the sender address.
        If Len(HostUserName) = 0 Then
            Return FromEmailAddress
        Else
            Return HostUserName
        End If
    End Function
    Function GetDisplayName() As String
        If Len(FromEmailDisplayName) = 0 Then
            Return FromEmailAddress
        Else
            Return FromEmailDisplayName
        End If
    End Function
    ''' <summary>
    ''' Checks stop at the first failure, so only that message is kept. For example, an empty host
    ''' with port 0 reports just 801222.
    ''' </summary>
    Public Function ValidateSettings() As Boolean
        Try
            Dim hl7u As UltraPortHL7Controller.HL7Utilities = New UltraPortHL7Controller.HL7Utilities
            If Len(SMTPHostNameString) = 0 Then
                SetException("SMTP Host Server Name Is Required", "ValidateSettings()", 801222)
                Return False
            End If
            ' The port defaults to 0, so a port that was never set fails here.
            If SMTPHostPortNumber <= 0 Then
                SetException("SMTP Host Port Number cannot be <= 0", "ValidateSettings()", 801223)
                Return False
            End If
            If Len(FromEmailAddress) = 0 Then
                SetException("The FROM email address is required", "ValidateSettings()", 801223)
                Return False
            End If
            If Not hl7u.StringIsValidEmailFormat(FromEmailAddress) Then
                SetException("The FROM email address is not valid", "ValidateSettings()", 801263)
                Return False
            End If
            ' The user name may be empty because GetHostUserName falls back to the sender address,
            ' but the password must be set.
            If Len(HostPassword) = 0 Then
                SetException("An authentication password is required. Anonymous emails are not supported", "ValidateSettings()", 801223)
                Return False
            End If
            Return True
        Catch ex As Exception
            SetException(ex.Message, "ValidateServerSettings()", 108893)
            Return False
        End Try
    End Function
End Class
