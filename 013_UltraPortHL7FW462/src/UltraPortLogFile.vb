Imports System.IO
Imports System.Threading

''' <summary>
''' Writes log items on a thread of its own. With a file name suffix each item goes to a new file
''' named after the time it is written; without one every item is appended to one file.
''' </summary>
Public Class UltraPortLogFile
    ''' <summary>
    ''' WriteItem reads this for every item: None appends to one file, DateHyphenNumber makes a new
    ''' numbered file per item, and any other value takes the timestamp branch because that branch
    ''' is Case Else.
    ''' </summary>
    Public Enum LogFileNamePrefixOrSuffixTypeEnum
        None = 0
        ''' <summary>Title-yyyyMMdd-N.ext, N counting up from 1 until the name is free.</summary>
        DateHyphenNumber = 1
        ''' <summary>Title.yyyyMMddHHmmss.ext (with -N added while the name is taken).</summary>
        enDateTimeyyyyMMddhhmnss = 2
    End Enum
    Public Enum LogItemPrefixTypeEnum
        None = 0
        enNoItemPrefix = 0
    End Enum

    Public Property LogFolder As String = ""
    Public Property LogFileTitleWithoutExtension As String = "UltraPort"
    ''' <summary>
    ''' Leading dots are trimmed and exactly one is added back, so "log" and ".log" both give
    ''' ".log".
    ''' </summary>
    Public Property LogFileExtension As String = "log"
    Public Property FileNameSuffixOrPrefixType As LogFileNamePrefixOrSuffixTypeEnum = LogFileNamePrefixOrSuffixTypeEnum.None
    Public Property AddNewLineAfterLogItem As Boolean = True
    Public Property LogItemPrefixType As LogItemPrefixTypeEnum = LogItemPrefixTypeEnum.None
    Public Property LogThreadPriority As ThreadPriority = ThreadPriority.Normal
    ''' <summary>
    ''' WriteItem runs on the logging thread, so a failed write is passed to SetException here
    ''' instead of being thrown, and that item is not retried.
    ''' </summary>
    Public ReadOnly Property LastException As New HL7Exception

    ''' <summary>
    ''' Shared by AddLogItem, StopLogging and the logging thread; every access locks on the queue
    ''' itself.
    ''' </summary>
    Private MyQueue As New Queue(Of String)
    Private MyThread As Thread = Nothing
    ''' <summary>
    ''' WriteLoop checks this only when the queue is empty, so items already queued are written
    ''' before the thread ends.
    ''' </summary>
    Private MyStopRequested As Boolean = False

    Friend Sub New()
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return MyThread IsNot Nothing AndAlso MyThread.IsAlive
        End Get
    End Property

    Public Function StartLogging() As Boolean
        If IsRunning Then Return True
        ' Reset before the new thread starts; otherwise a restart after StopLogging would end at
        ' the first empty queue.
        MyStopRequested = False
        ' A background thread does not keep the process alive, so items still queued when the
        ' process exits without StopLogging are not written.
        MyThread = New Thread(AddressOf WriteLoop) With {.IsBackground = True, .Priority = LogThreadPriority}
        MyThread.Start()
        Return True
    End Function

    ''' <summary>
    ''' With blnWritePendingItems the items still queued are written before the thread ends;
    ''' otherwise they are dropped.
    ''' </summary>
    Public Sub StopLogging(blnWritePendingItems As Boolean)
        If Not blnWritePendingItems Then
            SyncLock MyQueue
                MyQueue.Clear()
            End SyncLock
        End If
        MyStopRequested = True
        ' Join returns once WriteLoop finds the queue empty with the stop flag set, so with
        ' pending items kept this call blocks until all of them are written.
        If MyThread IsNot Nothing Then MyThread.Join()
        MyThread = Nothing
    End Sub

    Public Sub AddLogItem(strItem As String)
        SyncLock MyQueue
            MyQueue.Enqueue(strItem)
        End SyncLock
    End Sub

    Private Sub WriteLoop()
        Do
            Dim strItem As String = Nothing
            SyncLock MyQueue
                ' One item is taken per lock, so AddLogItem is not held up while a file is being
                ' written.
                If MyQueue.Count > 0 Then strItem = MyQueue.Dequeue
            End SyncLock
            If strItem Is Nothing Then
                If MyStopRequested Then Exit Do
                ' An empty queue is polled every 50 ms, so a new item can wait up to that long
                ' before it is written.
                Thread.Sleep(50)
            Else
                WriteItem(strItem)
            End If
        Loop
    End Sub

    Private Sub WriteItem(strItem As String)
        Try
            If AddNewLineAfterLogItem Then strItem &= vbCrLf
            Dim strFolder As String = AddBackSlash(LogFolder)
            Dim strExt As String = "." & LogFileExtension.TrimStart("."c)
            Dim strFileName As String
            Select Case FileNameSuffixOrPrefixType
                Case LogFileNamePrefixOrSuffixTypeEnum.None
                    File.AppendAllText(strFolder & LogFileTitleWithoutExtension & strExt, strItem, Text.Encoding.Default)
                    Return
                Case LogFileNamePrefixOrSuffixTypeEnum.DateHyphenNumber
                    Dim n As Integer = 1
                    Do
                        ' The counter restarts at 1 for every item: if Title-<day>-1 and
                        ' Title-<day>-2 exist, the next item probes 1, 2 and 3 and writes
                        ' Title-<day>-3.
                        strFileName = strFolder & LogFileTitleWithoutExtension & "-" & Now.ToString("yyyyMMdd") & "-" & n.ToString & strExt
                        n += 1
                    Loop While File.Exists(strFileName)
                Case Else
                    ' Names resolve only to the second; a second item in the same second finds the
                    ' plain name taken and gets Title.<stamp>-1, a third gets -2.
                    Dim strBase As String = strFolder & LogFileTitleWithoutExtension & "." & Now.ToString("yyyyMMddHHmmss")
                    strFileName = strBase & strExt
                    Dim n As Integer = 1
                    Do While File.Exists(strFileName)
                        strFileName = strBase & "-" & n.ToString & strExt
                        n += 1
                    Loop
            End Select
            File.WriteAllText(strFileName, strItem, Text.Encoding.Default)
        Catch ex As Exception
            LastException.SetException(ex.Message, "WriteItem()", 730001)
        End Try
    End Sub
End Class
