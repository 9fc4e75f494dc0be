' Shared helpers for string validation, conversion and file reading, used by the listener's
' licensing code. Most functions catch every exception and turn it into a neutral result: False,
' an empty string, Nothing, an empty list or a caller-chosen integer. Callers therefore test the
' return value instead of handling errors. ReadBase64FileToString fills the EHStringManagerType
' structure declared in modRegistration. ChunkAString runs SplitStringIntoChunks and then
' ConsolidateStringChunks. Apart from the constants and the document store path, no state is
' shared.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Reflection


Module ModLicenseSupport


    ''' <summary>
    ''' Characters rejected by StringIsFileNameSafe; the doubled quote at the end puts one literal
    ''' double-quote character into the set.
    ''' </summary>
    Public Const cNOTALLOWABLEPUNCTUATION As String = "*/<>\?:|"""
    Public Const USERACCESSFAILEDERRORCODE As Integer = 61854
    Public Const LICENSEFILEMISSINGERRORCODE As Integer = 61855
    Public Const USERREGISTRATIONFAILED As Integer = 61856
    Public Const LICENSEFILECORRUPTED As Integer = 61857

    ''' <summary>
    ''' Computed when the module is first used by appending the file name straight to
    ''' ApplicationPath(); no separator is added here, so that result has to end in one.
    ''' </summary>
    Public MyDocumentStoreFileName As String = ApplicationPath() & "UPListenerDocStore.dml"

    ''' <summary>
    ''' Wraps the VB Left function; any exception, such as one from a negative length, gives an
    ''' empty string instead.
    ''' </summary>
    Function VBLeft(strInput As String, intLength As Integer) As String
        Try
            Return Left(strInput, intLength)

        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as VBLeft, but for Right; the length arrives as a String and is converted
    ''' implicitly under Option Strict Off, so a non-numeric length lands in the catch and yields
    ''' "".
    ''' </summary>
    Function VBRight(strInput As String, intLength As String) As String
        Try
            Return Right(strInput, intLength)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Well-formedness is decided by the HL7 library's document loader; a False from OpenFromString
    ''' and any exception both give False.
    ''' </summary>
    Public Function StringIsWellFormedXML(strXML As String) As Boolean

        Try

            Dim oXML As New UltraPortHL7FW462.UltraPortHL7Controller.HL7Utilities
            Dim xmlDoc = oXML.NewHTXMLDocument()

            If xmlDoc.OpenFromString(strXML) = False Then Return False

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A relative string makes the Uri constructor throw, which returns False; an absolute one must
    ''' also pass IsWellFormedOriginalString, so an unescaped space, for example, fails.
    ''' </summary>
    Public Function StringIsWellFormedURL(strURL As String) As Boolean

        Try

            Dim uriResult As Uri = New Uri(strURL)
            Dim bResult As Boolean = uriResult.IsWellFormedOriginalString

            If (bResult = False) Then Return False

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The input must come back from Numformat unchanged, be at least 8 characters long and split
    ''' into exactly four non-empty dot-separated parts, so "10.0.1" fails at the part count because
    ''' UBound is 2, not 3.
    ''' </summary>
    Public Function StringIsWellFormedIPAddress(strTCPIPAddress As String) As Boolean


        Try

            Dim strIP As String = Numformat(strTCPIPAddress, ".")
            If Len(strIP) < 8 Then Return False
            If strIP <> strTCPIPAddress Then Return False

            Dim strParts() As String = Split(strIP, ".")

            Dim X As Integer = UBound(strParts)

            If X <> 3 Then Return False


            For X = 0 To UBound(strParts)
                If Len(strParts(X)) = 0 Then Return False
                ' The conversion serves only as a test: a non-numeric part throws and the catch
                ' returns False, while the converted value is not used further.
                Dim nPart As Integer = CInt(strParts(X))
            Next

            Return True


        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Trims first, then requires 1 to 255 characters with none from cNOTALLOWABLEPUNCTUATION, so
    ''' "a:b" fails at the colon. Whitespace-only input trims to empty and fails, and Nothing throws
    ''' on Trim and fails in the catch.
    ''' </summary>
    Public Function StringIsFileNameSafe(strValue As String) As Boolean

        Try

            Dim strTarget As String = strValue.Trim
            Dim nLen As Integer = Len(strTarget)
            If nLen = 0 Then Return False
            If nLen > 255 Then Return False

            For X As Integer = 1 To nLen
                Dim strA As String = Mid(strTarget, X, 1)
                Dim nLen2 As Integer = Len(cNOTALLOWABLEPUNCTUATION)
                For Q As Integer = 1 To nLen2
                    If Mid(cNOTALLOWABLEPUNCTUATION, Q, 1) = strA Then Return False
                Next
            Next

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses the platform newline, while DoubleSpace below always gives CRLF twice.
    ''' </summary>
    Public Function DoubleNewLine() As String

        Return Environment.NewLine & Environment.NewLine

    End Function
    Public Function DoubleSpace() As String

        'Note always use CRLF since this is a Windows app and does not need to be platform independent.
        DoubleSpace = vbCrLf & vbCrLf

    End Function

    ''' <summary>
    ''' Produces two uppercase hex digits: byte 10 formats as "a", becomes "A" and is padded to
    ''' "0A", while 255 gives "FF" and needs no padding.
    ''' </summary>
    Function VBHex(nVal As Byte) As String
        Try

            Dim strval As String = nVal.ToString("x").ToUpper

            If strval.Length < 2 Then

                VBHex = strval.PadLeft(2, "0"c)

            Else

                VBHex = strval

            End If

        Catch ex As Exception

            VBHex = ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the first character's code as a byte. An empty or Nothing string gives 0, and so
    ''' does a character above 255, which Convert.ToByte rejects with an overflow.
    ''' </summary>
    Function VBAsc(strInput As String) As Long
        Try
            Return Convert.ToByte(strInput(0))
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Trims and converts through VB CType, so " 42 " gives 42. Nothing, text or overflow returns
    ''' errorReturnValue, which is -1 unless given; a caller needing to tell that apart from a real
    ''' -1 must pass a different fallback.
    ''' </summary>
    Public Function ConvertToInteger(sVal As String, Optional errorReturnValue As Integer = -1) As Integer
        Try
            ConvertToInteger = CType(sVal.Trim(), Integer)

        Catch ex As Exception
            'possibilities:
            'Not a number --> InvalidCastException
            'Not a number --> FormatException
            'The number is too big --> OverflowException
            ConvertToInteger = errorReturnValue

        End Try
    End Function

    ''' <summary>
    ''' Loads the XML into a new DataTable and returns a Copy of its structure and data; any read or
    ''' schema failure gives Nothing.
    ''' </summary>
    Public Function XMLToDataTable(sXML As String) As DataTable

        Try

            Dim nTable As New DataTable
            Dim sreader As New IO.StringReader(sXML)
            nTable.ReadXml(sreader)
            sreader.Close()

            Return nTable.Copy

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads with XmlReadMode.ReadSchema so an inline schema defines the tables; this is the form
    ''' DataSetToXML writes, so the two round-trip, and any failure gives Nothing.
    ''' </summary>
    Public Function XMLToDataSet(sXML As String) As DataSet

        Try

            Dim nTable As New DataSet
            Dim sreader As New IO.StringReader(sXML)
            nTable.ReadXml(sreader, XmlReadMode.ReadSchema)
            sreader.Close()

            Return nTable.Copy

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Writes the schema inline with the data to match XMLToDataSet; any exception, including one
    ''' from a Nothing ds, falls through to return "".
    ''' </summary>
    Public Function DataSetToXML(ds As DataSet) As String

        Try

            Dim sReturn As String = ""
            Dim writer As New StringWriter()
            Dim xmlWrite = New Xml.XmlTextWriter(writer)

            ds.WriteXml(xmlWrite, XmlWriteMode.WriteSchema)
            sReturn = writer.ToString

            Return sReturn

        Catch ex As Exception

        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Reads the whole file as bytes and decodes them into StringOut with the system default code
    ''' page; no Base64 conversion happens here. A missing file gives "File not found" with number
    ''' 0, a file that is too large or empty gives 66999, and any exception gives 999.
    ''' </summary>
    Public Function ReadBase64FileToString(sFileName As String, Optional nMaxsize As Long = 264000) As modRegistration.EHStringManagerType

        Dim nReturn As New modRegistration.EHStringManagerType

        nReturn.Success = False
        nReturn.StringIN = ""
        nReturn.StringOut = ""
        nReturn.sLastError = ""
        nReturn.nErrorNumber = 0

        ' ********************************************************************************************
        '	The file must be a type of text file with some kind of End-Of-Line character in it.
        ' ********************************************************************************************

        If (IO.File.Exists(sFileName) = False) Then
            nReturn.sLastError = "File not found"
            nReturn.Success = False
            Return nReturn
        End If


        Try

            Dim bytes As Byte()
            Dim oFile As New FileStream(sFileName, FileMode.Open, FileAccess.Read)

            'First check the filesize we are reading if nMaxsize > 0
            If nMaxsize > 0 Then
                ' With the default limit of 264000, a 300000-byte file is refused here; a limit of
                ' 0 or less skips this size check entirely.
                If oFile.Length > nMaxsize Then 'This prevents very large files coming in full of garbage from messing up the system
                    nReturn.nErrorNumber = 66999
                    nReturn.sLastError = "Filesize >= " & nMaxsize
                    nReturn.Success = False
                    oFile.Close()
                    Return nReturn
                End If

            End If

            'ADDED 2.1.23
            If oFile.Length <= 0 Then
                nReturn.nErrorNumber = 66999
                nReturn.sLastError = "File contains 0 bytes"
                nReturn.Success = False
                oFile.Close()
                Return nReturn

            End If


            ' With the size check off, a file longer than Integer.MaxValue bytes makes CInt throw,
            ' which is reported as error 999.
            Dim br As New BinaryReader(oFile)
            bytes = br.ReadBytes(CInt(oFile.Length))
            br.Close()
            oFile.Close()
            nReturn.StringOut = System.Text.Encoding.Default.GetString(bytes)
            nReturn.Success = True

        Catch ex As Exception
            nReturn.sLastError = ex.Message
            nReturn.nErrorNumber = 999
            nReturn.Success = False
            Return nReturn
        End Try

        Return nReturn

    End Function
    ''' <summary>
    ''' Breaks text into pieces of at most intChunkSize characters joined by strDelimiter. With the
    ''' defaults, 130 characters give pieces of 60, 60 and 10 separated by CRLF, with no delimiter
    ''' after the last.
    ''' </summary>
    Public Function ChunkAString(strInput As String, Optional intChunkSize As Integer = 60, Optional strDelimiter As String = vbCrLf) As String

        Try
            Return ConsolidateStringChunks(SplitStringIntoChunks(strInput, intChunkSize), strDelimiter)

        Catch ex As Exception

        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Puts the delimiter only between items; an empty list gives "", and a Nothing list throws on
    ''' Count, which also ends in "".
    ''' </summary>
    Public Function ConsolidateStringChunks(oList As List(Of String), Optional strDelimiter As String = vbCrLf) As String

        Try
            Dim strRet As String = ""
            For X As Integer = 0 To oList.Count - 1
                If X = 0 Then
                    strRet = oList(X)
                Else
                    strRet &= strDelimiter & oList(X)
                End If
            Next
            Return strRet

        Catch ex As Exception

        End Try

        Return ""

    End Function


    Public Function SplitStringIntoChunks(strValue As String, Optional intChunkSize As Integer = 60) As List(Of String)

        Dim nReturn As New List(Of String)
        Try

            ' Nothing or "" gives an empty list, and text no longer than one chunk comes back as a
            ' single item.
            If String.IsNullOrEmpty(strValue) Then Return nReturn

            If Len(strValue) <= intChunkSize Then
                nReturn.Add(strValue)
                Return nReturn
            End If

            Dim currentchunkstartposition As Integer = 1
            ' The counter only tracks how many characters remain, while the start position
            ' advances separately. For 130 characters and size 60, the counter takes 130, 70 and
            ' 10, reads start at positions 1, 61 and 121, and the last chunk is cut to 10.
            For totallengthremaining As Integer = Len(strValue) To 1 Step -intChunkSize

                Dim chunksize As Integer = intChunkSize
                If chunksize > totallengthremaining Then
                    chunksize = totallengthremaining
                End If
                Dim chunk As String = Mid(strValue, currentchunkstartposition, chunksize)
                currentchunkstartposition = currentchunkstartposition + intChunkSize
                nReturn.Add(chunk)
            Next
            Return nReturn

        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

End Module
