' Checks whether a URL answers a web request, can capture the response body as text, and posts XML
' to a web service, each on a background thread that the calling method polls. Verify and
' GetWebResponse store the URL, timeout and proxy in fields. The private Verify then starts
' VerifyMyWebsite and loops while it runs, raising CheckingWebsite so a handler can set CancelMe.
' PostDataToService works the same way with _PostData: it raises PostingData and enforces its own
' deadline. The worker writes IsOnline, LastVerified, WebsiteResponseString and LastException, and
' the caller reads them after the thread ends; errors are recorded through SetException rather
' than thrown.
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text.regularexpressions
Imports UPSecure

Public Class UPWebSiteChecker
    ''' <summary>
    ''' Builds XML from a fixed EXCEPTION root, adding METHOD, ERRORCODE, ERRORMESSAGE and an empty
    ''' ADDITIONAL attribute; any failure, such as LastException being Nothing, returns "" instead.
    ''' </summary>
    Public Function LastExceptionXML() As String
        Try
            Dim oXML As New HTXML
            Dim strXML As String = "<EXCEPTION></EXCEPTION>"
            Dim oException As HL7Exception = Me.LastException
            oXML.OpenFromString(strXML)
            Dim oRoot As System.Xml.XmlElement = oXML.GetRootElement()
            oXML.SetAttribute(oRoot, "METHOD", oException.ExceptionMethod)
            oXML.SetAttribute(oRoot, "ERRORCODE", oException.ExceptionNumber.ToString)
            oXML.SetAttribute(oRoot, "ERRORMESSAGE", oException.ExceptionMessage)
            oXML.SetAttribute(oRoot, "ADDITIONAL", "")
            Return oXML.XML
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Created up front so ClearErrors and SetException have an object to work on; if the setter
    ''' stores Nothing, SetException swallows the failure and HasException returns False.
    ''' </summary>
    Private _LastException As HL7Exception = New HL7Exception
    Property LastException() As HL7Exception
        Get
            Return Me._LastException
        End Get
        Set(ByVal Value As HL7Exception)
            Me._LastException = Value
        End Set
    End Property

    Sub ClearErrors()
        Me.LastException.Clear()
    End Sub
    ''' <summary>
    ''' A failure while recording the error is swallowed, so the error paths that call this never
    ''' throw from here.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional nErrorNumber As Integer = 0)
        Try
            Me.LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch
        End Try

    End Sub

    ReadOnly Property LastError() As String
        Get
            Return Me.LastException.ExtendedErrorMessage
        End Get
    End Property

    ReadOnly Property HasException() As Boolean
        Get
            Try
                Return Me._LastException.IsException
            Catch
                Return False
            End Try
        End Get
    End Property

    Private _WebsiteResponseString As String = ""
    Property WebsiteResponseString() As String
        Get
            Return Me._WebsiteResponseString
        End Get
        Set(ByVal value As String)
            Me._WebsiteResponseString = value
        End Set
    End Property

    ''' <summary>
    ''' Decides whether VerifyMyWebsite reads the response body; only the private Verify sets it.
    ''' </summary>
    Private _CaptureWebResponse As Boolean = False
    Private Property CaptureWebResponse() As Boolean
        Get
            Return _CaptureWebResponse
        End Get
        Set(ByVal Value As Boolean)
            _CaptureWebResponse = Value
        End Set
    End Property


    ''' <summary>
    ''' Kept as fields so the worker's Catch and Finally blocks can close the response it obtained.
    ''' </summary>
    Dim req As WebRequest = Nothing
    Dim res As WebResponse = Nothing
    Dim myProxy As WebProxy = Nothing

    ''' <summary>
    ''' Set by event handlers while a polling loop runs; Verify and PostDataToService reset it to
    ''' False before starting a worker.
    ''' </summary>
    Private _CancelMe As Boolean = False
    Property CancelMe() As Boolean
        Get
            Return Me._CancelMe
        End Get
        Set(ByVal Value As Boolean)
            Me._CancelMe = Value
        End Set
    End Property


    ''' <summary>
    ''' Defaults to 15. VerifyMyWebsite clamps it to 5 through 60 seconds, but PostDataToService
    ''' uses it unclamped as its deadline.
    ''' </summary>
    Private _TimeOutSeconds As Integer = 15
    Property TimeOutSeconds() As Integer
        Get
            Return Me._TimeOutSeconds
        End Get
        Set(ByVal Value As Integer)
            Me._TimeOutSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Raised on the calling thread from the private Verify loop, first right after the worker
    ''' starts and then about every 50 ms.
    ''' </summary>
    Public Event CheckingWebsite()
    Private _IsOnline As Boolean = False
    ReadOnly Property IsOnline() As Boolean
        Get
            Return Me._IsOnline
        End Get
    End Property


    Private _ParentController As UltraPortHL7Controller = Nothing
    Private MyUtilites As UltraPortHL7Controller.HL7Utilities = Nothing

    ''' <summary>
    ''' Starts 50 years in the past to mean never checked; Clear restores the same value.
    ''' </summary>
    Private _LastVerified As Date = Now.AddYears(-50)
    ReadOnly Property LastVerified() As Date
        Get
            Return Me._LastVerified
        End Get
    End Property

    Private _URL As String = ""
    ReadOnly Property MyURL() As String
        Get
            Return Me._URL
        End Get
    End Property


    ''' <summary>
    ''' If the controller reports an invalid license, the error is recorded and the parent,
    ''' utilities, URL, timeout and proxy stay unset.
    ''' </summary>
    Friend Sub New(ByVal oParent As UltraPortHL7Controller, ByVal strURL As String, Optional ByVal intTimeOut As Integer = 15, Optional obProxy As WebProxy = Nothing)
        If Not oParent.LicenseIsValid Then
            SetException("Invalid controller object")
            Exit Sub
        End If

        Me._ParentController = oParent
        Me.MyUtilites = New UltraPortHL7Controller.HL7Utilities
        Me._URL = strURL
        Me.TimeOutSeconds = intTimeOut
        Me.myProxy = obProxy
    End Sub

    ''' <summary>
    ''' Leaves the URL empty, so the parameterless Verify fails with Invalid URL until an overload
    ''' that takes a URL is called.
    ''' </summary>
    Friend Sub New(ByVal oParent As UltraPortHL7Controller)
        If Not oParent.LicenseIsValid Then
            SetException("Invalid controller object")
            Exit Sub
        End If
        Me._ParentController = oParent
        Me.MyUtilites = New UltraPortHL7Controller.HL7Utilities
    End Sub

    Sub Clear()
        Try
            Me.ClearErrors()

            _IsOnline = False
            _LastVerified = Now.AddYears(-50)
            Me.WebsiteResponseString = ""
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears earlier results, stores the settings, then checks reachability without capturing the
    ''' body.
    ''' </summary>
    Function Verify(ByVal sURL As String, Optional ByVal intTimeOut As Integer = 15, Optional obProxy As WebProxy = Nothing) As Boolean

        Me.Clear()
        Me._URL = sURL
        Me.TimeOutSeconds = intTimeOut
        Me.myProxy = obProxy
        Return Me.Verify
    End Function


    ''' <summary>
    ''' Stores the settings and delegates; the parameterless GetWebResponse does the clearing.
    ''' </summary>
    Public Function GetWebResponse(ByVal sURL As String, Optional ByVal intTimeOut As Integer = 15, Optional obProxy As WebProxy = Nothing) As String
        Try
            Me._URL = sURL
            Me.TimeOutSeconds = intTimeOut
            Me.myProxy = obProxy
            GetWebResponse = Me.GetWebResponse()
        Catch ex As Exception
            SetException(ex.Message, "Error~GetWebResponse()", 110933)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the captured body, or "" with error 331021 when the check reports the site offline.
    ''' Clear here also empties WebsiteResponseString before the worker refills it.
    ''' </summary>
    Public Function GetWebResponse() As String
        Try
            Me.Clear()

            Dim exMessage As String = ""
            If Not Me.Verify(True) Then
                exMessage = "The URL [ " & Me._URL & " ] appears to be offline. Verify the URL and/or the internet connection and try again."
                SetException(exMessage, "GetWebResponse()", 331021)
                Return ""
            End If
            Return Me.WebsiteResponseString
        Catch ex As Exception
            SetException(ex.Message, "Error~GetWebResponse", 110993)
            Return ""
        End Try
    End Function

    Public Function Verify() As Boolean
        Return Me.Verify(False)

    End Function
    ''' <summary>
    ''' The worker runs on its own thread. Each pass sleeps 1 ms and calls BlockAndWaitFor(5), and
    ''' once dteHold has passed it raises CheckingWebsite and checks CancelMe. The result is the
    ''' IsOnline value the worker wrote.
    ''' </summary>
    Private Function Verify(ByVal blnGetWebResponse As Boolean) As Boolean
        Try
            Me.ClearErrors()
            Me.CaptureWebResponse = blnGetWebResponse
            Me.CancelMe = False
            Dim myUtil As New UltraPortHL7Controller.HL7Utilities
            Dim dteHold As Date = Date.Now
            ' An empty URL fails before any thread is started.
            If Me._URL.Length = 0 Then
                SetException("Invalid URL", "VerifyWebsite()", 234001)
                Return False
            End If

            dteHold = Date.Now
            Dim ThisThread As New Threading.Thread(AddressOf Me.VerifyMyWebsite)
            ThisThread.IsBackground = True
            ThisThread.Start()

            Do While ThisThread.IsAlive
                System.Threading.Thread.Sleep(1)
                myUtil.BlockAndWaitFor(5)
                If Now >= dteHold Then
                    RaiseEvent CheckingWebsite()
                    ' A cancel aborts the worker and returns False with error 1102399, without
                    ' reading IsOnline.
                    If Me.CancelMe Then
                        SetException("Operation cancelled.", "VerifyWebsite()", 1102399)
                        ThisThread.Abort()
                        Return False
                    End If

                    dteHold = Date.Now.AddMilliseconds(50)
                End If
            Loop


            Return Me.IsOnline
        Catch ex As Exception
            ' When CancelMe is set, nothing is recorded here and the method falls through to
            ' Return False.
            If Not Me.CancelMe Then
                Me.Clear()
                SetException(ex.Message, "Verify()", 443881)
                Return False
            End If
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Clear runs first, so IsOnline, LastVerified, the response string and errors from an earlier
    ''' call are gone before the request.
    ''' </summary>
    Private Sub VerifyMyWebsite()
        Try
            Me.Clear()
            Dim intTimeOutMS As Integer = Me.TimeOutSeconds

            ' intTimeOutMS first holds seconds, but every branch overwrites it in milliseconds: 2
            ' becomes 5000, 90 becomes 60000, and 15 becomes 15000.
            If Me.TimeOutSeconds < 5 Then
                intTimeOutMS = 5000
            ElseIf Me.TimeOutSeconds > 60 Then
                intTimeOutMS = 60000
            Else
                intTimeOutMS = (Me.TimeOutSeconds * 1000)
            End If

            Try
                Dim uriSite As Uri
                uriSite = New Uri(Me._URL)
                Me.req = WebRequest.Create(uriSite)

                Me.req.Timeout = intTimeOutMS

                If Not IsNothing(Me.myProxy) Then req.Proxy = Me.myProxy
                ' A WebException from the request or response is handled below, which marks the
                ' site offline with error 366123; any other exception goes to the outer Catch.
                Me.res = Me.req.GetResponse()
                If Me.CaptureWebResponse Then
                    ' Now get the data and capture it
                    Dim strm As Stream
                    Dim encode As Encoding
                    Dim reader As StreamReader
                    ' The body is read in chunks of at most 512 characters and appended until Read
                    ' returns 0.
                    Dim cData() As Char = New Char(512) {}
                    Dim ReadCount As Integer
                    strm = Me.res.GetResponseStream
                    ' The body is decoded as UTF-8 whatever encoding the response declares.
                    encode = System.Text.Encoding.GetEncoding("utf-8")
                    ' Pipe the stream to a higher level stream reader with the required encoding format.
                    reader = New StreamReader(strm, encode)
                    Dim sb As New StringBuilder
                    ReadCount = reader.Read(cData, 0, 512)
                    Do While ReadCount > 0
                        Dim strData As String = New String(cData, 0, ReadCount)
                        sb.Append(strData)
                        ReadCount = reader.Read(cData, 0, 512)
                    Loop
                    Me.WebsiteResponseString = sb.ToString
                    reader.Close()
                End If
            Catch ex As WebException
                ' The error response and any response held in res are closed before returning;
                ' Finally then runs as well.
                SetException(ex.Message, "VerifyWebsite()", 366123)
                If Not IsNothing(ex.Response) Then
                    ex.Response.Close()
                End If
                Me._IsOnline = False
                Me._LastVerified = Now
                If Not IsNothing(Me.res) Then
                    Me.res.Close()
                End If
                Exit Sub
            Finally
                If Not IsNothing(Me.res) Then
                    Me.res.Close()
                End If
            End Try
            ' Reaching here means a response was obtained, so the site counts as online and the
            ' time is recorded.
            _LastVerified = Now
            _IsOnline = True
            Exit Sub
        Catch ex As Exception
            ' During a cancel, nothing is recorded, and execution continues to the final line,
            ' which marks the site offline.
            If Not Me.CancelMe Then
                SetException(ex.Message, "~VerifyWebsite()", 366612)
                _LastVerified = Now
                _IsOnline = False
            End If

        End Try

        _IsOnline = False


    End Sub

    ''' <summary>
    ''' PostDataToService sets this on timeout or cancel, so _PostData knows the caller has already
    ''' given up and keeps the caller's error.
    ''' </summary>
    Private _IsTimedOut As Boolean = False
    Private Property IsTimedOut() As Boolean
        Get
            Return Me._IsTimedOut
        End Get
        Set(ByVal Value As Boolean)
            Me._IsTimedOut = Value
        End Set
    End Property

    Private _XMLToPost As String = ""
    Private Property XMLToPost() As String
        Get
            Return Me._XMLToPost
        End Get
        Set(ByVal Value As String)
            Me._XMLToPost = Value
        End Set
    End Property

    ''' <summary>
    ''' bCancel is passed ByRef from the CancelMe property, so a handler that sets it True has the
    ''' value copied back into CancelMe.
    ''' </summary>
    Public Event PostingData(ByRef bCancel As Boolean)

    Private _PostStarted As DateTime = Date.Now
    Friend ReadOnly Property PostStarted() As DateTime
        Get
            Return Me._PostStarted
        End Get
    End Property

    Private _PostEnded As DateTime = Date.Now
    Friend ReadOnly Property PostEnded() As DateTime
        Get
            Return Me._PostEnded
        End Get
    End Property

    ''' <summary>
    ''' Rounds to whole seconds, so 2.6 seconds gives 3. Both timestamps start at construction, so
    ''' the value is 0 before any post.
    ''' </summary>
    Public ReadOnly Property PostDurationSeconds() As Integer
        Get
            Try
                Dim ts As TimeSpan = Me.PostEnded.Subtract(Me.PostStarted)
                Return CInt(ts.TotalSeconds)
            Catch
                Return 0
            End Try
        End Get
    End Property


    Private WithEvents Client As System.Net.WebClient

    ''' <summary>
    ''' Runs on the worker thread. The XML is encoded with Encoding.Default, the upload is
    ''' synchronous through UploadData, and the reply is decoded with the same encoding.
    ''' </summary>
    Private Sub _PostData()

        Try
            Me._PostStarted = Date.Now
            Me.Client = New System.Net.WebClient
            Me.Client.Headers.Add("Content-Type", "application/xml")
            Dim arrStr As Byte() = Text.Encoding.Default.GetBytes(Me.XMLToPost)
            MyUtilites.BlockAndWaitFor(20)

            Dim response As Byte()
            response = Me.Client.UploadData(Me._URL, "POST", arrStr)
            Me._PostEnded = Date.Now
            If Me.Client.IsBusy Then
                Threading.Thread.Sleep(0)
            End If

            ' If the caller already timed out, the reply is replaced with the exception XML, and
            ' an error already recorded is kept.
            If Me.IsTimedOut Then
                If Not Me.LastException.IsException Then
                    SetException("Operation Timed Out", "PostDataToService()", 113301)
                End If
                Me.WebsiteResponseString = Me.LastExceptionXML
                Exit Sub
            End If
            Me.WebsiteResponseString = Text.Encoding.Default.GetString(response)

            ' An empty reply is treated as error 881232.
            If Len(Me.WebsiteResponseString) = 0 Then
                SetException("No data returned from Web Service", "PostDataToService()", 881232)
                Me.WebsiteResponseString = Me.LastExceptionXML
            End If
        Catch ex As Exception
            ' On a timeout, the caller's error and response are left alone unless no exception was
            ' recorded yet.
            Me._PostEnded = Date.Now
            If Me.IsTimedOut Then
                If Not Me.LastException.IsException Then
                    SetException("Operation Timed Out", "PostDataToService()", 993301)
                    Me.WebsiteResponseString = Me.LastExceptionXML
                End If

                Exit Sub
            End If
            SetException(ex.Message, "PostDataToService()", 1234512)
            Me.WebsiteResponseString = Me.LastExceptionXML
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the worker finished with no recorded exception and a non-empty reply
    ''' in WebsiteResponseString; every False path leaves LastExceptionXML there instead.
    ''' </summary>
    Public Function PostDataToService(ByVal sURL As String, ByVal strXML As String, Optional ByVal intTimeout As Integer = 30) As Boolean

        WebsiteResponseString = ""
        Me._URL = sURL
        Me.XMLToPost = strXML
        Me.IsTimedOut = False
        Me.CancelMe = False
        Me.TimeOutSeconds = intTimeout

        Try
            Dim myUtil As New UltraPortHL7Controller.HL7Utilities
            Dim dteStartedPostOn As DateTime
            Dim dteTimeOut As DateTime
            Me.ClearErrors()

            ' The first PostingData event comes about 100 ms after start and later ones about
            ' every 50 ms; between them the loop sleeps 1 ms.
            dteStartedPostOn = DateTime.Now.AddSeconds(0.1)
            Dim ThisThread As New Threading.Thread(AddressOf Me._PostData)
            ' For example, 30 gives a deadline 30 seconds after this point; zero or a negative
            ' value times out on the first pass while the worker is still alive.
            dteTimeOut = DateTime.Now.AddSeconds(Me.TimeOutSeconds)
            With ThisThread
                .IsBackground = True
                .Priority = ThreadPriority.Normal
                .Start()
            End With

            Do While ThisThread.IsAlive
                If DateTime.Now >= dteStartedPostOn Then
                    RaiseEvent PostingData(Me.CancelMe)
                    ' IsTimedOut is set on cancel too, so a worker still running does not
                    ' overwrite the cancel result.
                    If Me.CancelMe Then
                        Me.IsTimedOut = True
                        Me.CancelMe = True
                        ThisThread.Abort()
                        Me.SetException("Web Service Call cancelled.", "PostDataToService()", 881236)
                        Me.WebsiteResponseString = Me.LastExceptionXML
                        Return False
                    End If
                    dteStartedPostOn = DateTime.Now.AddMilliseconds(50)
                Else
                    System.Threading.Thread.Sleep(1)
                End If
                If DateTime.Now >= dteTimeOut Then
                    Me.IsTimedOut = True
                    Me.CancelMe = True
                    ThisThread.Abort()
                    Me.SetException("Web Service Call timed out after " & Me.TimeOutSeconds.ToString & " seconds.", "PostDataToService()", 881230)
                    Me.WebsiteResponseString = Me.LastExceptionXML
                    Return False
                End If
            Loop
            ' Errors recorded by the worker, including its empty-reply error, surface here once
            ' the thread has ended.
            If Me.HasException Then
                WebsiteResponseString = Me.LastExceptionXML
                Return False
            End If
            If Me.WebsiteResponseString.Length = 0 Then
                Me.SetException("The web service returned no data.", "PostDataToService()", 881230)
                Me.WebsiteResponseString = Me.LastExceptionXML
                Return False
            End If
            ThisThread = Nothing
            Return True
        Catch ex As Exception
            SetException(ex.Message, "PostDataToService()", 1234512)
            Me.WebsiteResponseString = Me.LastExceptionXML
            Return False
        End Try

    End Function

End Class  'Website objects
