' Watches one file by polling it on a System.Timers.Timer and comparing its size and last-modified
' time with a stored baseline. The constructor captures the baseline, and ResetInitialStateValues
' or Reset capture it again. StartMonitor runs one check at once and then enables the timer, whose
' Elapsed handler calls the same DoTheMonitor check on each tick. Results reach callers only
' through the FileNotFound, FileModified and RefreshError events, and failures are recorded in the
' shared HL7Exception behind LastError and LastException.
Imports System.Timers
Public Class UPFileWatcher
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Private _LastException As New HL7Exception
    Public ReadOnly Property LastException As HL7Exception
        Get
            Return _LastException
        End Get
    End Property
    Public Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Records an error in LastException; an exception raised while recording is swallowed, so
    ''' error reporting does not throw into the caller.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", _
   Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
            'DO NOTHING
        End Try
    End Sub
    ''' <summary>
    ''' StopMonitor sets this and StartMonitor clears it, so an Elapsed callback that was already
    ''' queued when the timer was disabled skips the check.
    ''' </summary>
    Private blnDONOTHING As Boolean = False
    Private WithEvents MyTimer As New Timers.Timer
    ''' <summary>
    ''' Values are milliseconds because they are assigned directly to Timer.Interval, so RI5Seconds
    ''' gives a 5000 ms tick.
    ''' </summary>
    Public Enum UPFWRefreshInterval
        RI5Seconds = 5000
        RI10Seconds = 10000
        RI20Seconds = 20000
        RI30Seconds = 30000
        RI45Seconds = 45000
        RI1Minute = 60000
    End Enum
    Public Event FileNotFound()
    ''' <summary>
    ''' A handler sets blnAutoReset to True to make the current size and date the new baseline; left
    ''' False, the event fires again on every later tick while the file still differs from the
    ''' baseline.
    ''' </summary>
    Public Event FileModified(ByVal oFileInformation As UPFileInformation, ByRef blnAutoReset As Boolean)
    Public Event RefreshError(ByVal oException As HL7Exception)

    ''' <summary>
    ''' Copied into the timer only by the constructor and by StartMonitor, so a change made while
    ''' running takes effect at the next start.
    ''' </summary>
    Public Property RefreshInterval() As UPFWRefreshInterval = UPFWRefreshInterval.RI10Seconds

    Public ReadOnly Property FileName As String
        Get
            Return MyFileInfo.FileName
        End Get
    End Property
    Public ReadOnly Property MonitoredFileInformation As UPFileInformation
        Get
            Return New UPFileInformation(FileName)
        End Get
    End Property
    Public ReadOnly Property InitialFileDate As Date
        Get
            Return FileDateCompare
        End Get
    End Property
    Public ReadOnly Property InitialFileSize As Long
        Get
            Return FileSizeCompare
        End Get
    End Property

    ''' <summary>
    ''' Baseline that each check compares against; only the constructor and ResetInitialStateValues
    ''' replace it.
    ''' </summary>
    Private FileDateCompare As Date = Date.Now
    Private FileSizeCompare As Long = 0
    Public ReadOnly Property Exists As Boolean
        Get
            Return MyFileInfo.Exists
        End Get
    End Property
    Private MyFileInfo As UPFileInformation
    Public Sub New(ByVal strFileName As String)

        MyFileInfo = New UPFileInformation(strFileName)
        FileSizeCompare = MyFileInfo.FileSize
        FileDateCompare = MyFileInfo.FileLastModified
        MyTimer.Interval = RefreshInterval
    End Sub
    Public Function StartMonitor() As Boolean
        Try
            ClearErrors()
            If MyTimer.Enabled = False Then
                blnDONOTHING = False
                ' A synchronous first check reports a change that is already present before the
                ' first tick elapses.
                DoTheMonitor()
                MyTimer.Interval = RefreshInterval
                MyTimer.Enabled = True
                Return True

            Else
                SetException("Monitor already started.", "StartMonitor()", 433100)
                Return False
            End If
        Catch ex As Exception
            SetException(ex.Message, "StartMonitor()", 1123091)
            Return False
        End Try
    End Function
    Public Function StopMonitor() As Boolean
        Try
            If MyTimer.Enabled = True Then
                blnDONOTHING = True
                MyTimer.Enabled = False
                Return True
            Else
                SetException("Monitor is not running!", "StopMonitor()", 433101)
                Return False
            End If
        Catch ex As Exception
            SetException(ex.Message, "StopMonitor()", 1123091)
            Return False
        End Try
    End Function
    Private Sub DoTheMonitor()
        Try
            ClearErrors()
            Dim blnRaiseFileModifiedEvent As Boolean = False
            With MyFileInfo
                If .Exists = False Then
                    RaiseEvent FileNotFound()
                    Exit Sub
                End If
                ' The size is compared first and the date only when the size is unchanged; a
                ' difference in either raises FileModified.
                If .FileSize <> InitialFileSize Then
                    blnRaiseFileModifiedEvent = True
                Else
                    If .FileLastModified <> FileDateCompare Then
                        blnRaiseFileModifiedEvent = True
                    End If
                End If
                If blnRaiseFileModifiedEvent = True Then
                    Dim blnAutoReset As Boolean = False
                    RaiseEvent FileModified(New UPFileInformation(FileName), blnAutoReset)
                    If blnAutoReset = True Then
                        ResetInitialStateValues()
                    End If
                End If
            End With
        Catch ex As Exception
            ' Check failures go to RefreshError instead of propagating, because on a timer tick
            ' there is no caller to catch them.
            SetException(ex.Message, "Refresh()", 400121)
            RaiseEvent RefreshError(_LastException.Copy)
        End Try
    End Sub
    Public Function Reset(ByVal strFileName As String) As Boolean
        Try
            ' The running state is taken before StopMonitor, so the watcher restarts only if it
            ' was running on entry.
            Dim blnIsRunning As Boolean = IsRunning
            If IsRunning = True Then StopMonitor()
            MyFileInfo = New UPFileInformation(strFileName)
            ResetInitialStateValues()
            If blnIsRunning = True Then StartMonitor()
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Reset()", 1003251)
            Return False
        End Try
    End Function
    Public Sub ResetInitialStateValues()
        ' If reading the file fails, the previous baseline stays as it was.
        Try
            FileSizeCompare = MyFileInfo.FileSize
            FileDateCompare = MyFileInfo.FileLastModified
        Catch ex As Exception

        End Try
    End Sub
    Private intTickRunning As Integer = 0
    Private Sub MyTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyTimer.Elapsed
        Try
            ' CompareExchange changes the flag from 0 to 1 only when no other tick is inside, so a
            ' tick arriving during a slow check returns at once and timer checks do not overlap.
            If System.Threading.Interlocked.CompareExchange(intTickRunning, 1, 0) <> 0 Then Exit Sub
            If blnDONOTHING = True Then
                System.Threading.Interlocked.Exchange(intTickRunning, 0)
                Exit Sub
            End If
            DoTheMonitor()
        Catch ex As Exception
            'DO NOTHING
        End Try
        ' Releases the guard after the check, whether or not the check threw.
        System.Threading.Interlocked.Exchange(intTickRunning, 0)

    End Sub
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return MyTimer.Enabled
        End Get
    End Property
End Class
