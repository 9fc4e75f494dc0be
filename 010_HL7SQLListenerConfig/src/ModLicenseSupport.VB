Module ModLicenseSupport

    Public Const cNOTALLOWABLEPUNCTUATION As String = "*/" & "<>" & "\" & "?:|" & Chr(34)


    Public MyDocumentStoreFileName As String = ApplicationPath() & "UPListenerDocStore.dml"
    Public MyDocumentStore As New clsDocumentStore(MyDocumentStoreFileName)
    Public Const USERACCESSFAILEDERRORCODE As Integer = 61854
    Public Function VBLeft(strInput As String, intLength As Int32) As String
        Try
            VBLeft = Left(strInput, intLength)
        Catch ex As Exception
            VBLeft = ""
        End Try
    End Function
    Public Function VBRight(strInput As String, intLength As String) As String
        Try
            VBRight = Right(strInput, intLength)
        Catch ex As Exception
            VBRight = ""
        End Try
    End Function

    Public Function StringIsWellFormedXML(ByVal strXML As String) As Boolean


        Try
            Dim oHL7 As New UltraPortHL7FW462.UltraPortHL7Controller.HL7Utilities
            Dim doc As UltraPortHL7FW462.UltraPortHL7Controller.HTXMLDocument = oHL7.NewHTXMLDocument
            If doc.OpenFromString(strXML) = False Then
                Return False
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function StringIsWellFormedURL(ByVal strURL As String) As Boolean

        Try
            Dim oUri As New Uri(strURL)
            If oUri.IsWellFormedOriginalString = False Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function StringIsWellFormedIPAddress(ByVal strTCPIPAddress As String) As Boolean


        Try

            Dim strValue As String
            strValue = Numformat(strTCPIPAddress, ".")
            If Len(strValue) < 8 Then Return False
            If strValue <> strTCPIPAddress Then Return False

            Dim strArr() As String = Split(strValue, ".")
            Dim i As Integer
            i = UBound(strArr)
            If i <> 3 Then Return False

            For i = 0 To UBound(strArr)
                If Len(strArr(i)) = 0 Then Return False
                Dim intTemp As Integer = CInt(strArr(i))

            Next i

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function StringIsFileNameSafe(ByVal strValue As String) As Boolean
        Dim ix As Integer


        Try
            Dim Cleaned As String

            Cleaned = strValue.Trim
            If Len(Cleaned) = 0 Then Return False
            If Len(Cleaned) > 255 Then Return False      ' Fully qualified file names are maximum 255 characters

            For i As Integer = 1 To Len(Cleaned)
                Dim strChar As String = Mid$(Cleaned, i, 1)


                For ix = 1 To Len(cNOTALLOWABLEPUNCTUATION)
                    If Mid(cNOTALLOWABLEPUNCTUATION, ix, 1) = strChar Then
                        Return False
                    End If
                Next
            Next


            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function DoubleNewLine() As String
        Return System.Environment.NewLine & System.Environment.NewLine
    End Function
    Public Function DoubleSpace() As String
        Return vbCrLf & vbCrLf
    End Function
    Public Function VBHex(ByVal nVal As Byte) As String
        Try

            Dim strResult As String = nVal.ToString("x").ToUpper
            If strResult.Length < 2 Then
                Return strResult.PadLeft(2, "0"c)
            End If
            Return strResult

        Catch ex As Exception
            VBHex = ""
        End Try
    End Function
    Public Function VBAsc(strInput As String) As Long
        Try
            Dim l As Long = Convert.ToByte(strInput(0))
            VBAsc = l
            Exit Function
        Catch ex As Exception
            VBAsc = 0
        End Try
    End Function
    Friend Sub AddReportFooter(ByVal oRTF As RTFBuilder)
        Try
            Dim str As String = ""

            With oRTF
                .rtColor = Color.Navy
                .rtFontStyle = FontStyle.Italic
                .rtFontSize = 8
                .AddLine("")
                .RightIndent = 5
                .AddLine("")
                .AddLine("")
                .rtAlignment = HorizontalAlignment.Right
                .rtFontStyle = FontStyle.Bold
                str = My.Application.Info.ProductName
                .AddLine(str)
                .rtFontStyle = FontStyle.Regular
                str = "Version: " & My.Application.Info.Version.ToString & System.Environment.NewLine & "(c) 2012 Contoso Health Systems" & System.Environment.NewLine & "A division of Fabrikam Group" & System.Environment.NewLine & "https://www.contoso.example"
                .AddLine(str)

            End With
        Catch ex As Exception

        End Try
    End Sub
    Public Function ToInteger(ByVal strInteger As String, Optional DefautInt As Integer = 0) As BOOLEANResultClass
        Dim vRet As New BOOLEANResultClass
        vRet.Success = False
        vRet.SuccessMessage = "Converted to integer successfully"
        vRet.ErrorMessageString = "The value " & SQuote(strInteger) & " must be a whole number value"
        Try
            Dim i As Long = strInteger
            vRet.Success = True
            Return vRet
        Catch ex As Exception
            vRet.Success = False
            vRet.ErrorMessageString = ex.Message
            Return vRet
        End Try
    End Function
    Public Function ConvertToInteger(sVal As String, Optional ByVal errorReturnValue As Integer = -1) As Integer

        Try
            Return CInt(sVal.Trim())
        Catch
            Return errorReturnValue
        End Try

    End Function
    Public Function XMLToDataTable(sXML As String) As System.Data.DataTable
        Dim oTable As System.Data.DataTable
        Try


            oTable = New System.Data.DataTable

            Dim oXMLtable = New IO.StringReader(sXML)
            oTable.ReadXml(oXMLtable)
            oXMLtable.Close()
            oXMLtable = Nothing

            Return oTable.Copy()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function XMLToDataSet(sXML As String) As System.Data.DataSet
        Dim oTable As System.Data.DataSet
        Try


            oTable = New System.Data.DataSet

            Dim oXMLtable = New IO.StringReader(sXML)
            oTable.ReadXml(oXMLtable, System.Data.XmlReadMode.ReadSchema)
            oXMLtable.Close()
            oXMLtable = Nothing

            Return oTable.Copy()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function DataSetToXML(ds As DataSet) As String
        Dim xmlstr As String
        Try


            Dim stringWriter As System.IO.StringWriter = New System.IO.StringWriter()
            Dim xmlTextWriter As System.Xml.XmlTextWriter = New System.Xml.XmlTextWriter(stringWriter)
            ds.WriteXml(xmlTextWriter, XmlWriteMode.WriteSchema)

            xmlstr = stringWriter.ToString
            Return xmlstr

        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function ReadBase64FileToString(ByVal sFileName As String, Optional ByVal nMaxsize As Long = 264000) As EHStringManagerType
        Dim tMsg As New EHStringManagerType

        tMsg.Success = False
        tMsg.StringIN = ""
        tMsg.StringOut = ""
        tMsg.sLastError = ""
        tMsg.nErrorNumber = 0
        If IsFile(sFileName) = False Then
            tMsg.sLastError = "File not found"
            tMsg.Success = False
            Return tMsg
        End If
        Try
            Dim stm As New IO.FileStream(sFileName, IO.FileMode.Open, IO.FileAccess.Read)
            If nMaxsize > 0 Then
                If stm.Length > nMaxsize Then
                    tMsg.nErrorNumber = 66999
                    tMsg.sLastError = "Filesize >= " & nMaxsize
                    tMsg.Success = False
                    stm.Close()
                    Return tMsg
                End If
            End If
            If stm.Length <= 0 Then
                tMsg.nErrorNumber = 66999
                tMsg.sLastError = "File contains 0 bytes"
                tMsg.Success = False
                stm.Close()
                Return tMsg
            End If
            Dim bw As New IO.BinaryReader(stm)
            Dim byt() As System.Byte
            byt = bw.ReadBytes(stm.Length)
            bw.Close()
            stm.Close()
            Dim tmpstr As String = System.Text.Encoding.Default.GetString(byt)
            tMsg.StringOut = tmpstr
            tMsg.Success = True

            Return tMsg
        Catch ex As Exception
            tMsg.sLastError = ex.Message
            tMsg.nErrorNumber = 999
            tMsg.Success = False
            Return tMsg
        End Try

    End Function

    Public Function ChunkAString(ByVal strInput As String, Optional ByVal intChunkSize As Int32 = 60, Optional ByVal strDelimiter As String = vbCrLf) As String
        Try

            Dim strArr As List(Of String) = SplitStringIntoChunks(strInput, intChunkSize)
            Return ConsolidateStringChunks(strArr, strDelimiter)

        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function ConsolidateStringChunks(oList As List(Of String), Optional ByVal strDelimiter As String = vbCrLf) As String

        Try
            Dim x As Integer
            Dim strResult As String = ""

            For x = 0 To oList.Count - 1
                If x = 0 Then
                    strResult = oList(x)
                Else
                    strResult &= strDelimiter & oList(x)
                End If
            Next
            Return strResult

        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function SplitStringIntoChunks(strValue As String, Optional ByVal intChunkSize As Int32 = 60) As List(Of String)
        Try

            Dim oList As New List(Of String)
            If String.IsNullOrEmpty(strValue) Then
                Return oList
            End If

            If Len(strValue) <= intChunkSize Then
                oList.Add(strValue)
                Return oList
            End If

            Dim i As Integer = 1
            For x As Integer = Len(strValue) To 1 Step intChunkSize * -1

                Dim intThisChunkSize As Int32 = intChunkSize
                If intThisChunkSize > x Then
                    intThisChunkSize = x
                End If
                Dim strSubStr As String = Mid(strValue, i, intThisChunkSize)
                i = i + intChunkSize
                oList.Add(strSubStr)

            Next
            Return oList

        Catch ex As Exception
            Return New List(Of String)
        End Try

    End Function

End Module
