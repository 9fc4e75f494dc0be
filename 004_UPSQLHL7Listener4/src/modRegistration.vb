' Provides user-facing license error text, Base64 conversion of strings and files, and a
' repeating-key XOR cipher with hex text output. Results are reported through the
' EHStringManagerType structure declared here, which ModLicenseSupport.ReadBase64FileToString also
' fills. EHSimEncrypt and EHSimDeCrypt reverse each other when given the same key. TryError is the
' only member that shows a message box.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text
Imports System.Reflection
Imports UPSQLHL7Listener4.ModLicenseSupport

Module modRegistration

    ''' <summary>
    ''' Blocks on a modal critical message box, so it needs an interactive desktop;
    ''' RegistrationErrorMessage calls it only when bVerbose is set.
    ''' </summary>
    Public Sub TryError(strMessage As String)


        MsgBox(strMessage, MsgBoxStyle.Critical, "Error")

    End Sub


    Public Function DenyAccessMessage() As String

        Dim strMsg As String = "DATA ACCESS ERROR: Your current registration does not allow access to this function.  To upgrade your license to a developers license contact your vendor." & Environment.NewLine & Environment.NewLine & "Or you contact AlraRix directly at www.vendor.example"

        DenyAccessMessage = strMsg

    End Function


    ''' <summary>
    ''' Returns the file's bytes as Base64 in StringOut. Files above nMaxsize (64000 by default,
    ''' with 0 or less turning the check off) and empty files give 66999, a missing file gives "File
    ''' not found" with number 0, and other exceptions give 999. It mirrors ReadBase64FileToString
    ''' except for the output encoding and the lower default limit.
    ''' </summary>
    Public Function PUB_EncodeFileAsBase64(sFileName As String, Optional nMaxsize As Long = 64000) As EHStringManagerType

        Dim nReturn As New EHStringManagerType

        nReturn.Success = False
        nReturn.StringIN = ""
        nReturn.StringOut = ""
        nReturn.sLastError = ""
        nReturn.nErrorNumber = 0

        ' ********************************************************************************************
        '	The file must be a type of text file with some kind of End-Of-Line character in it.
        ' ********************************************************************************************

        PUB_EncodeFileAsBase64 = nReturn

        If (IsFile(sFileName) = False) Then
            nReturn.sLastError = "File not found"
            nReturn.Success = False
            Return nReturn
        End If


        Try
            Dim bytes As Byte()
            Dim oFile As New FileStream(sFileName, FileMode.Open, FileAccess.Read)

            'First check the filesize we are reading if nMaxsize > 0
            If nMaxsize > 0 Then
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

            Dim br As New BinaryReader(oFile)
            bytes = br.ReadBytes(CInt(oFile.Length))
            br.Close()
            oFile.Close()
            nReturn.StringOut = Convert.ToBase64String(bytes)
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
    ''' Returns True only after the decoded bytes are written. An existing file is kept when
    ''' bOverWriteFile is False, and the call gives up if the file is still present after KillFile.
    ''' Because the file check comes first, an existing file is deleted even when strBase64 then
    ''' turns out empty. Invalid Base64 also returns False.
    ''' </summary>
    Public Function PUB_CreateBase64File(strBase64 As String, strFileName As String, Optional bOverWriteFile As Boolean = True) As Boolean


        PUB_CreateBase64File = False
        Try

            If IsFile(strFileName) Then
                If bOverWriteFile = False Then Exit Function
                KillFile(strFileName)
                If IsFile(strFileName) Then Exit Function
            End If

            If strBase64.Length = 0 Then Exit Function

            Dim bytes As Byte() = Convert.FromBase64String(strBase64)
            Using oFile As New FileStream(strFileName, FileMode.Create, FileAccess.Write)
                Dim bw As New BinaryWriter(oFile)
                bw.Write(bytes)
                bw.Close()
                oFile.Close()
            End Using

            PUB_CreateBase64File = True

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Decodes Base64 and reads the bytes as ASCII, so each byte above 127 becomes '?'. Empty input
    ''' gives Success True with empty fields. Invalid Base64 gives Success False, with StringOut set
    ''' to the unchanged input and no error text.
    ''' </summary>
    Public Function PUB_DecodeBase64(strText As String) As EHStringManagerType

        Dim nReturnBuffer As New EHStringManagerType
        Dim bytes() As Byte

        nReturnBuffer.StringIN = ""
        nReturnBuffer.StringOut = ""
        nReturnBuffer.sLastError = ""
        nReturnBuffer.nErrorNumber = 0
        nReturnBuffer.Success = True

        If strText.Length = 0 Then
            Return nReturnBuffer
        End If

        Try

            nReturnBuffer.StringIN = strText
            bytes = Convert.FromBase64String(strText)
            nReturnBuffer.StringOut = System.Text.ASCIIEncoding.ASCII.GetString(bytes)
            nReturnBuffer.Success = True
            Return nReturnBuffer

        Catch
            nReturnBuffer.StringIN = strText
            nReturnBuffer.StringOut = strText
            nReturnBuffer.Success = False
            Return nReturnBuffer
        End Try

    End Function


    ''' <summary>
    ''' ASCII.GetBytes replaces characters outside 0-127 with '?' before encoding, so such text does
    ''' not round-trip through PUB_DecodeBase64; empty input gives Success True with an empty
    ''' StringOut.
    ''' </summary>
    Public Function PUB_EncodeBase64(strText As String) As EHStringManagerType

        Dim nReturnBuffer As New EHStringManagerType
        Dim bytes() As Byte

        nReturnBuffer.StringIN = ""
        nReturnBuffer.StringOut = ""
        nReturnBuffer.nErrorNumber = 0
        nReturnBuffer.Success = True

        If strText.Length = 0 Then
            Return nReturnBuffer
        End If

        Try

            ReDim bytes(strText.Length)
            nReturnBuffer.StringIN = strText
            bytes = System.Text.ASCIIEncoding.ASCII.GetBytes(strText)
            nReturnBuffer.StringOut = Convert.ToBase64String(bytes)
            nReturnBuffer.Success = True
            Return nReturnBuffer

        Catch ex As Exception
            nReturnBuffer.sLastError = ex.Message
            nReturnBuffer.nErrorNumber = 999
            nReturnBuffer.Success = False
            Return nReturnBuffer
        End Try

    End Function


    ''' <summary>
    ''' XORs each input character with a key character, cycling through the key, and writes two hex
    ''' digits per character via VBHex, so the output is twice the input length. Q starts as
    ''' Nothing, which late binding treats as 0, so a 3-character key on a 5-character input uses
    ''' positions 1, 2, 3, 1, 2. For example, 'A' (65) with key 'B' (66) gives 3, written "03". A
    ''' character above 255 makes Convert.ToByte throw, and that is not caught here.
    ''' </summary>
    Public Function EHSimEncrypt(strIN, strKey)

        Dim strOut As String = "", X, nLen, Q As Object, nXorfact As Byte, nKeyLen, nAntX
        nAntX = 1

        nKeyLen = strKey.ToString.Length
        For X = 1 To strIN.length
            Q = Q + 1
            If Q > nKeyLen Then Q = 1
            nXorfact = System.Convert.ToByte(CStr(strKey.Substring(Q - 1, 1))(0))
            nLen = System.Convert.ToByte(strIN.ToString.Substring(X - 1, 1)(0)) Xor nXorfact
            strOut &= VBHex(nLen)
            nAntX += 2
        Next X

        EHSimEncrypt = strOut

    End Function

    Public Function EHSimDeCrypt(strIN As String, strKey As String)

        Dim strOut As String = ""
        Try

            strOut = ""

            Dim X, nLen, Q, sASC, sAsc2 As Object, nXorfact As Byte, nKeyLen, nAntX

            nKeyLen = strKey.Length

            nAntX = 1
            ' Reverses EHSimEncrypt: each two-character pair is parsed as hex through the "&H"
            ' prefix, XORed with the same cycling key character and turned back into a character.
            ' An odd-length input makes the last Substring throw, and any exception returns "".
            For X = 1 To strIN.Length Step 2
                Q = Q + 1
                If Q > nKeyLen Then Q = 1
                sASC = CType("&H" & strIN.Substring(X - 1, 2), Long)
                nXorfact = System.Convert.ToByte(strKey.Substring(Q - 1, 1)(0))
                sAsc2 = System.Convert.ToChar(sASC Xor nXorfact)
                strOut &= sAsc2
                nAntX += 1
            Next X

            If strOut.Length < strIN.Length / 2 Then strOut = strOut.PadRight(CInt(strIN.Length / 2), " "c)
            Return strOut

        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Returns fixed text that does not depend on sFileName; with bVerbose set it also shows that
    ''' text through TryError, and a failure while showing it is swallowed so the text is still
    ''' returned.
    ''' </summary>
    Public Function RegistrationErrorMessage(Optional bVerbose As Boolean = False, Optional sFileName As String = "") As String

        Dim strErrorMessage As String

        strErrorMessage = "This license key file is not valid for this computer. "

        RegistrationErrorMessage = strErrorMessage

        Try
            If bVerbose Then
                TryError(strErrorMessage)
            End If
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Values match those of the same-named members of Microsoft.VisualBasic.DateInterval.
    ''' </summary>
    Enum DateInterval
        Day = 4

        Hour = 7

        Minute = 8

        Month = 2

        Second = 9

        Year = 0

    End Enum


    ''' <summary>
    ''' Result carrier for the encode, decode and file helpers; callers should test Success first.
    ''' nErrorNumber is 66999 when a file is refused for its size or for being empty, 999 for caught
    ''' exceptions in the file readers and PUB_EncodeBase64, and 0 otherwise.
    ''' </summary>
    Public Structure EHStringManagerType
        Public StringIN As String
        Public StringOut As String
        Public Success As Boolean
        Public sLastError As String
        Public nErrorNumber As Long
    End Structure


End Module
