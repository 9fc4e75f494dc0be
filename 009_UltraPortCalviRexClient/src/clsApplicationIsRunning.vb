''' <summary>
''' Reports whether a process with the given name is running. It first compares process names
''' case-insensitively against GetProcessesByName, then falls back to FindProgramProcess. Any
''' exception yields False instead of propagating.
''' </summary>
Class clsApplicationIsRunning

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
            If UltraPortHL7Controller.HL7Utilities.FindProgramProcess(ApplicationName) IsNot Nothing Then Return True

            Return False
        Catch
            Return False
        End Try
    End Function

 
End Class
