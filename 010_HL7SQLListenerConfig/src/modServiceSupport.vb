Imports System.IO
Imports UltraPortHL7FW462

''' <summary>
''' Message boxes and the installation of the listener services. A service is installed or removed
''' by running the framework's InstallUtil on the service program in the installation folder.
''' </summary>
Module modServiceSupport

    Public Sub InfoBox(ByVal sMsg As String, Optional ByVal sTitle As String = "Info")
        MessageBox.Show(sMsg, sTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Function InstallAService(ByVal strExeName As String) As Boolean
        Return RunInstallUtil(strExeName, "")
    End Function

    Public Function RemoveAService(ByVal strExeName As String) As Boolean
        Return RunInstallUtil(strExeName, "/uninstall ")
    End Function

    ''' <summary>
    ''' Runs InstallUtil from the running framework's folder on the named program in the installation
    ''' folder and waits for it.
    ''' A missing program or a failed run is shown with InstallUtil's output and returns False.
    ''' </summary>
    Private Function RunInstallUtil(ByVal strExeName As String, ByVal strSwitch As String) As Boolean
        Try
            Dim strFolder As String = (New UltraPortHL7Controller.HL7Utilities).InstallationFolder
            Dim strExe As String = strFolder & strExeName
            If Not File.Exists(strExe) Then
                MessageBox.Show("Service program not found in the installation folder!" & DoubleNewLine() & strExe, "Error")
                Return False
            End If
            Dim strTool As String = Path.Combine(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), "installutil.exe")
            ' The program is named from its own folder: a full path could be read as a switch.
            Dim oInfo As New ProcessStartInfo(strTool, strSwitch & DQuote(strExeName))
            oInfo.WorkingDirectory = strFolder
            oInfo.UseShellExecute = False
            oInfo.CreateNoWindow = True
            oInfo.RedirectStandardOutput = True
            Using oProcess As Process = Process.Start(oInfo)
                Dim strOutput As String = oProcess.StandardOutput.ReadToEnd()
                oProcess.WaitForExit()
                If oProcess.ExitCode <> 0 Then
                    MessageBox.Show(strOutput, "Error: " & strExeName)
                    Return False
                End If
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error: " & strExeName)
            Return False
        End Try
    End Function

End Module
