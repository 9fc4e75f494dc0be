''' <summary>
''' Conversion helpers for database values, a universal timestamp format and enums for schema
''' maintenance and warning levels. StringFromDB and IntFromDB catch any conversion exception and
''' return a fallback, so row readers never throw on bad column values.
''' </summary>
Module ModDatabase


#Region "Global Constants"
    ' ========================================================================================
    Public Const DTFormatUniversal As String = "yyyy-MM-dd HH:mm:ss.fff"
    ' ========================================================================================
#End Region

#Region "Database Functions"

    Public Function StringFromDB(ByVal var As Object) As String
        Try
            ' Nothing makes ToString throw, and the catch then returns "". DBNull.Value.ToString
            ' already returns an empty string.
            Return var.ToString
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function IntFromDB(ByVal var As Object, Optional intDefault As Integer = 0) As Object
        Try
            ' CInt rounds to the nearest even number: "2.5" gives 2 and "3.5" gives 4. DBNull or
            ' text that isn't a number throws, and the catch then returns intDefault, for example
            ' 0.
            Return CInt(var)
        Catch ex As Exception
            Return intDefault
        End Try

    End Function
#End Region

#Region "Schema Maintenance Definitions"
    '=============================================================================================================================================================================
    Friend Enum DBBaseDataTypeEnum        ' Note base type codes.

        BDT_String
        BDT_Date
        BDT_Numeric
        BDT_BlobText
        BDT_Other
    End Enum
    '=============================================================================================================================================================================
#End Region

#Region "Schema Automated Maintenance and Monitoring"
    Public Enum SQL_SCHEMAMAINTENANCELEVEL
        enSQLNoMaintenance = -1
        enSQLDaily = 0
        enSQLWeekly = 1
    End Enum
    Public Enum SQL_SCHEMAWARNINGLEVEL
        enSQLNoWarning = -1
        enSQLWarning = 0
        enSQLError = 1
        enSQLColumnC0 = 2
    End Enum

#End Region

End Module
