Module Module1
    Public Const DateFormatStringMS As String = "yyyyMMddHHmmssfff"                     ' Globally Unique To Millisecond Dates
    Public Const DateFormatStringSS As String = "yyyyMMddHHmmss"                        ' Globally Unique To Second Dates
    ''' <summary>
    ''' Passed to the UltraPortHL7Controller constructor before the profile is validated.
    ''' </summary>
    Friend ACTIVATIONHANDLE As String = "ACTIVATE-YOUR-ACTIVATION-HANDLE"
End Module
