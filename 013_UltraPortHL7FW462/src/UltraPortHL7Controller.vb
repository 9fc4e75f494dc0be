Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

''' <summary>
''' The hub of the framework: holds the HL7 and MLLP delimiters every new message starts with, and
''' creates the framework's objects. The activation handle each program passes is kept as given;
''' nothing here establishes a licence, so LicenseIsValid and IAgreeToTheEULA stay False.
''' </summary>
Public Class UltraPortHL7Controller
    ''' <summary>
    ''' Set only by the constructor.
    ''' </summary>
    Friend ReadOnly ActivationHandle As String = ""
    ''' <summary>
    ''' BOM (Chr(11)) and EOM (Chr(28) followed by CR) are the MLLP start and end blocks that frame
    ''' each message on the wire.
    ''' </summary>
    Public Property BOM As String = Chr(11)
    Public Property EOM As String = Chr(28) & Chr(13)
    ''' <summary>
    ''' Segments end with CR; the other properties are the standard HL7 encoding characters
    ''' "|^~\&amp;".
    ''' </summary>
    Public Property SegmentDelimiter As String = vbCr
    Public Property FieldDelimiter As String = "|"
    Public Property ComponentDelimiter As String = "^"
    Public Property SubComponentDelimiter As String = "&"
    Public Property EscapeDelimiter As String = "\"
    Public Property RepeatDelimiter As String = "~"
    ''' <summary>
    ''' One HL7Utilities per controller. The Random it draws from is Shared, so it is one for the
    ''' whole process.
    ''' </summary>
    Public ReadOnly Property Utilities As New HL7Utilities
    Private _RandomData As RandomDataClass
    Private _LicenseIsValid As Boolean = False
    Private _IAgreeToTheEULA As Boolean = False

    Public Sub New(activationHandle As String)
        Me.ActivationHandle = activationHandle
    End Sub

    Public ReadOnly Property LicenseIsValid As Boolean
        Get
            Return _LicenseIsValid
        End Get
    End Property
    Public ReadOnly Property IAgreeToTheEULA As Boolean
        Get
            Return _IAgreeToTheEULA
        End Get
    End Property
    ''' <summary>
    ''' Made on first read and kept, so every caller of this controller gets the same
    ''' RandomDataClass.
    ''' </summary>
    Public ReadOnly Property RandomData As RandomDataClass
        Get
            If _RandomData Is Nothing Then _RandomData = New RandomDataClass(Me)
            Return _RandomData
        End Get
    End Property

    ''' <summary>
    ''' Factories. Those that pass Me give the new object this controller, with its delimiters; the
    ''' folder analyzer, senders, IP listener and log file are built without it.
    ''' </summary>
    Public Function NewHL7Message() As HL7Message
        Return New HL7Message(Me)
    End Function
    Public Function NewHL7FileAnalyzer() As HL7FileAnalyzer
        Return New HL7FileAnalyzer(Me)
    End Function
    Public Function NewFolderAnalyzer(strFolder As String) As FolderAnalyzer
        Return New FolderAnalyzer(strFolder)
    End Function
    Public Function NewHL7Router() As HL7Router
        Return New HL7Router(Me)
    End Function
    Public Function NewSimpleSender(nPortNumber As Integer) As SimpleSender
        Return New SimpleSender(nPortNumber)
    End Function
    Public Function NewSimpleSender(strIPAddress As String, nPortNumber As Integer) As SimpleSender
        Return New SimpleSender(strIPAddress, nPortNumber)
    End Function
    Public Function NewSimpleIPListener(nPortNumber As Integer, strListenerID As String, strListenerName As String) As SimpleIPListener
        Return New SimpleIPListener(nPortNumber, strListenerID, strListenerName)
    End Function
    Public Function NewHTXMLDocument() As HTXMLDocument
        Return New HTXMLDocument(Me)
    End Function
    Public Function NewUltraPortLogFile() As UltraPortLogFile
        Return New UltraPortLogFile()
    End Function
    Public Function NewFileMaintenanceObject() As UPFileMaintenance
        Return New UPFileMaintenance(Me)
    End Function
    Public Function NewServiceController(strServiceName As String) As UPServiceController
        Return New UPServiceController(strServiceName, Me)
    End Function

    ''' <summary>
    ''' The XML document the controller and its utilities hand out; it is an HTXML.
    ''' </summary>
    Public Class HTXMLDocument
        Inherits HTXML
        ''' <summary>
        ''' Used by HL7Utilities.NewHTXMLDocument, which has no controller to pass.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' HTXML's constructor with a controller does nothing with it.
        ''' </summary>
        Public Sub New(oController As UltraPortHL7Controller)
            MyBase.New(oController)
        End Sub
    End Class

    Public Class HL7Utilities
        ''' <summary>
        ''' Random is not safe for use from several threads at once, so RandomInteger locks this
        ''' shared instance.
        ''' </summary>
        Private Shared MyRandom As New Random
        Public Property OnlineHelpURL As String = ""

        ''' <summary>
        ''' Char.IsLetter accepts any Unicode letter, so "é" counts. An empty string or Nothing
        ''' gives False, because Len(Nothing) is 0.
        ''' </summary>
        Public Function IsAlpha(strValue As String) As Boolean
            If Len(strValue) = 0 Then Return False
            For Each c As Char In strValue
                If Not Char.IsLetter(c) Then Return False
            Next
            Return True
        End Function
        Public Function IsAlphaNumeric(strValue As String) As Boolean
            If Len(strValue) = 0 Then Return False
            For Each c As Char In strValue
                If Not Char.IsLetterOrDigit(c) Then Return False
            Next
            Return True
        End Function
        Public Function StringIsAlphaNumeric(strValue As String) As Boolean
            Return IsAlphaNumeric(strValue)
        End Function
        Public Function StringIsValidEmailFormat(strEmail As String) As Boolean
            Try
                Dim oAddress As New System.Net.Mail.MailAddress(strEmail)
                Return oAddress.Address = strEmail.Trim
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Waits the given milliseconds; on a thread that runs a message loop, window messages are
        ''' pumped meanwhile.
        ''' </summary>
        Public Sub BlockAndWaitFor(nMilliseconds As Integer)
            ' Sleeps 1 ms per pass and pumps messages only when the thread runs a message loop, so
            ' on a worker or service thread it simply sleeps. A zero or negative wait still makes
            ' one pass.
            Dim tWaitUntil As DateTime = DateTime.Now.AddMilliseconds(nMilliseconds)
            Do
                If Application.MessageLoop Then Application.DoEvents()
                Threading.Thread.Sleep(1)
            Loop While DateTime.Now < tWaitUntil
        End Sub

        Public Function ValidTCPIPAddress(strIPAddress As String) As Boolean
            Dim oAddress As IPAddress = Nothing
            ' IPAddress.TryParse accepts short forms such as "10.1", so four dot-separated parts
            ' are required first. The family check rejects IPv6.
            If Len(strIPAddress) = 0 OrElse Split(strIPAddress, ".").Length <> 4 Then Return False
            Return IPAddress.TryParse(strIPAddress, oAddress) AndAlso oAddress.AddressFamily = Sockets.AddressFamily.InterNetwork
        End Function
        Public Function ValidPortNumber(nPortNumber As Integer) As Boolean
            Return modAlraRixCommon.ValidPortNumber(nPortNumber)
        End Function
        Public Function NewHTXMLDocument() As HTXMLDocument
            Return New HTXMLDocument()
        End Function
        ''' <summary>
        ''' Both bounds are included.
        ''' </summary>
        Public Function RandomInteger(nMinimum As Integer, nMaximum As Integer) As Integer
            ' Random.Next excludes its upper bound, so the maximum is raised by one to include it:
            ' (1, 6) calls Next(1, 7) and yields 1 to 6. At Int32.MaxValue no step up is possible,
            ' so that value itself is never returned. A minimum above the maximum makes Next
            ' throw.
            SyncLock MyRandom
                If nMaximum < Int32.MaxValue Then nMaximum += 1
                Return MyRandom.Next(nMinimum, nMaximum)
            End SyncLock
        End Function
        Public Function AddABackSlash(strPath As String) As String
            Return AddBackSlash(strPath)
        End Function
        ''' <summary>
        ''' The folder the framework runs from, which is the installation folder of every program,
        ''' with a trailing separator.
        ''' </summary>
        Public ReadOnly Property InstallationFolder As String
            Get
                ' Built from the location of the assembly holding UltraPortHL7Controller, not from
                ' the program that loaded it.
                Return Path.GetDirectoryName(GetType(UltraPortHL7Controller).Assembly.Location) & Path.DirectorySeparatorChar
            End Get
        End Property
        Public ReadOnly Property HL7DateTimeStamp As String
            Get
                ' Local time with no offset, in the same pattern as
                ' HL7DateConverter.HL7LongDateTimeString.
                Return DateTime.Now.ToString("yyyyMMddHHmmss")
            End Get
        End Property
        Public Function WriteStringToFile(strFileName As String, strValue As String) As Boolean
            Try
                ' WriteStringToFile and ReadTextFile both use Encoding.Default, so text written by
                ' one reads back unchanged in the other. Failures give False, "" or 0, so an empty
                ' result cannot tell a missing file from an empty one.
                File.WriteAllText(strFileName, strValue, Encoding.Default)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        Public Function ReadTextFile(strFileName As String) As String
            Try
                Return File.ReadAllText(strFileName, Encoding.Default)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        Public Function CountLinesInTextFile(strFileName As String) As Integer
            Try
                ' ReadAllLines does not count a final line break as an extra empty line.
                Return File.ReadAllLines(strFileName, Encoding.Default).Length
            Catch ex As Exception
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Each character as two hex digits, joined by the separator: Chr(11) &amp; Chr(28) gives "0B-1C".
        ''' </summary>
        Public Function ToAsciiHexString(strValue As String, Optional strSeparator As String = "-") As String
            Dim lstHex As New List(Of String)
            For Each c As Char In strValue
                ' For characters below 128, Asc gives the character code, and "X2" pads it to two
                ' hex digits.
                lstHex.Add(Asc(c).ToString("X2"))
            Next
            Return String.Join(strSeparator, lstHex)
        End Function
        ''' <summary>
        ''' The inverse of ToAsciiHexString: "0B-1C" gives Chr(11) &amp; Chr(28). Empty pieces are
        ''' skipped, so a doubled or trailing separator is harmless. A piece that is not hex makes
        ''' Convert throw, and that error passes to the caller.
        ''' </summary>
        Public Function FromAsciiHexString(strHex As String, Optional strSeparator As String = "-") As String
            Dim sb As New StringBuilder
            For Each strByte As String In Split(strHex, strSeparator)
                If strByte.Trim.Length > 0 Then sb.Append(Chr(Convert.ToInt32(strByte.Trim, 16)))
            Next
            Return sb.ToString
        End Function
        ''' <summary>
        ''' These three always return the defaults, whereas the controller's BOM, EOM and
        ''' SegmentDelimiter can be changed.
        ''' </summary>
        Public ReadOnly Property ANSIBOM As String
            Get
                Return Chr(11)
            End Get
        End Property
        Public ReadOnly Property ANSIEOM As String
            Get
                Return Chr(28) & Chr(13)
            End Get
        End Property
        Public ReadOnly Property ANSISegmentDelimiter As String
            Get
                Return vbCr
            End Get
        End Property
        Public Function OpenAnyFileOrURL(strFileOrURL As String, strArguments As String) As Boolean
            Return OpenAnyFileURL(strFileOrURL, strArguments)
        End Function
        Public Function GetMyTCPIPV4Addresses() As List(Of String)
            Dim lstRtn As New List(Of String)
            Try
                ' If the host name or its DNS lookup fails, the catch leaves the list empty.
                For Each oAddress As IPAddress In Dns.GetHostAddresses(Dns.GetHostName)
                    If oAddress.AddressFamily = Sockets.AddressFamily.InterNetwork Then lstRtn.Add(oAddress.ToString)
                Next
            Catch ex As Exception
            End Try
            Return lstRtn
        End Function
        Public Function OpenOnlineHelp() As Boolean
            Return OpenAnyFileOrURL(OnlineHelpURL, "")
        End Function
        Public Function OpenWindowsServices() As Boolean
            Return OpenAnyFileOrURL("services.msc", "")
        End Function
        Public Function OpenComputerManager() As Boolean
            Return OpenAnyFileOrURL("compmgmt.msc", "")
        End Function
        ''' <summary>
        ''' The running process of a program, by its name without extension. Under Mono every program
        ''' runs in the runtime's process (named "mono..."), whose command line names the program's
        ''' .exe. Nothing when none runs.
        ''' </summary>
        Public Shared Function FindProgramProcess(strProgramName As String) As Process
            ' First looks for a process with the exact name. Failing that, it checks each process
            ' whose name starts with "mono": it reads /proc/<id>/cmdline, whose arguments are
            ' separated by NUL characters, skips the runtime's own path and compares file names
            ' without regard to case. For example, "mono\0/opt/p/Prog.exe" matches "Prog". Where
            ' /proc does not exist the read throws and is skipped, so only the first lookup can
            ' succeed.
            Dim oProcess As Process = Process.GetProcessesByName(strProgramName).FirstOrDefault
            If oProcess IsNot Nothing Then Return oProcess
            For Each p As Process In Process.GetProcesses()
                Try
                    If p.ProcessName.StartsWith("mono") AndAlso File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0)).Skip(1).Any(Function(a) Path.GetFileName(a).ToUpper = strProgramName.ToUpper & ".EXE") Then Return p
                Catch ex As Exception
                End Try
            Next
            Return Nothing
        End Function
        Public Function PingIPAddressOrDeviceOrWebsite(strHost As String, nTimeOutMilliseconds As Integer) As Boolean
            Try
                Using oPing As New NetworkInformation.Ping
                    ' An unreachable host times out as a status other than Success. A name that
                    ' does not resolve makes Send throw. Both give False.
                    Return oPing.Send(strHost, nTimeOutMilliseconds).Status = NetworkInformation.IPStatus.Success
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Class
