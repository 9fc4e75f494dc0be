' Posts an XML string to a URL over HTTP on a background thread while the calling thread polls,
' raises a cancellable progress event and enforces a timeout. The worker encodes the request and
' uploads it with WebClient. It then checks the reply for emptiness, XML validity and a root
' EXCEPTION element, writing results into shared public properties. Errors from both threads go
' into one HL7Exception, which LastExceptionXML renders as an EXCEPTION document, so local
' failures and server-reported exceptions reach callers in ResponseXML in the same form.
Imports System.Net
Imports System.Xml
Imports System.Threading

Public Class UPWebPoster

#Region "Private Member Variables"

    '-------------------------------------------------------------------------
    Private _LastException As HL7Exception = New HL7Exception()
    Private _ParentController As UltraPortHL7Controller = Nothing
    ''' <summary>
    ''' Assigned only when the parent's license is valid; otherwise it stays Nothing, and every call
    ''' made through it throws into the surrounding catch blocks, so LastExceptionXML returns an
    ''' empty string.
    ''' </summary>
    Private MyUtilites As UltraPortHL7Controller.HL7Utilities = Nothing

#End Region


#Region "Public Functions"

    '-------------------------------------------------------------------------
    Public Function LastExceptionXML() As String

        Try
            ' Builds the error document from a fixed empty EXCEPTION root; any failure, including
            ' a missing utilities object, yields an empty string instead of an exception.
            Dim oXMLDoc As HTXML = MyUtilites.NewHTXMLDocument()
            Dim strErrorXML As String = "<EXCEPTION></EXCEPTION>"
            Dim tException As HL7Exception = Me.LastException


            Call oXMLDoc.OpenFromString(strErrorXML)
            Dim oRootElement As XmlElement = oXMLDoc.GetRootElement()
            ' For example, an error recorded as ("No data returned from Web Service",
            ' "PostDataToService()", 881232) becomes an EXCEPTION element with METHOD,
            ' ERRORCODE="881232", that ERRORMESSAGE and an empty ADDITIONAL.
            Call oXMLDoc.SetAttribute(oRootElement, "METHOD", tException.ExceptionMethod)
            Call oXMLDoc.SetAttribute(oRootElement, "ERRORCODE", tException.ExceptionNumber.ToString())
            Call oXMLDoc.SetAttribute(oRootElement, "ERRORMESSAGE", tException.ExceptionMessage)
            Call oXMLDoc.SetAttribute(oRootElement, "ADDITIONAL", "")
            Return oXMLDoc.XML
        Catch ex As Exception
            Return ""
        End Try

    End Function

    '-------------------------------------------------------------------------
    Public Property LastException() As HL7Exception

        Get
            Return _LastException
        End Get

        Set(value As HL7Exception)
            _LastException = value
        End Set
    End Property

    '-------------------------------------------------------------------------
    Public Sub ClearErrors()
        ' Clears the existing exception object in place, so an instance assigned through the
        ' LastException setter keeps being used.
        Call LastException.Clear()
    End Sub

    '-------------------------------------------------------------------------
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            ' Failures while recording an error are swallowed so that the calling error path still
            ' completes and returns.
            Call LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
        End Try
    End Sub

    '-------------------------------------------------------------------------
    Public ReadOnly Property LastError() As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    '-------------------------------------------------------------------------
    Public ReadOnly Property HasException() As Boolean
        Get
            Try
                ' If the setter was given Nothing, this reports no exception instead of throwing.
                Return _LastException.IsException
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

#End Region

#Region "Web Posting"

    '--------------------------------------------------------------------------------
    Private WithEvents MyWebClient As System.Net.WebClient
    ''' <summary>
    ''' Raised on the caller's thread about every 0.1 seconds while the worker runs; setting bCancel
    ''' to True aborts the post.
    ''' </summary>
    Public Event PostingData(ByRef bCancel As Boolean)
    Public Property URLToPostTo As String = ""
    Public Property XMLToPost As String = ""
    Public Property RawServerResponse As String = ""
    Public Property ResponseXML As String = ""
    Public Property TimeoutSeconds As Integer = 30

    Private MyThread As System.Threading.Thread
    ''' <summary>
    ''' Written by the worker thread; both default to construction time, so the duration reads near
    ''' zero before any post.
    ''' </summary>
    Public Property PostStarted() As DateTime = System.DateTime.Now
    Public Property PostEnded() As DateTime = System.DateTime.Now
    Public Property IsTimedOut As Boolean = False
    Public Property Cancelled As Boolean = False
    Public ReadOnly Property PostDurationInSeconds As Double
        Get
            Try
                ' A post that ends 2.5 seconds after it started returns 2.5.
                Dim tSpan As TimeSpan = PostEnded.Subtract(PostStarted)
                Return tSpan.TotalSeconds
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Friend Sub New(ByVal oParent As UltraPortHL7Controller)

        '--- Initialize
        MyBase.New()
        ' Without a valid license the parent and utilities references are never stored.
        If oParent.LicenseIsValid Then
            _ParentController = oParent
            MyUtilites = _ParentController.Utilities
        End If

    End Sub

    Public Function PostDataToService(ByVal sURL As String, ByVal strXML As String, Optional ByVal intTimeout As Integer = 30) As Boolean

        ' Shared state is reset before the worker starts because the worker reads the URL, payload
        ' and both flags from these properties.
        RawServerResponse = ""
        ResponseXML = ""
        URLToPostTo = sURL
        XMLToPost = strXML
        IsTimedOut = False
        Cancelled = False
        TimeoutSeconds = intTimeout

        Try
            '--- Reset the errors
            Call ClearErrors()
            MyThread = New System.Threading.Thread(AddressOf _PostData)

            Dim dtStartTime As System.DateTime = System.DateTime.Now
            ' The deadline is fixed once, so with the default 30 the post is abandoned 30 seconds
            ' after launch, however long event handlers take.
            Dim dtEndTime As System.DateTime = dtStartTime.AddSeconds(TimeoutSeconds)
            ' Starting at the current time makes the first PostingData event fire on the first
            ' loop pass.
            Dim dtNextEvent As System.DateTime = System.DateTime.Now

            '--- Launch the thread
            With MyThread
                ' A background thread cannot keep the process alive if the upload hangs.
                .IsBackground = True
                .Priority = ThreadPriority.Normal
                .Start()
                '--- Wait for the thread to finish
                Do While .IsAlive
                    If System.DateTime.Now >= dtNextEvent Then
                        Dim bCancel As Boolean = False
                        RaiseEvent PostingData(bCancel)
                        If bCancel Then
                            ' Both flags are set before Abort so the worker's catch sees
                            ' IsTimedOut and does not overwrite the cancellation error.
                            IsTimedOut = True
                            Cancelled = True
                            .Abort()
                            Call SetException("Web Service Call cancelled.", "PostDataToService()", 881236)
                            RawServerResponse = ""
                            ResponseXML = LastExceptionXML()
                            Return False
                        End If
                        ' The start-time variable is reused only to schedule the next event 0.1
                        ' seconds ahead.
                        dtStartTime = System.DateTime.Now
                        dtNextEvent = dtStartTime.AddSeconds(0.1)
                    Else
                        ' Between events the loop waits briefly through the utilities helper
                        ' rather than spinning.
                        MyUtilites.BlockAndWaitFor(5)
                    End If
                    ' Checked on every pass, including right after an event, so a slow handler
                    ' still counts toward the timeout.
                    If System.DateTime.Now > dtEndTime Then
                        IsTimedOut = True
                        .Abort()
                        RawServerResponse = ""
                        Call SetException("Web Service Call timed out after " & TimeoutSeconds.ToString & " seconds.", "PostDataToService()", 881230)
                        ResponseXML = LastExceptionXML()
                        Return False
                    End If
                Loop
                '--- Handle an exception
                If HasException Then
                    Return False
                End If
            End With

            '--- Done
            Return True

        Catch ex As Exception
            ' Reached when the thread cannot be created or started, or when a utilities call in
            ' the loop throws.
            RawServerResponse = ""
            Call SetException(ex.Message, "PostDataToService()", 1234512)
            ResponseXML = LastExceptionXML()
            Return False
        End Try

    End Function

    Private Sub _PostData()

        Dim oResponseData As Byte()
        Dim oRequestData As Byte()

        Try
            ' Timing is taken inside the worker so the duration covers only the HTTP exchange.
            PostStarted = System.DateTime.Now
            MyWebClient = New System.Net.WebClient

            '--- Set the content type and encode the request
            MyWebClient.Headers.Add("Content-Type", "application/xml")
            ' The system default encoding is used both here and when decoding the reply; the
            ' Content-Type header names no charset.
            oRequestData = System.Text.Encoding.Default.GetBytes(XMLToPost)

            '--- Now post the request
            MyUtilites.BlockAndWaitFor(5)
            ' UploadData blocks this thread until the server answers; the timeout is enforced only
            ' by the caller aborting it.
            oResponseData = MyWebClient.UploadData(URLToPostTo, "POST", oRequestData)
            PostEnded = System.DateTime.Now

            If MyWebClient.IsBusy Then
                System.Threading.Thread.Sleep(0)
            End If

            '--- Explicitly see if the thing timed out
            If IsTimedOut Then
                ' The caller may have set these flags while the upload was blocked; the result is
                ' then discarded.
                Call SetException("Operation timed out.", "PostDataToService()", 990132)
                ResponseXML = LastExceptionXML()
                Return
            End If

            '--- Check to see if the operation was cancelled by user
            If Cancelled Then
                Call SetException("Operation Cancelled.", "PostDataToService()", 990012)
                ResponseXML = LastExceptionXML()
                Return
            End If

            '--- To the next step...
            RawServerResponse = System.Text.Encoding.Default.GetString(oResponseData)

            '--- Catch the heinously large major catastrophic error of no response whatsoever
            If Len(RawServerResponse) = 0 Then
                ' An empty body is treated as an error, not as an empty result.
                Call SetException("No data returned from Web Service", "PostDataToService()", 881232)
                ResponseXML = LastExceptionXML()
                Return
            End If

            '--- Now we have got what we asked for, is it valid XML?
            Dim oXMLDoc As HTXML = MyUtilites.NewHTXMLDocument()

            '--- Would the operation time out?
            If IsTimedOut Then
                Return
            End If

            '--- Check for XML validity
            If (oXMLDoc.OpenFromString(RawServerResponse) = False) Then
                ' OpenFromString returning False means the body did not parse, so it is never
                ' passed on as ResponseXML.
                Call SetException("Invalid XML returned from Web Service.", "PostDataToService()", 881233)
                ResponseXML = LastExceptionXML()
                Return
            End If
            If IsTimedOut Then
                Return
            End If

            '--- Get the root element
            '--- Does it have a nice EXCEPTION tag...?  If so, handle it and log it.
            Dim rOE As Xml.XmlElement = oXMLDoc.GetRootElement()
            ' A server-side EXCEPTION reply is copied into LastException and re-rendered, so
            ' callers see it as a failed post. With ERRORMESSAGE "Bad id" and ADDITIONAL "PID-3"
            ' the message becomes "Bad id PID-3", and a missing ERRORCODE gives 999.
            If (rOE.Name = "EXCEPTION") Then
                Dim strErrorMessage As String = oXMLDoc.GetAttribute(rOE, "ERRORMESSAGE", "")
                ' A non-numeric ERRORCODE makes this conversion throw, and the catch below then
                ' records it under code 1234512.
                Dim lngErrorNumber As Long = CType(oXMLDoc.GetAttribute(rOE, "ERRORCODE", "999"), Long)
                Dim strErrorMethod As String = oXMLDoc.GetAttribute(rOE, "METHOD", "")
                Dim strAdditional As String = oXMLDoc.GetAttribute(rOE, "ADDITIONAL", "")
                strErrorMessage = strErrorMessage & " " & strAdditional
                Call SetException(strErrorMessage, strErrorMethod, lngErrorNumber)
                ResponseXML = LastExceptionXML()
                Return
            End If

            '--- Well, we didn't have an exception and we've got valid XML, so just return it...
            ResponseXML = RawServerResponse
            oXMLDoc = Nothing

        Catch ex As Exception
            PostEnded = System.DateTime.Now
            ' An aborted thread lands here; the caller has already recorded the timeout or
            ' cancellation, so it is left untouched.
            If IsTimedOut Then
                '--- Do Nothing
            Else
                Call SetException(ex.Message, "PostDataToService()", 1234512)
                ResponseXML = LastExceptionXML()
            End If
        Finally
            If MyWebClient IsNot Nothing Then
                ' Disposal happens on every exit path, including after an abort, because the
                ' client is created fresh for each post.
                MyWebClient.Dispose()
            End If
        End Try

    End Sub

    '- Don't do Anything
    Private Sub MyWebClient_UploadValuesCompleted(sender As Object, e As UploadValuesCompletedEventArgs) Handles MyWebClient.UploadValuesCompleted
    End Sub
    ''' <summary>
    ''' These handlers stay empty; WebClient raises these events only for its asynchronous methods,
    ''' and this class calls only the blocking UploadData.
    ''' </summary>
    Private Sub MyWebClient_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles MyWebClient.DownloadProgressChanged
    End Sub
    Private Sub MyWebClient_UploadStringCompleted(sender As Object, e As UploadStringCompletedEventArgs) Handles MyWebClient.UploadStringCompleted
    End Sub

#End Region

End Class
