Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Xml
Imports System.ServiceProcess.ServiceController

''' <summary>
''' Manages the license for this product, which is tied to the local machine. ReadRegistrationFile
''' loads an XML license file named after ProductID, XOR-decrypts and Base64-decodes its root text
''' into a second XML document, and checks that document's PRODUCTID and COMPUTERKEY against values
''' derived from this computer. It then copies the license fields into a private MyManagerClass
''' instance; the public properties read that instance. ProductID and MyComputerKey come from the
''' computer name and from WMI and network hardware queries, and are cached. SaveRuntimeFile and
''' ImportActivationKey write a license file in the format ReadRegistrationFile expects, so FileName
''' must point at that file before a reload. Errors go through SetError, which also raises
''' GeneralErrorEvent.
''' </summary>
Friend Class clsNotepadLicense
    Public Const PRODUCTNAMESTRING As String = "UPHL7NOTEPAD"
    ''' <summary>
    ''' Collects hardware identifiers for one product ID when constructed, and joins them into the
    ''' dotted key that IsThisMyComputerKey and GetComputerKeySortedList take apart again.
    ''' </summary>
    Friend Class MyComputerInfo
        Friend ProductID As String = ""
        Friend MacAddress As String = ""
        Friend VolSerial As String = ""
        Friend CPUID As String = ""
        ''' <summary>
        ''' Asks WMI for every Win32_Processor and joins the non-empty processor IDs with "|". If no
        ''' processor reports an ID, or the query fails, it returns the marker "NoCPUId".
        ''' </summary>
        Friend Function GetProcessorId() As String
            Try
                Dim strProcessorID As String = String.Empty
                Dim query = New SelectQuery("Win32_processor")
                Dim search = New ManagementObjectSearcher(query)
                Dim WorkID As String = ""
                For Each info As ManagementObject In search.Get()
                    ' A processor with no processorId value makes ToString throw, so the catch
                    ' returns "NoCPUId" even when other processors had already supplied IDs.
                    strProcessorID = info("processorId").ToString()
                    If Len(strProcessorID) > 0 Then
                        If Len(WorkID) = 0 Then
                            WorkID = strProcessorID
                        Else
                            WorkID = WorkID & "|" & strProcessorID
                        End If
                    End If
                Next

                ' "." separates the parts of ComputerKey, so any dot inside a part is turned into
                ' "_" to keep the part count fixed.
                WorkID = Replace(WorkID, ".", "_")
                If Len(WorkID) = 0 Then
                    Return "NoCPUId"
                End If
                Return WorkID
            Catch ex As Exception
                Return "NoCPUId"
            End Try
        End Function

        ''' <summary>
        ''' Reads the volume serial of one logical disk through WMI; C: is the default. It returns
        ''' "NOVolSerial" when the disk lookup or any property read fails.
        ''' </summary>
        Friend Function GetVolSerial(Optional ByVal DriveLetter As String = "C:") As String
            Try
                Dim strVolSerial As String = ""
                Dim disk = New ManagementObject(String.Format("Win32_Logicaldisk='{0}'", DriveLetter))
                Dim volumeName As String = disk.Properties("VolumeName").Value.ToString()
                ' A dash is inserted after the fourth character, so "1A2B3C4D" becomes
                ' "1A2B-3C4D". A serial shorter than four characters makes Insert throw, and the
                ' fallback is returned.
                strVolSerial = disk.Properties("VolumeSerialnumber").Value.ToString().Insert(4, "-")
                strVolSerial = Replace(strVolSerial, ".", "_")
                If Len(strVolSerial) = 0 Then
                    strVolSerial = "NOVolSerial"
                End If
                Return strVolSerial
            Catch ex As Exception
                Return "NOVolSerial"
            End Try
        End Function

        ''' <summary>
        ''' Joins the physical addresses of all network interfaces with "|", keeping their
        ''' enumeration order. Interfaces with an empty address are skipped, and an empty result
        ''' becomes "NoMacAddress".
        ''' </summary>
        Friend Function GetMacAddress() As String
            Try
                Dim strMacAddress As String = ""
                MacAddress = ""
                Dim nics As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
                For Each ni In nics
                    ' The address is tested and read again on each use, so an interface whose
                    ' address is blank after Trim contributes nothing to the list.
                    If Len(ni.GetPhysicalAddress().ToString.Trim) > 0 Then
                        If Len(strMacAddress) = 0 Then
                            strMacAddress = ni.GetPhysicalAddress().ToString.Trim
                        Else
                            strMacAddress = strMacAddress & "|" & ni.GetPhysicalAddress().ToString.Trim
                        End If
                    End If
                Next ni

                strMacAddress = Replace(strMacAddress, ".", "_")
                If Len(strMacAddress) = 0 Then
                    strMacAddress = "NoMacAddress"
                End If
                GetMacAddress = strMacAddress
            Catch ex As Exception
                Return "MacAddress"
            End Try
        End Function

        ''' <summary>
        ''' Builds "name.productID.macs.volserial.cpuids" from the values the constructor gathered.
        ''' It must run after the constructor, because the parts are read from the fields rather
        ''' than queried again.
        ''' </summary>
        Friend Function ComputerKey() As String
            Dim strKey As String = ""
            Dim strComputerName As String = My.Computer.Name
            strComputerName = Replace(strComputerName, ".", "_")
            strKey = strComputerName & "." & ProductID & "." & MacAddress & "." & VolSerial & "." & CPUID
            ' The key is capped at 150 characters. With many network interfaces, the MAC part
            ' alone can push the total past the cap, which cuts the CPU part, or even the volume
            ' serial, from the end.
            If Len(strKey) > 150 Then
                strKey = Left(strKey, 150)
            End If
            ComputerKey = strKey
        End Function
        ''' <summary>
        ''' The hardware queries run here once. ComputerKey later reuses these field values and does
        ''' not query again.
        ''' </summary>
        Friend Sub New(strProductID As String)
            Me.ProductID = strProductID
            MacAddress = GetMacAddress()
            VolSerial = GetVolSerial()
            CPUID = GetProcessorId()
        End Sub
    End Class

    ''' <summary>
    ''' Holds every license value loaded from the file or set by InternallyActivate. The outer class
    ''' replaces the whole instance on each ReadRegistrationFile, so anything set through the
    ''' pass-through properties lasts only until the next reload.
    ''' </summary>
    Private Class MyManagerClass

        ''' <summary>
        ''' 0 converts to False under the language's numeric-to-Boolean rules.
        ''' </summary>
        Friend blnInternallyActivated As Boolean = 0

        Public dtLastAuthenticated As Date
        Public enLicenseType As EHLF_FileTypeEnum = EHLF_FileTypeEnum.EHLF_Unregistered
        Public m_DevLicenseCount As Long
        Public m_dtLicenseExpires As Date
        Public m_MyComputerName As String = ""
        Public m_MyProductID As String = ""
        Public blnFileOpened As Boolean = False
        Public blnIsDemo As Boolean = True
        Public blnIsRegistered As Boolean = False
        Public m_RegistrationType As String = New String("")
        Public m_RegistrationDate As String = New String("")
        Public m_ProductID As String = New String("")
        Public m_CustomerID As String = New String("")
        Public m_CustomerName As String = New String("")
        Public m_ContactAddress As String = New String("")
        Public m_ContactPhone As String = New String("")
        Public m_ContactFax As String = New String("")
        Public m_AccountNumber As String = New String("")
        Public m_ContactName As String = New String("")
        Public m_ContactEmail As String = New String("")
        Public m_Notes As String = New String("")
        Public m_ErrorMessage As String = New String("")
        Public m_CreatedDate As String = New String("")
        Public strAuthAccountNumber As String = ""
        Public strAuthCustomerID As String = ""
        Public strAuthPassword As String = ""
        Public strAuthComment As String = ""
        Public nAuthToolkitLicenses As Long = 0
        Public nAuthRuntimeKeys As Long = 0
        Public nAuthRuntimeGranted As Long = 0
        Public strApplicationName As String = ""
        Public blnAuthenticated As Boolean = False
        ''' <summary>
        ''' Returns True only when blnAuthenticated is set, the last authentication is at most two
        ''' minutes old, and both the account number and the password match without regard to case.
        ''' </summary>
        Public Function IsAuthenticated(AcctNumber As String, AcctPassword As String) As Boolean
            IsAuthenticated = False
            If DateDiff(DateInterval.Minute, dtLastAuthenticated, Date.Now) <= 2 AndAlso blnAuthenticated Then
                ' A wrong account or password within the time window also clears blnAuthenticated,
                ' so a later correct attempt fails until authentication is set again.
                If AcctNumber.ToUpper = strAuthAccountNumber.ToUpper And AcctPassword.ToUpper = strAuthPassword.ToUpper Then
                    IsAuthenticated = True
                Else
                    blnAuthenticated = False
                End If
            End If
        End Function

        ''' <summary>
        ''' The last authentication date starts a day in the past, which keeps IsAuthenticated
        ''' False. The expiry starts a year in the past, so Expired reports True until a license is
        ''' loaded.
        ''' </summary>
        Public Sub New()
            dtLastAuthenticated = DateAdd(DateInterval.Day, -1, Date.Now)
            m_dtLicenseExpires = DateAdd(DateInterval.Year, -1, Date.Now)
            m_RegistrationType = "UNREGISTERED"
            m_ErrorMessage = ""
        End Sub
    End Class

    ''' <summary>
    ''' The license kind reported by LicenseFileType and TestRegistrationFile. Error is -1; the
    ''' others run from 0 up to Unregistered at 4.
    ''' </summary>
    Friend Enum EHLF_FileTypeEnum
        EHLF_Error = -1
        EHLF_Development = 0
        EHLF_Demo = 1
        EHLF_Runtime = 2
        EHLF_ActiveX = 3
        EHLF_Unregistered = 4
    End Enum
    Private _CLIENT_PROC_URL As String = "https://www.vendor.example/Secure/RSM/RSM_CPLegacy.asp?ACTION=GETREGKEY"
    Friend Property CLIENT_PROC_URL As String
        Get
            Return _CLIENT_PROC_URL
        End Get
        Set(value As String)
            _CLIENT_PROC_URL = value
        End Set
    End Property
    ''' <summary>
    ''' The phrase used by every XOR encrypt and decrypt in this class. License files written under
    ''' one phrase cannot be read under another.
    ''' </summary>
    Private _EHREGISTRATIONKEY As String = "YOUR_REGISTRATION_KEY"
    Friend Property EHREGISTRATIONKEY As String
        Get
            Return _EHREGISTRATIONKEY
        End Get
        Set(value As String)
            _EHREGISTRATIONKEY = value
        End Set
    End Property
    Private _MyComputerKey As String = ""
    ''' <summary>
    ''' Set by ReadRegistrationFile when the decrypted PRODUCTID or COMPUTERKEY does not match this
    ''' machine. Each reload clears it first.
    ''' </summary>
    Private _LicenseIsInvalidForThisComputer As Boolean = False
    ''' <summary>
    ''' The COMPUTERKEY attribute from the last license read. An empty value skips the hardware
    ''' check.
    ''' </summary>
    Private _LicenseComputerKey As String = ""
    Private _LicenseProductID As String = ""
    Friend Property LicenseIsInvalidForThisComputer As Boolean
        Get
            Return _LicenseIsInvalidForThisComputer
        End Get
        Set(value As Boolean)
            _LicenseIsInvalidForThisComputer = value
        End Set
    End Property
    Friend Property LicenseComputerKey As String
        Get
            Return _LicenseComputerKey
        End Get
        Set(value As String)
            _LicenseComputerKey = value
        End Set
    End Property
    Friend Property LicenseProductID As String
        Get
            Return _LicenseProductID
        End Get
        Set(value As String)
            _LicenseProductID = value
        End Set
    End Property

    ''' <summary>
    ''' Passes when the license carries no computer key. Otherwise IsThisMyComputerKey compares the
    ''' key with this machine's key.
    ''' </summary>
    Friend Function ValidateComputerKeys() As Boolean
        Try
            If Len(LicenseComputerKey) = 0 Then Return True
            Return IsThisMyComputerKey(LicenseComputerKey)
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Splits both keys on "." and compares the computer name part and the product ID part without
    ''' regard to case; the remaining parts are not compared. It clears errors first, so a match
    ''' leaves LastError empty.
    ''' </summary>
    Friend Function IsThisMyComputerKey(sComputerKey As String) As Boolean
        Try
            Dim sMyComponents() As String = Split(MyComputerKey, ".")
            Dim sTheirComponents() As String = Split(sComputerKey, ".")
            Dim intMatchCount As Integer = 0
            Dim intPCSearchOffset As Integer = 0
            Dim intUSSearchOffset As Integer = 0
            Dim strWorkString As String = ""
            ClearErrors()
            ' A key with fewer than two parts makes this index throw, and the catch returns False
            ' without setting an error message.
            If sMyComponents(0).ToUpper <> sTheirComponents(0).ToUpper Then
                SetError("Invalid computer name")
                Return False
            End If
            If sMyComponents(1).ToUpper <> sTheirComponents(1).ToUpper Then
                SetError("Invalid product ID")
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Breaks a computer key into named entries for display: 0 selects this machine's key and any
    ''' other value selects the license's key. An empty key gives an empty list, and any parsing
    ''' failure also gives an empty list.
    ''' </summary>
    Friend Function GetComputerKeySortedList(Optional ByVal intWhichOne As Integer = 0) As SortedList
        Try
            Dim rslt As New SortedList
            Dim strKey As String = ""
            If intWhichOne = 0 Then
                strKey = MyComputerKey
            Else
                strKey = LicenseComputerKey
            End If
            If Len(strKey) = 0 Then Return rslt
            Dim vList() As String = Split(strKey, ".")
            ' Parts 0 to 3 must exist; a key with fewer than four parts throws and ends in the
            ' empty list from the catch.
            rslt.Add("COMPUTERNAME", vList(0))
            rslt.Add("PRODUCTID", vList(1))
            Dim x As Integer = 0
            Dim intCount As Integer = 1
            ' Backwards compat. List(2) should be components delimited by "|" It's a list of MAC Addresses 
            Dim sMacArray() As String = Split(vList(2), "|")
            intCount = 1
            ' Keys are plain strings, so "MACADDRESS 10" sorts before "MACADDRESS 2" in the
            ' SortedList. The counter only advances on non-blank entries, which keeps the keys
            ' unique.
            For x = 0 To UBound(sMacArray)
                If Len(sMacArray(x).Trim) > 0 Then rslt.Add("MACADDRESS " & intCount.ToString, sMacArray(x)) : intCount = intCount + 1
            Next
            ' LIst()(3) should be delimited by " " and is a list of VolumeSerial numbers
            sMacArray = Split(vList(3), " ")
            intCount = 1
            For x = 0 To UBound(sMacArray)
                If Len(sMacArray(x).Trim) > 0 Then rslt.Add("VOLSERIAL " & intCount.ToString, sMacArray(x)) : intCount = intCount + 1
            Next
            ' LIst()(4) should be delimited by " "and is a list of processor IDs
            If UBound(vList) >= 4 Then sMacArray = Split(vList(4), " ") Else sMacArray = New String() {}
            intCount = 1
            For x = 0 To UBound(sMacArray)
                If Len(sMacArray(x).Trim) > 0 Then rslt.Add("CPU " & intCount.ToString, sMacArray(x)) : intCount = intCount + 1
            Next

            Return rslt
        Catch ex As Exception
            Return New SortedList
        End Try
    End Function
    ''' <summary>
    ''' Computed once, on first use, from a new MyComputerInfo, and cached for the life of this
    ''' object. Replacing MyManager does not reset it.
    ''' </summary>
    Friend ReadOnly Property MyComputerKey As String
        Get
            If Len(_MyComputerKey) = 0 Then
                ' Formulate Key
                Dim info As New MyComputerInfo(ProductID)
                _MyComputerKey = info.ComputerKey
            End If
            Return _MyComputerKey
        End Get
    End Property
    Private _HTTPREGISTRATIONKEY = "YOUR_HTTP_REGISTRATION_KEY"
    Friend Property HTTPREGISTRATIONKEY
        Get
            Return _HTTPREGISTRATIONKEY
        End Get
        Set(value)
            _HTTPREGISTRATIONKEY = value
        End Set
    End Property
    Private _LicenseFileName As String = ""
    ''' <summary>
    ''' Must be set before ReadRegistrationFile or Refresh; FileName returns this value and the
    ''' reader opens it.
    ''' </summary>
    Friend Property LicenseFileName As String
        Get
            Return _LicenseFileName
        End Get
        Set(value As String)
            _LicenseFileName = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to the running application's product name. It is used in the missing-file message
    ''' and in the APPNAME attribute written by SaveRuntimeFile.
    ''' </summary>
    Private _conProductName As String = My.Application.Info.ProductName
    Friend Property conProductName As String
        Get
            Return _conProductName
        End Get
        Set(value As String)
            _conProductName = value
        End Set
    End Property
    Private _conProductCodeBase As String = PRODUCTNAMESTRING
    Friend Property conProductCodeBase As String
        Get
            Return _conProductCodeBase
        End Get
        Set(value As String)
            _conProductCodeBase = value
        End Set
    End Property

    ''' <summary>
    ''' Raised by SetError each time it receives a non-empty message.
    ''' </summary>
    Public Event GeneralErrorEvent()
    Friend Event ProgressEvent(sMessage As String)
    ''' <summary>
    ''' The license document opened by ReadRegistrationFile. It is reset to Nothing on every failure
    ''' path, which makes EncryptedBits return an empty string.
    ''' </summary>
    Private myXML As HTXML
    Private m_MyComputerName As String = My.Computer.Name.ToString
    Private m_bIsError As Boolean = False
    Private m_sLastError As String = ""
    '***************************
    ' Constructor
    Private MyManager As New MyManagerClass
    Friend blnOpenedByVendor As Boolean = True

    Public Sub New()
        MyManager = New MyManagerClass
    End Sub

    ''' <summary>
    ''' Undoes the file-payload encoding: it XOR-decrypts the current root text with the
    ''' registration phrase, then Base64-decodes the result. On an exception it returns the raw text
    ''' unchanged.
    ''' </summary>
    Friend Function DecryptKeyFromLicense() As String
        Try
            Dim strTemp As String = EncryptedBits
            Dim phrase As String = EHREGISTRATIONKEY

            strTemp = EHSimDeCrypt(strTemp, phrase)
            strTemp = PUB_DecodeBase64(strTemp).StringOut
            Return strTemp
        Catch ex As Exception
            Return EncryptedBits
        End Try
    End Function
    ''' <summary>
    ''' XOR-encrypts with the registration phrase only, with no Base64 step. DecryptKeyFromServer is
    ''' its inverse.
    ''' </summary>
    Friend Function EncryptKeyForServer(strServerKey As String) As String
        Try
            Dim strTemp As String = strServerKey
            Dim phrase As String = EHREGISTRATIONKEY
            strTemp = EHSimEncrypt(strTemp, phrase)
            Return strTemp
        Catch ex As Exception
            SetError(ex.Message)
            Return ""
        End Try
    End Function
    Friend Function DecryptKeyFromServer(strServerKey As String) As String
        Try
            Dim strTemp As String = strServerKey
            Dim phrase As String = EHREGISTRATIONKEY
            strTemp = EHSimDeCrypt(strTemp, phrase)
            Return strTemp
        Catch ex As Exception
            Return strServerKey
        End Try
    End Function
    ''' <summary>
    ''' Returns the root element text of whatever myXML currently holds, or an empty string when
    ''' nothing is loaded or the read fails.
    ''' </summary>
    Friend ReadOnly Property EncryptedBits As String
        Get
            Try
                If myXML IsNot Nothing Then
                    Return myXML.GetRootElement.InnerText
                End If
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Marks the license as a registered runtime license, expiring ten years from now, without
    ''' reading any file. The next ReadRegistrationFile replaces MyManager and drops this state.
    ''' </summary>
    Friend Function InternallyActivate() As Boolean
        Try
            With MyManager
                .blnInternallyActivated = True
                .blnIsDemo = False
                .blnIsRegistered = True
                .enLicenseType = EHLF_FileTypeEnum.EHLF_Runtime
                .m_AccountNumber = "00000000"
                .m_ContactAddress = "100 Example Street"
                .m_ContactName = "Example Software Ltd"
                .m_DevLicenseCount = 1
                .m_dtLicenseExpires = DateAdd(DateInterval.Year, 10, Date.Now)
                .m_CustomerID = "support@vendor.example"
                .m_CustomerName = "UltraPort HL7 Router"
                .m_MyComputerName = My.Computer.Name.ToString
                .m_Notes = "Visit www.vendor.example/CymeTia for more information"
            End With
            Return True
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only InternallyActivate sets this flag, and a reload clears it with the rest of MyManager.
    ''' </summary>
    Friend Property InternallyActivated As Boolean
        Get
            Return MyManager.blnInternallyActivated
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' This property and the ones below only pass through to MyManager fields. A value written
    ''' through them is lost when ReadRegistrationFile replaces MyManager.
    ''' </summary>
    Friend Property Notes As String
        Get
            Dim rslt As String = MyManager.m_Notes
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_Notes = value
            End With
        End Set
    End Property

    ' *************************************
    ' Properties
    Friend Property ContactEmail As String
        Get
            Dim rslt As String = MyManager.m_ContactEmail
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_ContactEmail = value
            End With
        End Set
    End Property

    Friend Property ContactName As String
        Get
            Dim rslt As String = MyManager.m_ContactName
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_ContactName = value
            End With
        End Set
    End Property

    Friend Property ContactFax As String
        Get
            Dim rslt As String = MyManager.m_ContactFax
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_ContactFax = value
            End With
        End Set
    End Property

    Friend Property ContactPhone As String
        Get
            Dim rslt As String = MyManager.m_ContactPhone
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_ContactPhone = value
            End With
        End Set
    End Property

    Friend Property ContactAddress As String
        Get
            Dim rslt As String = MyManager.m_ContactAddress
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_ContactAddress = value
            End With
        End Set
    End Property

    Friend Property CustomerName As String
        Get
            Dim rslt As String = MyManager.m_CustomerName
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_CustomerName = value
            End With
        End Set
    End Property

    Friend Property AccountNumber As String
        Get
            Dim rslt As String = MyManager.m_AccountNumber
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_AccountNumber = value
            End With
        End Set
    End Property

    Friend Property CustomerID As String
        Get
            Dim rslt As String = MyManager.m_CustomerID
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_CustomerID = value
            End With
        End Set
    End Property

    ''' <summary>
    ''' IsDeveloperLicense compares this count with 999. ReadRegistrationFile fills it from the
    ''' DEVLICENSECOUNT attribute, with "0" as the default.
    ''' </summary>
    Friend Property DevLicenseCount As Long
        Get
            Dim rslt As Long = MyManager.m_DevLicenseCount
            Return rslt
        End Get
        Set(value As Long)
            With MyManager
                .m_DevLicenseCount = value
            End With
        End Set
    End Property

    Friend Property RegistrationDate As String
        Get
            Dim rslt As String = MyManager.m_RegistrationDate
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_RegistrationDate = value
            End With
        End Set
    End Property

    ''' <summary>
    ''' ReadRegistrationFile sets this to "DEMO" or "RUNTIME"; a new manager starts as
    ''' "UNREGISTERED".
    ''' </summary>
    Friend Property RegistrationType As String
        Get
            Dim rslt As String = MyManager.m_RegistrationType
            Return rslt
        End Get
        Set(value As String)
            With MyManager
                .m_RegistrationType = value
            End With
        End Set
    End Property

    Friend ReadOnly Property LicenseAppName As String
        Get
            Return MyManager.strApplicationName
        End Get
    End Property

    ''' <summary>
    ''' Unregistered before a successful load, Demo or Runtime after one, and Error after an
    ''' exception while reading.
    ''' </summary>
    Friend ReadOnly Property LicenseFileType As EHLF_FileTypeEnum
        Get
            Dim rslt As EHLF_FileTypeEnum
            rslt = MyManager.enLicenseType
            Return rslt
        End Get
    End Property

    ''' <summary>
    ''' Checks a candidate license file without touching the loaded license: the fields go into a
    ''' local TestManager that is thrown away. It returns Demo or Development for a good file,
    ''' Unregistered for a product mismatch or unparsable payload, and Error for anything else.
    ''' </summary>
    Friend Function TestRegistrationFile(strFileName As String) As EHLF_FileTypeEnum
        Dim strProductID As String = ""
        Dim strLicenseFileName As String = ""
        Dim TestManager As New MyManagerClass
        Dim TestXML As HTXML
        Dim TestRoot As XmlNode
        Dim strWorkText As String = ""
        Dim strPhrase As String = ""
        Dim blnCheckedDemo As Boolean = True
        Dim dblDate As Long

        Dim enResult As EHLF_FileTypeEnum = EHLF_FileTypeEnum.EHLF_Error
        TestRegistrationFile = EHLF_FileTypeEnum.EHLF_Error
        Try
            ' Open file
            If IsFile(strFileName) = False Then SetError("File not found") : Exit Function
            strProductID = GetFileTitle(strFileName).ToUpper
            ' The file title must be the product ID plus ".UPNPD.LIC" in any case; for example, ID
            ' "43454-44648-47494-B4A4D" needs "43454-44648-47494-B4A4D.upnpd.lic".
            If strProductID <> (ProductID.ToString.ToUpper & ".UPNPD.LIC") Then SetError("Invalid license file name: " & GetFileTitle(strFileName)) : Exit Function
            strLicenseFileName = strFileName
            TestXML = New HTXML(New UltraPortHL7Controller(ModInternalUseOnly.ACTIVATIONHANDLE))
            With TestXML
                If .OpenFromFile(strLicenseFileName, True) = False Then SetError("Invalid License File: " & FileName) : Exit Function
                TestRoot = .GetRootElement
                If strProductID = ProductID.ToString.ToUpper & ".UPNPD.LIC" Then
                    If UCase(TestRoot.Name) <> PRODUCTNAMESTRING Then SetError("Invalid License File: " & strLicenseFileName) : Exit Function
                    ' A root without APPTYPE counts as a demo; any other value is treated as a
                    ' development license.
                    If .GetAttribute(TestRoot, "APPTYPE", "DEMO").ToUpper = "DEMO" Then
                        enResult = EHLF_FileTypeEnum.EHLF_Demo
                        blnCheckedDemo = True
                        strPhrase = EHREGISTRATIONKEY
                    Else
                        enResult = EHLF_FileTypeEnum.EHLF_Development
                        strPhrase = EHREGISTRATIONKEY
                        blnCheckedDemo = False
                    End If
                End If
            End With

            Dim strData As String = ""
            With TestXML
                strData = TestRoot.InnerText

                ' Unlike ReadRegistrationFile, this step decrypts only and does no Base64 decoding
                ' before parsing the payload.
                strData = EHSimDeCrypt(strData, strPhrase)
                If .OpenFromString(strData) = False Then enResult = EHLF_FileTypeEnum.EHLF_Unregistered : SetError("Invalid License File: " & FileName) : Return enResult
                TestRoot = .GetRootElement
                ' A payload made for another machine's product ID is rejected as Unregistered.
                If .GetAttribute(TestRoot, "PRODUCTID", "") <> ProductID Then
                    enResult = EHLF_FileTypeEnum.EHLF_Unregistered
                    SetError("The license file is not valid for this computer!")
                    Return enResult
                End If
            End With

            With TestManager
                .blnIsDemo = blnCheckedDemo
                If blnCheckedDemo = True Then
                    ' EXPIRES is a whole number of days added to DateSerial(2000, 1, 1); the
                    ' default of 1 gives a date long past, so such a demo reads as expired. Text
                    ' that is not numeric throws and ends as Error.
                    dblDate = TestXML.GetAttribute(TestRoot, "EXPIRES", "1")
                    .m_dtLicenseExpires = DateAdd(DateInterval.Day, dblDate, DateSerial(2000, 1, 1))
                Else
                    .m_dtLicenseExpires = DateAdd(DateInterval.Year, 10, Date.Now)
                End If
                .m_AccountNumber = TestXML.GetAttribute(TestRoot, "ACCOUNTNUMBER", "")
                .m_ContactEmail = TestXML.GetAttribute(TestRoot, "CONTACTEMAIL", "")
                .m_ContactName = TestXML.GetAttribute(TestRoot, "CONTACTNAME", "")
                .m_CreatedDate = TestXML.GetAttribute(TestRoot, "CREATEDDATE", "")
                .m_ContactAddress = TestXML.GetAttribute(TestRoot, "CONTACTADDRESS", "")
                .m_CustomerID = TestXML.GetAttribute(TestRoot, "CUSTOMERID", "")
                .m_CustomerName = TestXML.GetAttribute(TestRoot, "CUSTOMERNAME", "")
                .m_DevLicenseCount = TestXML.GetAttribute(TestRoot, "DEVLICENSECOUNT", "0")
                .m_ContactPhone = TestXML.GetAttribute(TestRoot, "CONTACTPHONE", "")
                .m_ContactFax = TestXML.GetAttribute(TestRoot, "CONTACTFAX", "")
            End With
            Return enResult
        Catch ex As Exception
            SetError("System Error")
            enResult = EHLF_FileTypeEnum.EHLF_Error
            Return enResult
        End Try
    End Function
    ''' <summary>
    ''' Builds the message shown when the license file is missing, naming the folder and the file
    ''' name that ProductID requires.
    ''' </summary>
    Private Function NoFileErrorMessage() As String
        Dim strError As String = "A valid license file was not found in the folder " & SQuote(ApplicationPath) & ". For the " & ProductName & " to function it must first be registered for this computer. The license file name will  be [" & ProductID & ".upnpd.lic]. Refer to the product documentation or contact support for " & "more information."
        Return strError
    End Function
    ''' <summary>
    ''' Takes a pasted activation key, removes surrounding whitespace, carriage returns, line feeds
    ''' and tabs, and XOR-decrypts it. If the result parses as XML, it is saved as this product's
    ''' license file and then loaded.
    ''' </summary>
    Public Function ImportActivationKey(strActivationKey) As Boolean
        Dim strKey As String = ""
        Dim strData As String = ""
        Dim strLicenseCode As String = ""
        ImportActivationKey = False
        Try
            strData = strActivationKey
            If strData.Length = 0 Then SetError("Invalid Activation Key") : Exit Function
            strData = strData.Trim()
            ' Keys pasted across several lines would otherwise break the two-character hex pairs
            ' that EHSimDeCrypt reads.
            strData = strData.Replace(vbCr, "")
            strData = strData.Replace(vbLf, "")
            strData = strData.Replace(vbTab, "")
            Dim myNewXML As New HTXML
            strKey = EHREGISTRATIONKEY
            strLicenseCode = EHSimDeCrypt(strData, strKey)

            With myNewXML
                ' The decrypted text must itself be the outer license document, because
                ' ReadRegistrationFile later decrypts and decodes that document's root text again.
                If .OpenFromString(strLicenseCode) = True Then
                    ' Have a valid xml doc in the string 
                    If .Save(ApplicationPath() & ProductID & ".upnpd.lic", True) = False Then
                        SetError("Error saving license file " & ApplicationPath() & ProductID & ".upnpd.lic")
                        Exit Function
                    Else
                        ' Key is saved! reload it and return 
                        ImportActivationKey = ReadRegistrationFile()
                        Exit Function
                    End If
                Else
                    SetError("Error opening license file: " & ApplicationPath() & ProductID & ".upnpd.lic")
                    Return False
                End If
            End With
        Catch ex As Exception
            SetError("System Error")
            Return False
        End Try
    End Function
    Public ReadOnly Property IsRegistered As Boolean
        Get
            Dim rslt As Boolean = MyManager.blnIsRegistered
            Return rslt
        End Get
    End Property
    ''' <summary>
    ''' These setters change MyManager directly; the next reload overwrites them.
    ''' </summary>
    Friend Sub SetRegistered(value As Boolean)
        MyManager.blnIsRegistered = value
    End Sub
    Friend Sub SetDemo(value As Boolean)
        MyManager.blnIsDemo = value
    End Sub
    Friend Sub SetRegistrationError(value As String)
        MyManager.m_ErrorMessage = value
    End Sub
    Public ReadOnly Property RegistrationErrorMessage
        Get
            ' Return most recent registration error, if any
            RegistrationErrorMessage = MyManager.m_ErrorMessage
        End Get
    End Property

    Public ReadOnly Property IsDeveloperLicense() As Boolean
        Get
            ' Return true if license has a DevLicenseCount = 999
            Try
                ' A count of 999 alone is not enough: the license must also be registered and not
                ' a demo.
                If DevLicenseCount = 999 AndAlso IsDemo = False AndAlso IsRegistered = True Then
                    IsDeveloperLicense = True
                Else
                    IsDeveloperLicense = False
                End If
            Catch ex As Exception
                SetError(ex.Message)
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Professional is whatever remains: registered, not a demo, and not a developer license.
    ''' </summary>
    Public ReadOnly Property IsProfessional() As Boolean
        Get
            ' Return true if license is for Professional Version
            If Not MyManager.blnIsRegistered Then
                IsProfessional = False
            ElseIf IsDemo = True Then
                IsProfessional = False
            ElseIf IsDeveloperLicense Then
                IsProfessional = False
            Else
                IsProfessional = True
            End If


        End Get
    End Property
    Public ReadOnly Property IsDemo As Boolean
        Get
            ' Returns True If License File Is Unregistered Or Registered As A Demo
            With MyManager
                If .blnIsRegistered = False Then
                    IsDemo = True
                Else
                    IsDemo = .blnIsDemo
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' The same test as IsProfessional but without excluding developer licenses.
    ''' </summary>
    Public ReadOnly Property IsRuntime
        Get
            ' Returns True If Registration Is Runtime (ie., Registered And Not Demo)
            With MyManager
                If .blnIsRegistered = False Then
                    IsRuntime = False
                Else
                    If .blnIsDemo = True Then
                        IsRuntime = False
                    Else
                        IsRuntime = True
                    End If
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Returns ReadRegistrationFile's Boolean result, or False if it throws.
    ''' </summary>
    Public Function Refresh()
        ' Force Reload Of Registration Settings From Registration File
        Try
            Return ReadRegistrationFile()
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewraps the encrypted KEY attribute from a server XML reply into the license-file format and
    ''' writes it next to the application. The result is the exact inverse of ReadRegistrationFile's
    ''' decrypt-then-decode step.
    ''' </summary>
    Friend Function SaveRuntimeFile(strXML As String, Optional strDemo As String = "DEMO") As Boolean
        ' Return True If Function Was Successfull
        Try
            Dim myNewXML As New HTXML
            Dim myRoot As XmlNode
            Dim strActKey As String
            Dim strFileName As String
            Dim strPhrase As String = ""
            With myNewXML
                If .OpenFromString(strXML) = False Then SetError("Error opening xml.") : Return False
                Dim strTemp As String
                myRoot = .GetRootElement
                strActKey = .GetAttribute(myRoot, "KEY", "")
                If strActKey.Length = 0 Then SetError("Invalid XML (No Activation Key)") : Return False
                ' The three accepted type strings all select the same phrase; any other string is
                ' rejected before anything is decrypted.
                If strDemo = "DEVELOPMENT" Then
                    strPhrase = EHREGISTRATIONKEY ' for now, same to both
                ElseIf strDemo = "DEMO" Then
                    strPhrase = EHREGISTRATIONKEY
                ElseIf strDemo = "RUNTIME" Then
                    strPhrase = EHREGISTRATIONKEY
                Else
                    SetError("Invalid license type: " & strDemo)
                    Return False
                End If
                ' Decrypting the server key, Base64-encoding it, then encrypting it again produces
                ' the root text that ReadRegistrationFile decrypts and then Base64-decodes.
                strActKey = EHSimDeCrypt(strActKey, strPhrase)
                strActKey = PUB_EncodeBase64(strActKey).StringOut
                strActKey = EHSimEncrypt(strActKey, strPhrase)
                ' Only the DEVELOPMENT type reaches the save; DEMO and RUNTIME return False with
                ' an error after the rewrap.
                If strDemo = "DEVELOPMENT" Then
                    ' Save as license file
                    strTemp = "<ALRARIX></ALRARIX>"
                    .OpenFromString(strTemp)
                    myRoot = .GetRootElement
                    .SetAttribute(myRoot, "APPNAME", ProductName)
                    myRoot.InnerText = strActKey
                    strFileName = ApplicationPath() & ProductID & ".upnpd.lic"
                    If .Save(strFileName, True) = False Then
                        SetError("Error saving runtime file: " & strFileName)
                        Return False
                    End If
                Else
                    SetError("Error saving runtime file")
                    Return False
                End If
                SaveRuntimeFile = True
            End With
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' XORs each character of the input with the key character at the same position, with the key
    ''' repeating, and appends each result in hex. For example, input "a" (97) with key "K" (75)
    ''' gives 42, written as "2A".
    ''' </summary>
    Public Function EHSimEncrypt(strIN, strKey)
        Dim inChar, phraseChar
        Dim inAsc, phraseAsc, sumAsc
        Dim i, j, k: k = strKey.ToString.length
        Dim hexTable As String, sumHex: hexTable = "" : sumHex = 1
        j = 0
        For i = 1 To strIN.length
            j = j + 1
            If j > k Then j = 1
            ' Convert.ToByte throws for a character above 255, and this method has no handler, so
            ' the exception reaches the caller. An empty key also throws here.
            phraseChar = Convert.ToByte(CStr(strKey.Substring(j - 1, 1))(0))
            sumAsc = Convert.ToByte((strIN.ToString.Substring(i - 1, 1)(0))) Xor phraseChar
            hexTable = hexTable & Hex(sumAsc)
            sumHex = sumHex + 2
        Next
        EHSimEncrypt = hexTable
    End Function

    ''' <summary>
    ''' Reads the input two hex digits at a time and XORs each byte with the repeating key,
    ''' reversing EHSimEncrypt. For example, "2A" (42) with key "K" (75) gives 97, which is "a".
    ''' </summary>
    Public Function EHSimDeCrypt(ByVal strIN As String, ByVal strKey As String)
        Dim thisResult As String = ""
        Dim inChar As Long
        Dim phraseChar As Byte
        Dim outChar, i, j, k, sumHex
        Try
            thisResult = ""
            inChar = 0
            j = strKey.Length
            sumHex = 1
            For i = 1 To strIN.Length Step 2
                inChar = inChar + 1
                If inChar > j Then inChar = 1
                ' An odd-length input makes the last Substring throw, and any non-hex pair makes
                ' CLng throw. Both land in the catch, which returns an empty string.
                Dim inChar2 As Long = CLng("&H" & strIN.Substring(i - 1, 2))
                phraseChar = Convert.ToByte(strKey.Substring(inChar - 1, 1)(0))
                outChar = Convert.ToChar(inChar2 Xor phraseChar)
                thisResult = thisResult & outChar
                sumHex = sumHex + 1
            Next
            ' Pads the result with spaces up to half the input length.
            If thisResult.Length < strIN.Length / 2 Then thisResult = thisResult.PadRight(CInt(strIN.Length / 2), " ")
            EHSimDeCrypt = thisResult
        Catch ex As Exception
            EHSimDeCrypt = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns StringOut as the Base64 text of the input; empty input returns empty output marked
    ''' successful. A failure fills sLastError, sets nErrorNumber to 999 and sets Success to False.
    ''' </summary>
    Public Function PUB_EncodeBase64(strText As String) As EHStringManagerType
        Dim retValue As New EHStringManagerType
        retValue.StringIN = ""
        retValue.StringOut = ""
        retValue.nErrorNumber = 0
        retValue.Success = True
        If (strText.Length = 0) Then
            PUB_EncodeBase64 = retValue
            Exit Function
        End If
        Try
            Dim TextBytes As Byte() = New Byte(strText.Length) {}
            retValue.StringIN = strText
            ' Encoding.Default is the system's active code page, so text encoded on one machine
            ' decodes correctly only where the code page matches.
            TextBytes = Encoding.Default.GetBytes(strText)
            retValue.StringOut = Convert.ToBase64String(TextBytes)
            retValue.Success = True
            PUB_EncodeBase64 = retValue
            Exit Function
        Catch ex As Exception
            retValue.sLastError = ex.Message
            retValue.nErrorNumber = 999
            retValue.Success = False
            PUB_EncodeBase64 = retValue
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' The reverse of PUB_EncodeBase64, using the same Encoding.Default.
    ''' </summary>
    Public Function PUB_DecodeBase64(strText As String) As EHStringManagerType
        Dim retValue As New EHStringManagerType
        retValue.StringIN = ""
        retValue.StringOut = ""
        retValue.sLastError = ""
        retValue.nErrorNumber = 0
        retValue.Success = True
        If (strText.Length = 0) Then
            PUB_DecodeBase64 = retValue
            Exit Function
        End If

        Try
            retValue.StringIN = strText
            Dim TextBytes As Byte() = Convert.FromBase64String(strText)
            retValue.StringOut = Encoding.Default.GetString(TextBytes)
            retValue.Success = True
            PUB_DecodeBase64 = retValue
            Exit Function
        Catch ex As Exception
            ' Text that is not valid Base64 is handed back unchanged as StringOut with Success
            ' False; nErrorNumber stays 0 on this path.
            retValue.StringIN = strText
            retValue.StringOut = strText
            retValue.Success = False
            PUB_DecodeBase64 = retValue
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Reverses MakeProductID: each two-digit hex pair, minus its 1-based position, gives one
    ''' character. For example, "43454-44648-47494-B4A4D" gives back "BCABCABCAC".
    ''' </summary>
    Friend Function ReadProductID(strProductID As String) As String
        ' Decode a product ID to local name of computer
        Dim strWork As String = ""
        Dim strPartOne As String = ""
        Dim strChar As String = ""
        Dim Pos As Long = 0
        Dim Hex(9) As String

        strWork = Replace(strProductID, "-", "")

        ' After the dashes are removed, the ID must have exactly 20 characters, or an empty string
        ' is returned with an error.
        Select Case Len(strWork)
            Case 20
            Case Else
                SetError("Invalid ProductID: " & strProductID)
                Return ""
        End Select
        ' Break out reversal Hex dumps for each character position
        Hex(0) = Left(strWork, 2)                        ' 1-2
        Hex(1) = Mid(strWork, 3, 2)                      ' 3-4
        Hex(2) = Mid(strWork, 5, 2)                      ' 5-6
        Hex(3) = Mid(strWork, 7, 2)                      ' 7-8
        Hex(4) = Mid(strWork, 9, 2)                      ' 9-10
        Hex(5) = Mid(strWork, 11, 2)                     ' 11-12
        Hex(6) = Mid(strWork, 13, 2)                     ' 13-14
        Hex(7) = Mid(strWork, 15, 2)                     ' 15-16
        Hex(8) = Mid(strWork, 17, 2)                     ' 17-18
        Hex(9) = Mid(strWork, 19, 2)                     ' 19-20
        ' Convert to readable
        strPartOne = ""
        For Pos = 1 To 10                               ' Do all computer name
            ' For position 1, pair "43" is 67, and 67 - 1 = 66 gives "B". For position 2, "45" is
            ' 69, and 69 - 2 = 67 gives "C".
            strChar = Chr(CLng("&H" & Hex(Pos - 1)) - Pos)
            strPartOne = strPartOne & strChar
        Next Pos
        ReadProductID = strPartOne
    End Function

    ''' <summary>
    ''' Loads the license named by FileName into a fresh MyManager and returns True on success. Each
    ''' failure sets LastError, copies it into the registration error message, clears myXML and
    ''' returns False, leaving the license unregistered.
    ''' </summary>
    Friend Function ReadRegistrationFile() As Boolean
        ' 6/5/2003
        ' Clear old structure
        LicenseIsInvalidForThisComputer = False
        LicenseProductID = ""
        Dim enResult As EHLF_FileTypeEnum = EHLF_FileTypeEnum.EHLF_Unregistered
        ReadRegistrationFile = False
        ' Replacing the manager also clears the cached ProductID and computer name, which are
        ' derived again on next use, and it clears InternallyActivate's state.
        MyManager = New MyManagerClass
        With MyManager
            .enLicenseType = enResult
        End With
        myXML = Nothing
        SetError("")
        ' Retreive Registration Information From Registration File Into Global Storage Constant Structure
        ' First, make sure we have a non zero length file name
        If FileName.ToString.Length = 0 Then SetError(NoFileErrorMessage) : MyManager.m_ErrorMessage = LastError : Exit Function
        Try
            Dim ThisXML As XmlNode
            Dim blnDemoFile As Boolean = True
            Dim strPhrase As String = ""
            Dim strData As String = ""
            Dim dblDate As Long
            ' Open file
            If IsFile(FileName) = False Then SetError(NoFileErrorMessage()) : MyManager.m_ErrorMessage = LastError : Exit Function
            myXML = New HTXML
            With myXML
                If .OpenFromFile(FileName, True) = False Then SetError("Invalid License File: " & FileName) : myXML = Nothing : MyManager.m_ErrorMessage = LastError : Exit Function
                ThisXML = .GetRootElement
            End With
            ' First thing we have to do is try to decrypt it.
            ' now we have a file opened- read Product ID and try decrypting it using license file
            ' In order to read it, we first have to decrypt it
            strPhrase = EHREGISTRATIONKEY
            strData = ""
            Dim ps As New EHStringManagerType
            strData = ThisXML.InnerText
            ' The root text is hex that XOR-decrypts to Base64, which decodes to the inner XML,
            ' mirroring SaveRuntimeFile's encoding.
            strData = EHSimDeCrypt(strData, strPhrase)
            ps = PUB_DecodeBase64(strData)
            If ps.nErrorNumber <> 0 Then SetError("Invalid License File (Decryption Error): " & FileName) : myXML = Nothing : MyManager.m_ErrorMessage = LastError : Exit Function
            strData = ps.StringOut
            ' Now try loading the XML
            With myXML
                ' If the Base64 step failed, StringOut still holds the XOR output, so the parse
                ' here is what rejects a corrupt payload.
                If .OpenFromString(strData) = False Then SetError("Invalid License File: " & FileName) : myXML = Nothing : MyManager.m_ErrorMessage = LastError : Exit Function
                ThisXML = .GetRootElement
                LicenseComputerKey = .GetAttribute(ThisXML, "COMPUTERKEY", "")
                LicenseProductID = .GetAttribute(ThisXML, "PRODUCTID", "")
                ' Both rejections below set LicenseIsInvalidForThisComputer, so a caller can tell
                ' them apart from a missing or corrupt file.
                If LicenseProductID <> ProductID Then LicenseIsInvalidForThisComputer = True : SetError("The license file is not valid for this computer!") : myXML = Nothing : MyManager.m_ErrorMessage = LastError : Exit Function
                ' With no COMPUTERKEY attribute this check passes; otherwise the computer name and
                ' product ID parts must match this machine.
                If ValidateComputerKeys() = False Then LicenseIsInvalidForThisComputer = True : SetError("The license file is not valid for this computer. Hardware profiles do not match! You may need to reactivate this license!") : myXML = Nothing : MyManager.m_ErrorMessage = LastError : Exit Function
                ' "True" or "False" text converts to Boolean under Option Strict Off; any other
                ' text throws and ends in the catch as Error.
                blnDemoFile = .GetAttribute(ThisXML, "DEMO", "False")
            End With

            With MyManager
                .blnIsDemo = blnDemoFile
                If blnDemoFile = True Then
                    ' Days counted from DateSerial(2000, 1, 1), as in TestRegistrationFile; the
                    ' second assignment gives the same date.
                    dblDate = myXML.GetAttribute(ThisXML, "EXPIRES", "1")
                    .m_RegistrationType = "DEMO"
                    .m_dtLicenseExpires = DateAdd(DateInterval.Day, dblDate, DateSerial(2000, 1, 1))
                    .m_dtLicenseExpires = DateSerial(2000, 1, 1).AddDays(dblDate)
                Else
                    .m_RegistrationType = "RUNTIME"
                    ' A runtime expiry is ten years from the moment of reading, so it moves
                    ' forward with every reload.
                    .m_dtLicenseExpires = DateAdd(DateInterval.Year, 10, Date.Now)
                End If
                .m_AccountNumber = myXML.GetAttribute(ThisXML, "ACCOUNTNUMBER", "")
                .m_ContactEmail = myXML.GetAttribute(ThisXML, "CONTACTEMAIL", "")
                .m_ContactName = myXML.GetAttribute(ThisXML, "CONTACTNAME", "")
                .m_CreatedDate = myXML.GetAttribute(ThisXML, "CREATEDDATE", "")
                .m_ContactAddress = myXML.GetAttribute(ThisXML, "CONTACTADDRESS", "")
                .m_CustomerID = myXML.GetAttribute(ThisXML, "CUSTOMERID", "")
                .m_CustomerName = myXML.GetAttribute(ThisXML, "CUSTOMERNAME", "")
                .m_DevLicenseCount = myXML.GetAttribute(ThisXML, "DEVLICENSECOUNT", "0")
                .m_ContactPhone = myXML.GetAttribute(ThisXML, "CONTACTPHONE", "")
                .m_ContactFax = myXML.GetAttribute(ThisXML, "CONTACTFAX", "")
                .m_RegistrationDate = myXML.GetAttribute(ThisXML, "REGISTRATIONDATE", "")
                .strApplicationName = myXML.GetAttribute(ThisXML, "APPLICATIONNAME", "Unknown")
            End With

            ' Reached only after every check has passed; the license type follows the demo flag.
            MyManager.blnIsRegistered = True
            If MyManager.blnIsDemo Then
                MyManager.enLicenseType = EHLF_FileTypeEnum.EHLF_Demo
            Else
                MyManager.enLicenseType = EHLF_FileTypeEnum.EHLF_Runtime
            End If

            MyManager.m_ErrorMessage = ""
            Return True
        Catch ex As Exception
            SetError(ex.Message)
            With MyManager
                .blnIsRegistered = False
                .blnIsDemo = True
                MyManager.enLicenseType = EHLF_FileTypeEnum.EHLF_Error
            End With
            myXML = Nothing
            MyManager.m_ErrorMessage = LastError
            Return False
        End Try
    End Function
    ' ********** REGISTRATION PROPERITES **********
    Public ReadOnly Property FileName As String     ' Returns current license file name
        Get
            Try
                Return LicenseFileName
            Catch ex As Exception
                SetError("")
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True when the expiry is now or earlier, which includes a fresh manager whose expiry starts a
    ''' year in the past.
    ''' </summary>
    Public ReadOnly Property Expired As Boolean
        ' Returns True If The Current Demo Registration Has Expired
        Get
            If MyManager.m_dtLicenseExpires <= Date.Now Then Expired = True Else Expired = False
        End Get
    End Property

    Friend Property ExpiresOn As Date
        Get
            Return MyManager.m_dtLicenseExpires
        End Get
        Set(value As Date)
            MyManager.m_dtLicenseExpires = value
        End Set
    End Property
    Friend Property OpenedByVendor As Boolean
        Get
            OpenedByVendor = blnOpenedByVendor
        End Get
        Set(value As Boolean)
            blnOpenedByVendor = value
        End Set
    End Property

    Public Function ClearErrors()
        SetError("")
        ClearErrors = True
    End Function

    Public ReadOnly Property LastError()
        Get
            LastError = m_sLastError
        End Get
    End Property

    Public ReadOnly Property IsError()
        Get
            IsError = m_bIsError
        End Get
    End Property

    ''' <summary>
    ''' An empty message clears IsError and raises no event; any other text sets IsError and raises
    ''' GeneralErrorEvent.
    ''' </summary>
    Friend Sub SetError(ByVal sError As String)
        m_sLastError = sError
        m_bIsError = (sError.Length <> 0)
        If m_bIsError Then
            RaiseEvent GeneralErrorEvent()
        End If
    End Sub
    ''' <summary>
    ''' Turns the computer name into ten characters and encodes each as hex of its character code
    ''' plus its position, giving 20 hex digits in four dashed groups of five. For example, "ABC"
    ''' becomes "BCABCABCAC", and that becomes "43454-44648-47494-B4A4D".
    ''' </summary>
    Friend Function MakeProductID() As String
        ' Compute A Character String To Use As Product ID
        ' Character String Is Based On Computer Name
        ' Returns in format 00000-00000-00000-00000
        Dim MyName As String
        MakeProductID = ""
        MyName = MyComputerName
        ' Repeats the whole name until there are at least ten characters, so "ABC" grows to
        ' "ABCABCABCABC".
        If Len(MyName) < 10 Then
            ' Pad Soft Computer Name To At Least 10 Characters
            Do Until Len(MyName) >= 10
                MyName = MyName & MyComputerName
            Loop
        ElseIf Len(MyName) > 10 Then
            ' Use Last 10
            MyName = Right(MyName, 10)
        End If
        ' The name's first and last characters are appended, and the last ten characters are kept;
        ' "ABCABCABCABC" + "AC" becomes "BCABCABCAC".
        MyName = MyName & Left(MyComputerName, 1) & Right(MyComputerName, 1)
        If Len(MyName) > 10 Then
            MyName = Right(MyName, 10)
        End If

        Dim HexString, KeyValue, ME_Name As String, x As Long

        ' Translate Into HexStructure
        HexString = ""
        For x = 1 To 10
            ME_Name = Mid(MyName, x, 1)
            ' Character "B" (66) at position 1 gives 67, which is "43"; character "C" (67) at
            ' position 10 gives 77, which is "4D".
            KeyValue = Hex(x + Asc(ME_Name))
            HexString = HexString & KeyValue
        Next x
        MakeProductID = Left(HexString, 5) & "-" & Mid(HexString, 6, 5) & "-" & Mid(HexString, 11, 5) & "-" & Right(HexString, 5)
    End Function
    Public ReadOnly Property ProductName As String
        Get
            Return conProductName
        End Get
    End Property
    ''' <summary>
    ''' Cached in MyManager, so it is derived again from the computer name after each
    ''' ReadRegistrationFile.
    ''' </summary>
    Public ReadOnly Property ProductID
        ' Returns ProductID Based On Local Computer Name.
        Get
            If MyManager.m_MyProductID.Length = 0 Then
                MyManager.m_MyProductID = MakeProductID
            End If
            Return MyManager.m_MyProductID
        End Get
    End Property
    Friend Function GenerateLicensePack() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Cached in MyManager like ProductID, and re-read from the system after a reload.
    ''' </summary>
    Friend ReadOnly Property MyComputerName As String
        ' Returns Local Computer Name
        Get
            If Len(MyManager.m_MyComputerName) = 0 Then
                MyManager.m_MyComputerName = My.Computer.Name.ToString
            End If
            Return MyManager.m_MyComputerName

        End Get
    End Property

End Class
