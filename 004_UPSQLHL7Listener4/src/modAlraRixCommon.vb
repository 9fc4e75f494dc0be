' Shared helpers for path handling, queue-file naming, character filtering, padding, quoting and
' small utility values, many of which catch exceptions and return a fallback such as False, "" or
' 0 instead of throwing. Paths are built with "\" as the separator. IsFile and IsFolder pass names
' through PlatformPath before touching the file system. MakeQueueFileName combines AddBackSlash
' and IsFile under a lock to pick an unused name. MakeQueueFileName and SequenceNumber keep Static
' counters that persist across calls for the life of the process.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection

Module modAlraRixCommon

    Public Const MyBacklogLogErrorThreshHold As Integer = 50
    Public Const MyBackLogThreshHold As Integer = 500
    ''' <summary>
    ''' Same value as Integer.MaxValue.
    ''' </summary>
    Public Const MAXLONG As Integer = 2147483647
    Private Const cNumbers = "0123456789"
    ''' <summary>
    ''' Digits plus the ASCII letters, the allowed set for AlphaNumformat.
    ''' </summary>
    Private Const cAlphaNumeric = cNumbers & "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

    ''' <summary>
    ''' Returns True only when Process.Start hands back a Process object; Process.Start can return
    ''' Nothing when no new process is started, and any exception also gives False. An empty
    ''' argument string selects the single-parameter overload.
    ''' </summary>
    Public Function OpenAnyFileURL(ByVal strProgramURL As String, Optional ByVal strArguments As String = "") As Boolean
        Try
            Dim x As Process
            If strArguments.Length > 0 Then
                x = Process.Start(strProgramURL, strArguments)
            Else
                x = Process.Start(strProgramURL)
            End If
            If x Is Nothing = False Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetFilePath(ByVal strFilePathName As String) As String
        Try
            If Len(strFilePathName) = 0 Then
                GetFilePath = ""
                Exit Function
            End If
            ' Drops the last "\"-separated segment and rejoins with a trailing "\":
            ' "C:\data\in\a.hl7" gives "C:\data\in\", and "C:\data\" gives "C:\data\". Input
            ' without any "\" is returned unchanged, not as "".
            Dim sSplit() As String = Split(strFilePathName, "\")
            If UBound(sSplit) > 0 Then
                ReDim Preserve sSplit(UBound(sSplit) - 1)
            Else
                GetFilePath = strFilePathName
                Exit Function
            End If
            Dim strRet As String = ""
            For nInd As Integer = 0 To UBound(sSplit)
                strRet &= sSplit(nInd) & "\"
            Next
            Return strRet
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function GetFileName(ByVal strPathName As String) As String
        Try
            Dim nPos As Long
            ' "C:\data\a.hl7" gives position 8, so Mid from 9 returns "a.hl7"; a path ending in
            ' "\" yields "".
            nPos = InStrRev(strPathName, "\")
            If nPos = 0 Then
                GetFileName = strPathName
                Exit Function
            Else
                GetFileName = Mid(strPathName, nPos + 1)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function Yield() As Boolean
        Try
            ' Sleep(0) gives up the rest of the current time slice to other ready threads.
            System.Threading.Thread.Sleep(0)
            Return True
        Catch ex As Exception
            System.Threading.Thread.Sleep(0)
            Return False
        End Try
    End Function

    Public Function MakeQueueFileName(ByVal strFolder As String, ByVal strProfID As String, ByVal strExtension As String) As String
        ' These Static locals are shared by every caller, so the counter and the lock span all
        ' threads.
        Static nFileCt As Long
        Static nYieldCt As Long
        Static oBusyLock As New Object

        Dim strPath As String
        Dim strName As String

        ' This waits while another call holds the lock; both exit paths release it, so a failed call
        ' does not block later ones.
        System.Threading.Monitor.Enter(oBusyLock)
        ' The resulting name is the 14-digit timestamp, then the counter padded to 5 digits, then
        ' ".profile" when a profile ID is given, then "." and the extension, e.g. counter 42 with
        ' profile "P1" and extension "hl7" ends "00042.P1.hl7".
        strName = Now().ToString("yyyyMMddHHmmss")
        Try

            'check for number rollover
            nFileCt = nFileCt + 1
            ' The counter resets to 1 on reaching 99999, so it only takes values 1 to 99998 and
            ' always fits the 5-digit pad.
            If nFileCt >= 99999 Then nFileCt = 1
            If strProfID.Length > 0 Then
                strPath = AddBackSlash(strFolder) & strName & nFileCt.ToString.PadLeft(5, "0"c) & "." & strProfID & "." & strExtension
            Else
                strPath = AddBackSlash(strFolder) & strName & nFileCt.ToString.PadLeft(5, "0"c) & "." & strExtension
            End If
            ' Each retry advances the counter and re-reads the clock until no file of that name
            ' exists.
            Do While IsFile(strPath) = True
                nFileCt = nFileCt + 1
                If nFileCt >= 99999 Then nFileCt = 1
                strName = Now().ToString("yyyyMMddHHmmss")
                If strProfID.Length > 0 Then
                    strPath = AddBackSlash(strFolder) & strName & nFileCt.ToString.PadLeft(5, "0"c) & "." & strProfID & "." & strExtension
                Else
                    strPath = AddBackSlash(strFolder) & strName & nFileCt.ToString.PadLeft(5, "0"c) & "." & strExtension
                End If
            Loop

            ' this prevents the garbage collector from running every time this function is run
            nYieldCt += 1
            ' GC.Collect runs on every 100th call.
            If nYieldCt >= 100 Then
                nYieldCt = 0
                GC.Collect()
            End If
            System.Threading.Monitor.Exit(oBusyLock)
            MakeQueueFileName = strPath
        Catch ex As Exception
            ' A Nothing profile ID throws at .Length and lands here, releasing the lock and
            ' returning "".
            System.Threading.Monitor.Exit(oBusyLock)
            MakeQueueFileName = ""
        End Try
    End Function

    Public Function eh_Esc(ByVal strData As String, Optional ByVal strEsc As String = "\") As Object
        ' Wraps the data in the escape string on both sides, "\" by default.
        eh_Esc = strEsc & strData & strEsc
    End Function

    Public Function MakeDirectory(ByVal strFullPath As String) As Boolean
        MakeDirectory = False
        Try
            ' An empty path gives False. An existing folder gives True without creating anything.
            ' Otherwise the result is whether the folder exists after the create call.
            If strFullPath.Length = 0 Then Exit Function
            If IsFolder(strFullPath) Then
                MakeDirectory = True
                Exit Function
            End If
            'it is not a folder
            System.IO.Directory.CreateDirectory(strFullPath)
            MakeDirectory = System.IO.Directory.Exists(strFullPath)
        Catch ex As Exception

            MakeDirectory = False
        End Try
    End Function

    Public Function Numformat(ByVal x As String, Optional ByVal cExtraChrs As String = "") As String
        Dim i As Integer
        Dim nLen As Integer = Len(x)
        Dim y As String
        Dim w As String

        w = ""
        For i = 1 To nLen
            y = Mid(x, i, 1)
            ' Keeps only digits and any characters in cExtraChrs, in their original order: "(555)
            ' 123-45" gives "55512345", or "555123-45" when "-" is passed as extra.
            If InStr(cNumbers & cExtraChrs, y) > 0 Then
                w = w & y
            End If
        Next i
        ' An input with no kept characters becomes "0".
        If w = "" Then w = "0"
        Numformat = w
    End Function

    Public Function AlphaNumformat(ByVal x As String, Optional ByVal cExtraChrs As String = "") As String
        Dim i As Integer
        Dim nLen As Integer = Len(x)
        Dim y As String
        Dim w As String

        w = ""
        For i = 1 To nLen
            y = Mid(x, i, 1)
            ' Unlike Numformat, an input with no kept characters returns "".
            If InStr(cAlphaNumeric & cExtraChrs, y) > 0 Then w = w & y
        Next i
        AlphaNumformat = w
    End Function

    Public Function PadRight(ByVal strIN As Object, ByVal Padchr As Object, ByVal nPad As Object) As String
        'pad a string passed to it with Padchr to whatever is passed in nPad
        Dim strOut As String
        Dim myRep As String

        strOut = strIN
        ' A value longer than nPad is returned whole, never truncated. Only the first character of
        ' Padchr is used, and an equal length adds zero characters.
        If Len(strOut) > nPad Then
            PadRight = strOut
            Exit Function
        End If
        myRep = New String(CChar(CStr(Padchr)), CInt(nPad - Len(strOut)))
        PadRight = strOut & myRep
    End Function

    Public Function PadLeft(ByVal strIN As Object, ByVal Padchr As Object, ByVal nPad As Object) As String
        'pad a string passed to it with Padchr to whatever is passed in nPad
        Dim strOut As String
        Dim myRep As String

        strOut = strIN
        If Len(strOut) > nPad Then
            PadLeft = strOut
            Exit Function
        End If
        ' Same rule as PadRight with the padding placed in front: PadLeft("42", "0", 5) gives
        ' "00042".
        myRep = New String(CChar(CStr(Padchr)), CInt(nPad - Len(strOut)))
        PadLeft = myRep & strOut
    End Function

    Public Function SafeSplit(ByVal sExpression As String, ByVal sDelimiter As String, Optional ByVal nLimit As Long = -1, Optional ByVal Compare As CompareMethod = CompareMethod.Binary) As Object
        Dim sRet() As String
        On Error GoTo errHand
        If Len(sExpression) = 0 Then
            ' An empty input, or any Split error, yields a one-element array whose element is
            ' Nothing.
            ReDim sRet(0)
        Else
            sRet = Split(sExpression, sDelimiter, nLimit, Compare)
        End If
        ' Returning here keeps the success path from falling into errHand.
        Return sRet
errHand:
        ReDim sRet(0)
        Return sRet
    End Function

    Public Sub KillRS(ByRef adoRS As Object)
        ' Close is late-bound and any failure is ignored. Because the parameter is ByRef, the
        ' caller's variable is left as Nothing.
        On Error Resume Next
        If adoRS Is Nothing = False Then adoRS.Close()
        adoRS = Nothing
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Public Function KillFile(ByVal strFileName As String) As Boolean
        Try
            ' File.Delete does not throw for a missing file, so that case also returns True.
            System.IO.File.Delete(strFileName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ApplicationPath() As String
        Try
            Dim myAssembly As Assembly = Assembly.GetExecutingAssembly()
            ' The folder of the running assembly, always ending in "\".
            Return AddBackSlash(Path.GetDirectoryName(myAssembly.Location.ToString()))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function IsFolder(ByVal strFolderName As String, Optional ByVal blnCreateIfNotThere As Boolean = False) As Boolean
        IsFolder = False
        Try
            If Len(strFolderName) = 0 Then Exit Function
            strFolderName = PlatformPath(strFolderName)
            With My.Computer.FileSystem
                If .DirectoryExists(strFolderName) = True Then
                    IsFolder = True
                    Exit Function
                End If
                ' When asked to create, the result comes from a second existence check after
                ' CreateDirectory.
                If blnCreateIfNotThere = True Then
                    .CreateDirectory(strFolderName)
                End If
                IsFolder = .DirectoryExists(strFolderName)
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IsFile(ByVal strFileName As String) As Boolean
        IsFile = False
        Try
            If Len(strFileName) = 0 Then Exit Function
            With My.Computer.FileSystem
                IsFile = .FileExists(PlatformPath(strFileName))
            End With
        Catch
        End Try
    End Function

    ''' <summary>
    ''' The path with each "\" as this platform's separator: the same path on Windows. Mono finds
    ''' a relative path such as "Logs\" only this way.
    ''' </summary>
    Public Function PlatformPath(ByVal strPath As String) As String
        Return Replace(strPath, "\", Path.DirectorySeparatorChar)
    End Function

    Public Function AddBackSlash(ByVal strPath As String) As String
        ' An empty path stays empty rather than becoming "\".
        If Len(strPath) > 0 And Right(strPath, 1) <> "\" Then
            AddBackSlash = strPath & "\"
        Else
            AddBackSlash = strPath
        End If
    End Function

    Public Function TrimNull(ByVal strItem As String) As String

        ' This removes the extra Nulls so String comparisons will work

        Dim pos As Long

        Try
            ' Cuts at the first Chr(0): "ABC" & Chr(0) & "xx" gives "ABC".
            pos = InStr(strItem, Chr(0))

            If pos > 0 Then
                TrimNull = Left(strItem, pos - 1)
            Else
                TrimNull = strItem
            End If
        Catch ex As Exception
            Return strItem
        End Try
    End Function

    Public Function DQuote(ByVal x As Object) As String
        ' Embedded double quotes are not escaped.
        DQuote = Chr(34) & x & Chr(34)
    End Function

    Public Function SQuote(ByVal x As Object) As String
        Dim strTmp As String
        Dim strTmp1 As String

        strTmp = x & ""
        strTmp1 = Chr(39)
        If InStr(strTmp, strTmp1) > 0 Then
            ' Doubles each single quote for a SQL literal: O'Neil becomes 'O''Neil'. Nothing
            ' becomes '' because x & "" yields "".
            strTmp = Replace(strTmp, "'", "''")
        End If
        SQuote = Chr(39) & strTmp & Chr(39)
    End Function

    Public Function modCreateGuid() As String
        Try
            ' 32 uppercase hex characters with no hyphens. The fallback is the
            ' seconds-since-midnight Timer value as text.
            Return Guid.NewGuid.ToString.Replace("-", "").ToUpper
        Catch ex As Exception
            Return DateAndTime.Timer.ToString.ToUpper
        End Try
    End Function

    Public Function TemporaryFileName() As String
        Dim strFileName As String = ""
        Try
            ' GetTempFileName creates an empty file on disk, while the fallback only builds a name
            ' in the application folder.
            strFileName = System.IO.Path.GetTempFileName()
        Catch ex As Exception
            strFileName = ApplicationPath() & modCreateGuid() & ".tmp"
        End Try
        Return strFileName
    End Function

    Public Function MakePercent(ByVal nFunc1 As Long, ByVal nFunc2 As Long) As Long
        Try
            ' The division is floating point, so a zero divisor gives Infinity or NaN, CLng throws
            ' and 0 is returned. CLng rounds halves to even: 1 of 8 is 12.5, giving 12.
            Return CLng((nFunc1 / nFunc2) * 100)
        Catch
            Return 0
        End Try
    End Function

    Public Function SequenceNumber() As Long
        Static nRet As Long
        nRet += 1
        ' Counts 1 to 99999, then wraps to 1. The counter has no lock.
        If nRet > 99999 Then nRet = 1
        Return nRet
    End Function

    Public Function ValidPortNumber(ByVal nPort As Integer) As Boolean
        Try
            ' Accepts 1 through 65535.
            If (nPort > 0 And nPort <= UShort.MaxValue) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
