Class clsApplicationIsRunning

	''' <summary>
	''' Matches the process name without regard to case. Any failure while listing processes is
	''' reported as not running.
	''' </summary>
	Public Function IsApplicationRunning(ByVal ApplicationName As String) As Boolean
        Try
            Dim aProcesses() As Process = Process.GetProcessesByName(ApplicationName)
            If aProcesses IsNot Nothing Then
                For Each p As Process In aProcesses
                    If p.ProcessName.ToUpper = ApplicationName.ToUpper Then
                        Return True
                    End If
                Next

            End If
            If MonoProcess(ApplicationName) IsNot Nothing Then Return True

            Return False
        Catch
            Return False
        End Try
    End Function

 
    ''' <summary>
    ''' Under Mono a program runs in the runtime's process (named "mono..."), whose command line
    ''' names the program's .exe. Nothing when no such process runs.
    ''' </summary>
    Public Shared Function MonoProcess(ApplicationName As String) As Process
        For Each p As Process In Process.GetProcesses()
            Try
                If p.ProcessName.StartsWith("mono") AndAlso IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ChrW(0)).Skip(1).Any(Function(a) IO.Path.GetFileName(a).ToUpper = ApplicationName.ToUpper & ".EXE") Then Return p
            Catch
            End Try
        Next
        Return Nothing
    End Function
End Class
