Imports System.Data.SqlClient
Imports System.IO

Module modRegistration

    Public Enum DateInterval
        [Day] = 4
        [Hour] = 7
        [Minute] = 8
        [Month] = 2
        [Second] = 9
        [Year] = 0
    End Enum
    Public Sub TryError(ByVal strMessage As String)
        MsgBox(strMessage, MsgBoxStyle.Critical, "Error")

    End Sub
    Public Function DenyAccessMessage() As String
        Dim strResult As String
        strResult = "DATA ACCESS ERROR: Your current registration does not allow access to this function.  To upgrade your license to a developers license contact your vendor." & System.Environment.NewLine & System.Environment.NewLine & "Or you contact Contoso directly at www.contoso.example"
        Return strResult
    End Function
    Public Function PUB_EncodeFileAsBase64(ByVal sFileName As String, Optional ByVal nMaxsize As Long = 64000) As EHStringManagerType
        Dim tMsg As New EHStringManagerType
        tMsg.Success = False
        tMsg.StringIN = ""
        tMsg.StringOut = ""
        tMsg.sLastError = ""
        tMsg.nErrorNumber = 0
        Dim strResult As String = ""

        PUB_EncodeFileAsBase64 = tMsg
        If IsFile(sFileName) = False Then
            tMsg.sLastError = "File not found"
            tMsg.Success = False
            PUB_EncodeFileAsBase64 = tMsg
            Exit Function
        End If
        Try
            Dim stm As New IO.FileStream(sFileName, IO.FileMode.Open, IO.FileAccess.Read)
            If nMaxsize > 0 Then
                If stm.Length > nMaxsize Then
                    tMsg.nErrorNumber = 66999
                    tMsg.sLastError = "Filesize >= " & nMaxsize
                    tMsg.Success = False
                    stm.Close()
                    PUB_EncodeFileAsBase64 = tMsg
                    Exit Function
                End If
            End If
            If stm.Length <= 0 Then
                tMsg.nErrorNumber = 66999
                tMsg.sLastError = "File contains 0 bytes"
                tMsg.Success = False
                stm.Close()
                PUB_EncodeFileAsBase64 = tMsg
                Exit Function
            End If
            Dim bw As New IO.BinaryReader(stm)
            Dim byt() As System.Byte
            byt = bw.ReadBytes(stm.Length)
            bw.Close()
            stm.Close()
            Dim tmpstr As String = Convert.ToBase64String(byt)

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

    Public Function PUB_CreateBase64File(ByVal strBase64 As String, ByVal strFileName As String, Optional ByVal bOverWriteFile As Boolean = True) As Boolean
        PUB_CreateBase64File = False
        Try


            If IsFile(strFileName) Then
                If bOverWriteFile = False Then

                    Exit Function
                End If
                Call KillFile(strFileName)
                If IsFile(strFileName) Then
                    Exit Function
                End If
            End If
            If strBase64.Length = 0 Then
                Exit Function
            End If

            Dim buffer() As Byte
            buffer = System.Convert.FromBase64String(strBase64)

            Using oFileWriter As New FileStream(strFileName, FileMode.Create, FileAccess.Write)
                Dim binWriter As New BinaryWriter(oFileWriter)
                binWriter.Write(buffer)
                binWriter.Close()
                oFileWriter.Close()
            End Using
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    Public Function PUB_DecodeBase64(ByVal strText As String) As EHStringManagerType
        Dim tResult As New EHStringManagerType, string_Renamed As String
        tResult.StringIN = ""
        tResult.StringOut = ""
        tResult.sLastError = ""
        tResult.nErrorNumber = 0
        tResult.Success = True
        PUB_DecodeBase64 = tResult
        If strText.Length = 0 Then

            Exit Function
        End If
        Try

            tResult.StringIN = strText

            Dim buffer() As Byte = System.Convert.FromBase64String(strText)
            string_Renamed = System.Text.Encoding.ASCII.GetString(buffer)

            tResult.StringOut = string_Renamed
            tResult.Success = True
            Return tResult

        Catch ex As Exception

            tResult.StringIN = strText
            tResult.StringOut = strText
            tResult.Success = False
            Return tResult
        End Try

    End Function
    Public Function PUB_EncodeBase64(ByVal strText As String) As EHStringManagerType
        Dim tResult As New EHStringManagerType, b() As Byte
        tResult.StringIN = ""
        tResult.StringOut = ""
        tResult.nErrorNumber = 0
        tResult.Success = True
        PUB_EncodeBase64 = tResult
        If strText.Length = 0 Then
            Exit Function
        End If
        Try
            ReDim b(strText.Length)
            tResult.StringIN = strText
            b = System.Text.Encoding.ASCII.GetBytes(strText)
            tResult.StringOut = System.Convert.ToBase64String(b)
            tResult.Success = True
            Return tResult
        Catch ex As Exception
            tResult.sLastError = ex.Message
            tResult.nErrorNumber = 999
            tResult.Success = False
            Return tResult
        End Try

    End Function


    Public Function EHSimEncrypt(strIN, strKey)
        Dim strCrypt As String = ""
        Dim X As Object
        Dim n, intIn As Object
        Dim Y As Object
        Dim intKey As Byte
        Dim intKeyPos As Object = 1
        n = 0
        intIn = strKey.ToString.Length
        For X = 1 To strIN.length
            n = n + 1
            If n > intIn Then n = 1
            intKey = Convert.ToByte(CStr(strKey.Substring(n - 1, 1))(0))
            Y = Convert.ToByte(strIN.ToString.Substring(X - 1, 1)(0)) Xor intKey
            strCrypt = strCrypt & VBHex(Y)
            intKeyPos += 2
        Next X

        Return strCrypt
    End Function

    Public Function EHSimDeCrypt(ByVal strIN As String, ByVal strKey As String)

        Dim strOUT As String = ""
        Dim X, n, intIn, Y As Object
        Dim intKey As Byte
        Dim intKeyPos As Object


        Try
            strOUT = ""
            n = 0
            intIn = strKey.Length
            intKeyPos = 1
            For X = 1 To strIN.Length Step 2
                n = n + 1
                If n > intIn Then n = 1
                Dim intTemp As Object = CLng("&H" & strIN.Substring(X - 1, 2))
                intKey = Convert.ToByte(strKey.Substring(n - 1, 1)(0))
                Y = Convert.ToChar(intTemp Xor intKey)
                strOUT = strOUT & Y
                intKeyPos += 1
            Next
            If strOUT.Length < (strIN.Length / 2) Then
                strOUT = strOUT.PadRight(strIN.Length / 2, " "c)
            End If
            Return strOUT
        Catch ex As Exception
            Return ""
        End Try


    End Function
    Public Function RegistrationErrorMessage(Optional bVerbose As Boolean = False, Optional ByVal sFileName As String = "") As String
        Dim sErrMsg As String = "This license key file is not valid for this computer. "
        RegistrationErrorMessage = sErrMsg
        Try

            If bVerbose Then
                Call TryError(sErrMsg)
            End If
        Catch
        End Try
        Return RegistrationErrorMessage
    End Function

    Public Structure EHStringManagerType
        Public StringIN As String
        Public StringOut As String
        Public Success As Boolean
        Public sLastError As String
        Public nErrorNumber As Long
    End Structure


End Module
