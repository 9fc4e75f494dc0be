Imports MindRayTORDENEX472

''' <summary>
''' The outside host's part: drives the MindRay (or EDAN) server panel through 011's controllers,
''' one step per argument after the interface folder, printing each result.
''' Steps: config, launch, launchauto, launchhidden, start, stop, show, hide, status, close, wait.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: MindRayControlExample.exe mindray|edan <interface folder> step [step ...]")
            Return 2
        End If
        Dim isEdan As Boolean = args(0).ToLower = "edan"
        ' A full path ending in this system's separator, so the programs start from their own folder.
        Dim folder As String = IO.Path.GetFullPath(args(1)).TrimEnd("/"c, "\"c) & IO.Path.DirectorySeparatorChar
        Dim c As Object
        If isEdan Then c = New TORDENEXEdanController(folder) Else c = New TORDENEXMindRayController(folder)
        Console.WriteLine("InterfaceIsRunnable: " & c.InterfaceIsRunnable & " " & c.LastError)
        If Not c.InterfaceIsRunnable Then Return 1
        For Each s As String In args.Skip(2)
            Dim ok As Boolean
            Select Case s.ToLower
                Case "config" : ok = c.LaunchConfigurationProgram()
                Case "launch" : ok = If(isEdan, c.LaunchEDANServer(), c.LaunchMindRayServer())
                Case "launchauto" : ok = If(isEdan, c.LaunchEDANServer(True), c.LaunchMindRayServer(True))
                Case "launchhidden" : ok = If(isEdan, c.LaunchEDANServer(True, True), c.LaunchMindRayServer(True, True))
                Case "start" : ok = c.StartHL7Interface()
                Case "stop" : ok = c.StopHL7Interface()
                Case "show" : ok = If(isEdan, c.ShowEDANServer(), c.ShowMindRayServer())
                Case "hide" : ok = If(isEdan, c.HideEDANServer(), c.HideMindRayServer())
                Case "close" : ok = If(isEdan, c.CloseEDANServer(), c.CloseMindRayServer())
                Case "wait" : c.Utilities.BlockAndWaitFor(3000) : ok = True
                Case "status"
                    ok = c.UpdateStatus()
                    ' The reply arrives on the socket after UpdateStatus returns.
                    c.Utilities.BlockAndWaitFor(1000)
                    Console.WriteLine("  message: " & c.LASTSTATUSMESSAGE)
                    Console.WriteLine("  status: " & c.GetStatus().StatusMessageString)
                Case Else : Console.WriteLine("Unknown step " & s) : Return 2
            End Select
            Console.WriteLine(s & ": " & ok & " " & c.LastError)
            c.Utilities.BlockAndWaitFor(500)
        Next
        Return 0
    End Function
End Module
