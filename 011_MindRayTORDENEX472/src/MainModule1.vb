' Holds module-wide handle strings, three TCP port numbers for status and API traffic, and the
' shared date format string.
Option Explicit On
Option Strict On
Option Infer Off
Module MainModule1
    Friend ACTIVATIONHANDLE As String = "ACTIVATE-EA86F675F0324D979765D6A07C"
    Friend CLIENTCOMMANDLINE As String = "START-DFPPOR0977SDLRILHEOD979765D6A07C"
    Friend SERVERSTATUSPORTNUMBER As Integer = 59033
    Friend CLIENTSTATUSPORTNUMBER As Integer = 59034
    Friend SERVERAPIPORTNUMBER As Integer = 59032
    Friend UNIVERSALDATEFORMAT As String = "yyyy-MM-dd HH:mm:ss"
End Module
