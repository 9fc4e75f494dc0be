Imports System.Globalization

''' <summary>
''' Reads an HL7 numeric (NM) value such as "-12.5". Text that is not a number leaves Converted
''' False and NumericValue 0.
''' </summary>
Public Class HL7NumberConverter
    Public ReadOnly Property Converted As Boolean = False
    Public ReadOnly Property NumericValue As Double = 0

    Public Sub New()
    End Sub
    Public Sub New(strValue As String)
        Convert(strValue)
    End Sub

    Public Function Convert(strValue As String) As Boolean
        _NumericValue = 0
        _Converted = Double.TryParse(Trim(strValue), NumberStyles.Float, CultureInfo.InvariantCulture, _NumericValue)
        If Not _Converted Then _NumericValue = 0
        Return _Converted
    End Function
End Class

''' <summary>
''' Reads an HL7 time stamp (TS): YYYY[MM[DD[HH[MM[SS[.S]]]]]][+/-ZZZZ]. The offset is dropped and
''' the time is kept as written. Text that is not a time stamp leaves Converted False and Datevalue
''' at Date.MinValue.
''' </summary>
Public Class HL7DateConverter
    Public ReadOnly Property Converted As Boolean = False
    Public ReadOnly Property Datevalue As Date = Date.MinValue

    Public Sub New()
    End Sub
    Public Sub New(strHL7Date As String)
        ConvertToDate(strHL7Date)
    End Sub

    ''' <summary>
    ''' The date as the long HL7 form yyyyMMddHHmmss, e.g. "20240131235959".
    ''' </summary>
    Public ReadOnly Property HL7LongDateTimeString As String
        Get
            Return Datevalue.ToString("yyyyMMddHHmmss")
        End Get
    End Property

    Public Function ConvertToDate(strHL7Date As String) As Boolean
        _Converted = False
        _Datevalue = Date.MinValue
        Dim strValue As String = Trim(strHL7Date)
        Dim nZone As Integer = strValue.IndexOfAny({"+"c, "-"c})
        If nZone >= 0 Then strValue = strValue.Substring(0, nZone)
        Dim strFraction As String = ""
        Dim nPoint As Integer = strValue.IndexOf("."c)
        If nPoint >= 0 Then
            strFraction = strValue.Substring(nPoint)
            strValue = strValue.Substring(0, nPoint)
        End If
        Dim strFormats() As String = {"yyyy", "yyyyMM", "yyyyMMdd", "yyyyMMddHH", "yyyyMMddHHmm", "yyyyMMddHHmmss"}
        Dim dtValue As Date
        If strValue.Length Mod 2 <> 0 OrElse strValue.Length < 4 OrElse strValue.Length > 14 Then Return False
        If Not Date.TryParseExact(strValue, strFormats((strValue.Length - 4) \ 2), CultureInfo.InvariantCulture, DateTimeStyles.None, dtValue) Then Return False
        If strFraction.Length > 0 Then
            Dim dblFraction As Double
            If strValue.Length <> 14 OrElse Not Double.TryParse("0" & strFraction, NumberStyles.Float, CultureInfo.InvariantCulture, dblFraction) Then Return False
            dtValue = dtValue.AddTicks(CLng(dblFraction * TimeSpan.TicksPerSecond))
        End If
        _Datevalue = dtValue
        _Converted = True
        Return True
    End Function
End Class
