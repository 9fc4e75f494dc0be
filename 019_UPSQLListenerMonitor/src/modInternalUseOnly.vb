''' <summary>
''' The activation handle the suite's programs pass to UltraPortHL7Controller.
''' </summary>
Module modInternalUseOnly
    Friend ACTIVATIONHANDLE As String = "ACTIVATE-EA86F675F0324D979765D6A07C"
End Module

''' <summary>
''' A profile's listener as the last poll found it; stored as an Integer in ProfilesDataTable.
''' </summary>
Public Enum ListenerOnlineState As Integer
    enUnknown = 0
    enOffline = 1
    enOnline = 2
End Enum
