' Runs scheduled purges of old files from folders, one worker per folder.
' AddFolderAndFileExtension registers a folder with its comma-separated extensions as a worker
' keyed by a new GUID handle and wires that worker's events to the private Handler_ methods.
' StartMaintenance gives each worker the configured age and starts it. Each worker's timer fires
' once, has a folder analyzer list the files, then deletes those dated at or before now minus the
' age. Every worker event goes through a handler to an outer event whose cancel flag stops all
' workers through StopMaintenance.
Imports System.IO

Public Class UPFileMaintenance

    ''' <summary>
    ''' Holds the error from the last failing call; the public methods clear it on entry and fill it
    ''' before returning False.
    ''' </summary>
    Private _LastException As New HL7Exception()
    Public Property LastException() As HL7Exception
        Get
            Return _LastException
        End Get
        Set(ByVal value As HL7Exception)
            _LastException = value
        End Set
    End Property
    Public Sub ClearErrors()
        Me.LastException.Clear()
    End Sub
    ''' <summary>
    ''' Records an error in LastException and swallows any failure while doing so, so error
    ''' reporting never throws out of a Catch block.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            Me.LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
            Return
        End Try
    End Sub
    Public ReadOnly Property LastError() As String
        Get
            Return Me.LastException.ExtendedErrorMessage
        End Get
    End Property


    ''' <summary>
    ''' Set by the constructor only when the controller's license is valid; otherwise it stays
    ''' Nothing, and AddFolderAndFileExtension then fails inside its Try, returning False with error
    ''' 104812.
    ''' </summary>
    Friend MyHL7Controller As UltraPortHL7Controller
    ''' <summary>
    ''' Keyed by each worker's GUID handle, so iteration runs in key order rather than in the order
    ''' the folders were added.
    ''' </summary>
    Private MyListOfWorkers As New SortedList(Of String, UPFileMaintenance.FileMaintenanceWorker)

    ''' <summary>
    ''' Copied into every worker's MinimumFileAge by StartMaintenance, so a change takes effect at
    ''' the next start.
    ''' </summary>
    Public Property MinimumFileAgeInHours As Integer = 48
    Public Property IntegerTag As Integer = 0
    Public Property Tag As String = ""

    ''' <summary>
    ''' Purges one folder: StartProcessing arms a timer, and the Elapsed handler does one pass and
    ''' reports progress through events that take a ByRef cancel flag.
    ''' </summary>
    Private Class FileMaintenanceWorker
        Private _LastException As New HL7Exception()
        Public Property LastException() As HL7Exception
            Get
                Return _LastException
            End Get
            Set(ByVal value As HL7Exception)
                _LastException = value
            End Set
        End Property
        Public Sub ClearErrors()
            Me.LastException.Clear()
        End Sub
        Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
            Try
                Me.LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
            Catch ex As Exception
                Return
            End Try
        End Sub
        Public ReadOnly Property LastError() As String
            Get
                Return Me.LastException.ExtendedErrorMessage
            End Get
        End Property


        Public Property Index As Integer = 0
        Public Property Tag As String = ""
        ''' <summary>
        ''' Interval is 1000 ms; the Elapsed handler disables the timer once it holds the run lock,
        ''' so each StartProcessing leads to a single pass about a second later.
        ''' </summary>
        Private WithEvents MyWorkTimer As New Timers.Timer()
        ''' <summary>
        ''' Age in hours; StartMaintenance overwrites this default with the parent's
        ''' MinimumFileAgeInHours.
        ''' </summary>
        Public MinimumFileAge As Integer = 30
        Public ParentFM As UPFileMaintenance
        ''' <summary>
        ''' Created lazily on the first StartProcessing and reused by later starts, so its extension
        ''' list is set once.
        ''' </summary>
        Public WithEvents MyFolderWorker As FolderAnalyzer = Nothing
        Public MyFolder As String = ""
        Public MyHandle As String = ""
        Public MyExtensions As New List(Of String)

        ''' <summary>
        ''' Cooperative stop flag; the pass checks it between steps and also hands it to the folder
        ''' analyzer's Working callback, so setting it ends the pass at the next check.
        ''' </summary>
        Public Property IAMSTOPPING As Boolean = False
        ''' <summary>
        ''' The initializer runs once per instance, so both date fields start equal at one year
        ''' before construction.
        ''' </summary>
        Private Property DefaultDate() As DateTime = DateTime.Now.AddYears(-1)
        Public ReadOnly Property LastStartedDate As DateTime
        Public Property CompletedSuccessfully As Boolean

        Public Sub New()
            _LastStartedDate = Me.DefaultDate
            _LastCompletedDate = Me.DefaultDate
            Me.CompletedSuccessfully = False
            _IsRunning = False

            MyWorkTimer.Interval = 1000

        End Sub
        Private _IsRunning As Boolean
        Private ReadOnly MyRunLock As New Object()
        Public ReadOnly Property IsRunning() As Boolean
            Get
                Return _IsRunning
            End Get
        End Property
        ''' <summary>
        ''' Resets the run state and enables the timer; the pass itself happens later on the timer's
        ''' thread, so this returns before any file is touched.
        ''' </summary>
        Public Sub StartProcessing()
            Try
                If IsNothing(MyFolderWorker) Then
                    MyFolderWorker = Me.ParentFM.MyHL7Controller.NewFolderAnalyzer(Me.MyFolder)
                    For k = 0 To MyExtensions.Count - 1
                        MyFolderWorker.AddFileExtension(MyExtensions(k))
                    Next
                End If
                ' A pass still in progress is told to stop before the flags are reset for the new
                ' run.
                If Me.IsRunning Then
                    StopProcessing()
                    Threading.Thread.Sleep(5)
                End If
                _LastStartedDate = DateTime.Now
                ' Putting the completed date one second before the start date lets a caller tell
                ' that the current run has not yet finished, since only a successful pass moves
                ' LastCompletedDate past LastStartedDate.
                _LastCompletedDate = DateTime.Now.AddSeconds(-1)
                Me.CompletedSuccessfully = False
                Me.IAMSTOPPING = False
                Me.MyWorkTimer.Enabled = True
            Catch ex As Exception
                RaiseEvent SystemError(Me.MyHandle, "Error in StartProcessing(): " & ex.Message)
                StopProcessing()
            End Try
        End Sub
        ''' <summary>
        ''' Only signals the pass; the running loop returns at its next IAMSTOPPING check, and the
        ''' Finally in the Elapsed handler clears _IsRunning in any case.
        ''' </summary>
        Public Sub StopProcessing()
            Me.IAMSTOPPING = True
            If Me.IsRunning Then
                Threading.Thread.Sleep(10)
                _IsRunning = False
            End If
        End Sub
        Private _LastCompletedDate As DateTime
        Public ReadOnly Property LastCompletedDate As DateTime
            Get
                Return _LastCompletedDate
            End Get
        End Property


        ''' <summary>
        ''' blnCancelOperation is passed by reference, so any handler can set it to True to stop the
        ''' pass before analysis.
        ''' </summary>
        Public Event MaintenanceStarted(ByVal sHandle As String, ByVal sFolder As String, ByRef blnCancelOperation As Boolean)

        Public Event SystemError(ByVal sHandle As String, ByVal sMessage As String)
        Public Event Working(ByVal sHandle As String, ByVal strMessage As String, ByRef blnCancelOperation As Boolean)
        Public Event PurgingFile(ByVal sHandle As String, ByVal strFileName As String, ByRef blnCancelOperation As Boolean)
        Public Event IgnoringFile(ByVal sHandle As String, ByVal strFileName As String, ByRef blnCancelOperation As Boolean)
        Public Event MaintenanceCompleted(ByVal sHandle As String, ByVal nFilesPurged As Integer)

        ''' <summary>
        ''' Relays the analyzer's progress outward. A cancel from a listener sets the stop flag;
        ''' otherwise the current flag is passed back, so a StopProcessing call made during
        ''' AnalyzeFolder also cancels the analyzer.
        ''' </summary>
        Private Sub MyFolderWorker_Working(strMessage As String, ByRef blnCancelOperation As Boolean) Handles MyFolderWorker.Working
            Dim cancelThis As Boolean = False
            RaiseEvent Working(Me.MyHandle, strMessage, cancelThis)
            If cancelThis Then
                IAMSTOPPING = True
                blnCancelOperation = IAMSTOPPING
                Return
            End If

            blnCancelOperation = IAMSTOPPING
        End Sub
        ''' <summary>
        ''' Delete failures are swallowed and reported only as False.
        ''' </summary>
        Private Function KillAFile(ByVal sFileName As String) As Boolean
            Try
                File.Delete(sFileName)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Runs on a thread-pool thread because this is a System.Timers.Timer, so every worker
        ''' event and the parent handlers it reaches run on that thread too. Every early Return
        ''' inside the Try still runs the Finally, which clears _IsRunning and releases the lock.
        ''' </summary>
        Private Sub MyWorkTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyWorkTimer.Elapsed
            Dim k As Integer = 0
            ' While an earlier run still holds the lock the timer stays on, so this run begins at
            ' a later tick and never alongside it.
            If Not Threading.Monitor.TryEnter(MyRunLock) Then Return
            Try
                ' Disabling first stops further ticks, so a finished pass does not repeat until
                ' StartProcessing re-enables the timer.
                MyWorkTimer.Enabled = False
                _IsRunning = True

                If Me.IAMSTOPPING Then
                    _IsRunning = False
                    Return
                End If

                With (Me.MyFolderWorker())

                    Dim blnCancel As Boolean = False
                    RaiseEvent MaintenanceStarted(Me.MyHandle, Me.MyFolder, blnCancel)
                    If blnCancel Then
                        IAMSTOPPING = True
                        _IsRunning = False
                        Return
                    End If

                    Dim DefaultDate As DateTime = DateTime.Now
                    ' Example: with MinimumFileAge 48 and a pass at 10:00 on the 3rd, the cutoff
                    ' is 10:00 on the 1st.
                    Dim datCutoff As DateTime = DefaultDate.AddHours(Me.MinimumFileAge * (-1))
                    ' AnalyzeFolder can be cancelled through MyFolderWorker_Working, which is why
                    ' the stop flag is tested again right after it returns.
                    Dim resultsTable As DataTable = .AnalyzeFolder()
                    If IAMSTOPPING Then
                        _IsRunning = False
                        Return
                    End If

                    Dim dv As DataView = resultsTable.DefaultView

                    For row = 0 To dv.Count - 1

                        ' MyFolder already ends in a backslash from AddABackSlash, so the title is
                        ' appended directly.
                        Dim sFileName As String = Me.MyFolder & dv.Item(row).Item("FILETITLE")

                        ' The comparison includes equality, so a file dated exactly at the cutoff
                        ' is purged; newer files take the IgnoringFile branch.
                        If dv.Item(row).Item("FILEDATE") <= datCutoff Then
                            blnCancel = False
                            RaiseEvent PurgingFile(Me.MyHandle, sFileName, blnCancel)
                            If blnCancel Then
                                IAMSTOPPING = True
                                _IsRunning = False
                                Return
                            End If

                            ' The count rises for every attempted delete, since KillAFile's result
                            ' is not checked.
                            KillAFile(sFileName)
                            k += 1
                            If IAMSTOPPING Then
                                _IsRunning = False
                                Return
                            End If
                        Else
                            If IAMSTOPPING Then
                                _IsRunning = False
                                Return
                            End If
                            blnCancel = False
                            RaiseEvent IgnoringFile(Me.MyHandle, sFileName, blnCancel)
                            If blnCancel Then
                                IAMSTOPPING = True
                                _IsRunning = False
                                Return
                            End If
                        End If
                    Next
                End With

                ' Reached only when the loop runs to the end without a stop or cancel, which makes
                ' CompletedSuccessfully a mark of a full pass.
                _LastCompletedDate = DateTime.Now()
                Me.CompletedSuccessfully = True
                RaiseEvent MaintenanceCompleted(Me.MyHandle, k)

            Catch ex As Exception
                ' StopProcessing sets the stop flag after an error, so the worker stays stopped
                ' until StartProcessing runs again.
                RaiseEvent SystemError(Me.MyHandle, "Error Processing: " & ex.Message)
                Me.StopProcessing()
            Finally
                _IsRunning = False
                Threading.Monitor.Exit(MyRunLock)
            End Try

        End Sub

    End Class

    ''' <summary>
    ''' Compares handles without regard to case and returns Nothing for an empty list, for no match,
    ''' or after an error.
    ''' </summary>
    Private Function GetWorker(ByVal sHandle As String) As UPFileMaintenance.FileMaintenanceWorker
        Try
            If MyListOfWorkers.Count = 0 Then
                Return Nothing
            End If
            For row = 0 To MyListOfWorkers.Count - 1
                Dim aWorker As UPFileMaintenance.FileMaintenanceWorker = MyListOfWorkers.Item(MyListOfWorkers.Keys.Item(row))
                If aWorker.MyHandle.ToUpper = sHandle.ToUpper Then
                    Return aWorker
                End If
            Next
            Return Nothing
        Catch ex As Exception
            SetException(ex.Message, "GetWorker()", 190112)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts registered folders whether or not they are running.
    ''' </summary>
    Public ReadOnly Property MaintenanceItemCount() As Integer
        Get
            Return MyListOfWorkers.Count
        End Get
    End Property

    ''' <summary>
    ''' True while any worker is inside a pass; an exception during the scan yields False.
    ''' </summary>
    Public ReadOnly Property IsRunning() As Boolean
        Get
            Try
                If MyListOfWorkers.Count = 0 Then
                    Return False
                End If
                For row = 0 To MyListOfWorkers.Count - 1
                    With MyListOfWorkers.Item(MyListOfWorkers.Keys.Item(row))
                        If .IsRunning Then
                            Return True
                        End If
                    End With
                Next
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Workers whose stop flag is already set are skipped, so this is harmless when called again
    ''' from inside a cancel handler.
    ''' </summary>
    Public Function StopMaintenance() As Boolean
        Try
            ClearErrors()
            IAMSTOPPING = True
            ' With no workers there is nothing to signal, and the call succeeds.
            If MyListOfWorkers.Count = 0 Then
                Return True
            End If

            For k = 0 To MyListOfWorkers.Count - 1
                With MyListOfWorkers.Item(MyListOfWorkers.Keys.Item(k))
                    If Not .IAMSTOPPING Then
                        .StopProcessing()
                    End If
                End With
            Next

            Return True

        Catch ex As Exception
            SetException(ex.Message, "StopMaintenance()", 1004432)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False with error 331108 when no folders are registered. The loop stops each busy
    ''' worker, waits 50 ms, then restarts it with the current age setting.
    ''' </summary>
    Public Function StartMaintenance() As Boolean
        Try
            Me.ClearErrors()
            IAMSTOPPING = False
            If MyListOfWorkers.Count = 0 Then
                SetException("No file maintenance items to execute", "StartMaintenance()", 331108)
                Return False
            End If

            For k = 0 To MyListOfWorkers.Count - 1
                With MyListOfWorkers.Item(MyListOfWorkers.Keys.Item(k))
                    .MinimumFileAge = Me.MinimumFileAgeInHours
                    With MyListOfWorkers.Item(MyListOfWorkers.Keys.Item(k))
                        If .IsRunning Then
                            .StopProcessing()
                            Threading.Thread.Sleep(50)
                        End If
                        .StartProcessing()
                    End With

                End With
            Next
            Return True
        Catch ex As Exception
            SetException(ex.Message, "DoMaintenance()", 1022389)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The outer events identify a worker by its folder rather than by its handle; each takes a
    ''' ByRef flag that, when set, stops every worker.
    ''' </summary>
    Public Event FileMaintenanceError(ByVal sFolder As String, ByVal sMessage As String, ByRef CancelMaintenance As Boolean)
    Public Event Working(ByVal sFolder As String, ByVal strMessage As String, ByRef CancelMaintenance As Boolean)
    Public Event PurgingFile(ByVal strFileName As String, ByRef CancelMaintenance As Boolean)
    Public Event IgnoringFile(ByVal strFileName As String, ByRef CancelMaintenance As Boolean)
    Public Event MaintenanceCompleted(ByVal sFolder As String, ByVal NumberOfFilesPurged As Integer, ByRef CancelMaintenance As Boolean)
    Public Event MaintenanceStarted(ByVal sFolder As String, ByRef CancelMaintenance As Boolean)

    ''' <summary>
    ''' A cancel here stops all workers; the worker's own flag is left False, so the pass notices
    ''' the stop through IAMSTOPPING once AnalyzeFolder returns.
    ''' </summary>
    Private Sub Handler_MaintenanceStarted(ByVal sHandle As String, ByVal sFolder As String, ByRef blnCancelOperation As Boolean)
        Try
            ' now find the actual worker provoking this event
            '
            Dim aWorker As UPFileMaintenance.FileMaintenanceWorker = Me.GetWorker(sHandle)
            Dim cancelThis As Boolean = False
            RaiseEvent MaintenanceStarted(sFolder, cancelThis)
            If cancelThis Then
                Me.StopMaintenance()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' If no worker matches the handle, reading MyFolder throws and the empty Catch drops the
    ''' event.
    ''' </summary>
    Private Sub Handler_SystemError(ByVal sHandle As String, ByVal sMessage As String)
        Try
            ' now find the actual worker provoking this event
            '
            Dim aWorker As UPFileMaintenance.FileMaintenanceWorker = Me.GetWorker(sHandle)
            Dim cancelThis As Boolean = False
            RaiseEvent FileMaintenanceError(aWorker.MyFolder, sMessage, cancelThis)
            If cancelThis Then
                Me.StopMaintenance()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Besides stopping all workers, a cancel is passed back through blnCancelOperation, so the
    ''' calling worker returns at once.
    ''' </summary>
    Private Sub Handler_Working(ByVal sHandle As String, ByVal strMessage As String, ByRef blnCancelOperation As Boolean)
        Try
            ' now find the actual worker provoking this event
            '
            Dim aWorker As UPFileMaintenance.FileMaintenanceWorker = Me.GetWorker(sHandle)
            Dim cancelThis As Boolean = False
            RaiseEvent Working(aWorker.MyFolder, strMessage, cancelThis)
            If cancelThis Then
                Me.StopMaintenance()
                blnCancelOperation = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Raised before the delete; a cancel here keeps the named file and ends the pass.
    ''' </summary>
    Private Sub Handler_PurgingFile(ByVal sHandle As String, ByVal strFileName As String, ByRef blnCancelOperation As Boolean)
        Try
            ' now find the actual worker provoking this event
            '
            Dim aWorker As UPFileMaintenance.FileMaintenanceWorker = Me.GetWorker(sHandle)
            Dim cancelThis As Boolean = False
            RaiseEvent PurgingFile(strFileName, cancelThis)
            If cancelThis Then
                Me.StopMaintenance()
                blnCancelOperation = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Raised for files newer than the cutoff; a cancel ends the pass like any other.
    ''' </summary>
    Private Sub Handler_IgnoringFile(ByVal sHandle As String, ByVal strFileName As String, ByRef blnCancelOperation As Boolean)
        Try
            ' now find the actual worker provoking this event
            '
            Dim aWorker As UPFileMaintenance.FileMaintenanceWorker = Me.GetWorker(sHandle)
            Dim cancelThis As Boolean = False
            RaiseEvent IgnoringFile(strFileName, cancelThis)
            If cancelThis Then
                Me.StopMaintenance()
                blnCancelOperation = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A cancel here cannot undo the finished pass, but it stops every other worker through
    ''' StopMaintenance.
    ''' </summary>
    Private Sub Handler_MaintenanceCompleted(ByVal sHandle As String, ByVal nFilesPurged As Integer)
        Try
            ' now find the actual worker provoking this event
            '
            Dim aWorker As UPFileMaintenance.FileMaintenanceWorker = Me.GetWorker(sHandle)
            Dim cancelThis As Boolean = False
            RaiseEvent MaintenanceCompleted(aWorker.MyFolder, nFilesPurged, cancelThis)
            If cancelThis Then
                Me.StopMaintenance()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for an empty folder and records the error; otherwise it builds a worker,
    ''' subscribes the parent's handlers, and adds it to the list.
    ''' </summary>
    Public Function AddFolderAndFileExtension(ByVal strFolder As String, ByVal strFileExtension As String) As Boolean
        Dim k As Integer
        Dim v As New List(Of String)
        Try
            If Len(strFolder) = 0 Then
                SetException("Invalid folder!", "AddFolderAndFileExtension()", 9001237)
                Return False
            End If
            ' Guarantees a trailing backslash, since the worker builds file paths by plain
            ' concatenation.
            Dim sFolderToUse As String = Me.MyHL7Controller.Utilities.AddABackSlash(strFolder)

            ' Example: "hl7,,txt" yields "hl7" and "txt"; empty entries are dropped, but entries
            ' are not trimmed, so " txt" keeps its space.
            If Len(strFileExtension) > 0 Then
                Dim s() As String = strFileExtension.Split(","c)
                For j = 0 To UBound(s)
                    If Len(s(j)) > 0 Then
                        v.Add(s(j))
                    End If
                Next
            End If

            Dim newWorker As New UPFileMaintenance.FileMaintenanceWorker()
            With newWorker
                .ParentFM = Me
                ' A fresh GUID per call means adding the same folder twice creates two independent
                ' workers rather than a duplicate-key error.
                .MyHandle = Guid.NewGuid.ToString
                .MyFolder = sFolderToUse
                For k = 0 To v.Count - 1
                    .MyExtensions.Add(v(k))
                Next

                AddHandler newWorker.MaintenanceStarted, AddressOf Me.Handler_MaintenanceStarted
                AddHandler newWorker.IgnoringFile, AddressOf Me.Handler_IgnoringFile
                AddHandler newWorker.MaintenanceCompleted, AddressOf Me.Handler_MaintenanceCompleted
                AddHandler newWorker.PurgingFile, AddressOf Me.Handler_PurgingFile
                AddHandler newWorker.SystemError, AddressOf Me.Handler_SystemError
                AddHandler newWorker.Working, AddressOf Me.Handler_Working
                ' One-based position at the time of adding; it is not renumbered when the list is
                ' cleared.
                .Index = MyListOfWorkers.Count + 1

            End With

            MyListOfWorkers.Add(newWorker.MyHandle, newWorker)
            Return True

        Catch ex As Exception
            SetException(ex.Message, "AddFolderAndFileExtension()", 104812)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Refuses with error 981231 while any worker is mid-pass. Otherwise each worker's handlers are
    ''' unsubscribed before the list is emptied, so a later event from a removed worker does not
    ''' reach this object.
    ''' </summary>
    Public Function Clear() As Boolean
        Try
            Me.ClearErrors()

            If Me.IsRunning Then
                SetException("File maintenance is currently running.", "Clear()", 981231)
                Return False
            End If

            With MyListOfWorkers
                For k = 0 To MyListOfWorkers.Count - 1
                    With MyListOfWorkers.Item(MyListOfWorkers.Keys.Item(k))
                        RemoveHandler .MaintenanceStarted, AddressOf Me.Handler_MaintenanceStarted
                        RemoveHandler .IgnoringFile, AddressOf Me.Handler_IgnoringFile
                        RemoveHandler .MaintenanceCompleted, AddressOf Me.Handler_MaintenanceCompleted
                        RemoveHandler .PurgingFile, AddressOf Me.Handler_PurgingFile
                        RemoveHandler .SystemError, AddressOf Me.Handler_SystemError
                        RemoveHandler .Working, AddressOf Me.Handler_Working
                    End With
                Next
                .Clear()
            End With
            Return True
        Catch ex As Exception
            SetException(ex.Message, "Clear()", 1227491)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Without a valid license MyHL7Controller stays Nothing, and adding folders then fails.
    ''' </summary>
    Friend Sub New(ByVal oParentController As UltraPortHL7Controller)
        If oParentController.LicenseIsValid Then
            MyHL7Controller = oParentController
        End If

    End Sub

    ''' <summary>
    ''' Set by StartMaintenance and StopMaintenance; the workers keep their own flag, and that flag
    ''' is the one their passes check.
    ''' </summary>
    Private IAMSTOPPING As Boolean = False

End Class
