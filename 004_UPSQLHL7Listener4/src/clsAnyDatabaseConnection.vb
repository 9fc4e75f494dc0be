' Wraps one UltraPortAPIs object, built from an APIKeyReader, and passes connection settings, SQL
' execution and HL7 message import through to it. Each failure it reports is copied into a local
' HL7Exception, which callers read through LastError and IsError. Most methods first clear that
' exception, then call through, then copy MyAPIs.LastException when the call fails. Thrown
' exceptions are caught and recorded with a method label and a number. ValidateSchemaForListener
' needs IsRunnable, then VerifySchemaInfo to open and cache SchemaTablesInfo, before it checks the
' required tables, columns and, optionally, the inbound stored procedure. The platform predicates
' all derive from the SchemaType captured in the constructor.
Imports SchemaEngineAPI
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports MySql.Data.MySqlClient

''' <summary>
''' Holds three pieces of state: the MyAPIs wrapper, the cached MySchemaInfo and the shared
''' _LastException slot. Callers must read IsError or LastError after a call, because failures
''' return False, "" or empty objects rather than throwing.
''' </summary>
Class clsAnyDatabaseConnection

    ''' <summary>
    ''' Set once in the constructor from the key reader. The Unknown default makes
    ''' IsValidDatabaseConnn False and makes CreateNewDBSQLUpdater refuse to build an updater.
    ''' </summary>
    Private MySchemaType As APIKeyPlatform = APIKeyPlatform.Unknown
    Private _APIKeyValue As String = ""
    ''' <summary>
    ''' The value is read from MyAPIs on each access.
    ''' </summary>
    Friend ReadOnly Property APIKeyValue As String
        Get
            Return MyAPIs.APIKeyValue
        End Get
    End Property
    ''' <summary>
    ''' Delegates the import to MyAPIs, which returns a transaction key. An empty key means failure:
    ''' MyAPIs' exception is copied here and "" is returned. On success the key is also stored in
    ''' the received message's Tag. Every failure path returns "", so callers test for an empty
    ''' result and then read LastError.
    ''' </summary>
    Public Function ImportHL7Message(obHL7Message As UltraPortHL7FW462.ListenerHL7Message, blnIncludeMessageIDInACKS As Boolean, blnRunStoredProcedure As Boolean, StoredProcedureName As String) As String
        Try
            ' Clearing first keeps an error left by an earlier call from making IsError True after
            ' a successful import.
            Me.ClearErrors()
            Dim strTransactionKey = Me.MyAPIs.ImportHL7Message(obHL7Message, blnIncludeMessageIDInACKS, blnRunStoredProcedure, StoredProcedureName)
            If strTransactionKey.Length = 0 Then
                Me.LastException.SetException(Me.MyAPIs.LastException)
                Return ""
            End If

            obHL7Message.HL7MessageReceived.Tag = strTransactionKey
            Return strTransactionKey
        Catch ex As Exception
            SetException(ex.Message, "ImportHL7Message()", 900202)
            Return ""
        End Try
    End Function
    Friend ReadOnly Property SchemaType As APIKeyPlatform
        Get
            Return MySchemaType
        End Get
    End Property
    Public ReadOnly Property SchemaPrefix As String
        Get
            Return Me.MyAPIs.Profile.SchemaPrefix
        End Get
    End Property
    ''' <summary>
    ''' Reading this property has a side effect. On False it copies MyAPIs' exception into
    ''' LastException. On True it leaves any earlier error untouched.
    ''' </summary>
    Public ReadOnly Property IsRunnable As Boolean
        Get
            If Not MyAPIs.IsRunnable Then
                LastException.SetException(MyAPIs.LastException)
                Return False
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Caches schema information. Once SchemaTableCount is above zero, later calls return True
    ''' without touching the database unless blnRefresh is True. Otherwise it verifies the
    ''' connection and rebuilds SchemaTablesInfo from this object.
    ''' </summary>
    Friend Function VerifySchemaInfo(Optional blnRefresh As Boolean = False) As Boolean
        Try

            If MySchemaInfo.SchemaTableCount > 0 AndAlso blnRefresh = False Then
                Return True
            End If
            ' VerifyConnection has already recorded the reason for failure, so this just returns
            ' False.
            If VerifyConnection() = False Then
                Return False
            End If
            ' The cached info is replaced before the count check, so a rebuild that finds no
            ' tables still discards the earlier cache.
            MySchemaInfo = New SchemaTablesInfo(Me)
            If MySchemaInfo.SchemaTablesCollection.Count = 0 Then
                SetException("No Schema Tables detected! You need to create the SQL Schema Tables in the UltraPort SQL Schema Engine.", "VerifySchema()", 500399)
                Return False
            End If
            Return (MySchemaInfo.SchemaTablesCollection.Count <> 0)
        Catch ex As Exception
            SetException(ex.Message, "VerifySchemaInfo()", 450299)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Checks, in order: runnable settings, schema info, and the master table with its APIKey and
    ''' APIKeyModified columns. Then the main, maintenance, manifest, ACKs, queue users, queue users
    ''' audit and queue templates tables. Then the first MSH segment table with MSH_F5_C0, and the
    ''' first PID segment table with PID_F1_C0 and PID_F5_C0. The stored procedure is checked last,
    ''' and only when asked for. The first failed check closes the connection, records an exception
    ''' and returns False.
    ''' </summary>
    Public Function ValidateSchemaForListener(blnRunStoredProcedure As Boolean, StoredProcedureName As String) As Boolean
        Try
            ' IsRunnable has already copied the reason into LastException.
            If Me.IsRunnable = False Then Return False
            If Me.VerifySchemaInfo = False Then
                Return False
            End If
            With MySchemaInfo
                If .SchemaTableInfo(.SchemaMasterTableName).IsInCatalog = False Then
                    ' CloseConnection calls ClearErrors, so SetException must follow it here;
                    ' reversing the two lines would wipe the message just recorded.
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If
                With .SchemaTableInfo(.SchemaMasterTableName)
                    ' Item is tested as a per-column flag on the master table. A False for either
                    ' APIKey column fails validation with the same 43001 code as a missing table.
                    If .Item("APIKey") = False Then
                        CloseConnection()
                        SetException("A cursory table check shows that some required tables or fields are missing.", "ValidateSchema()", 43001)
                        Return False
                    End If
                    If .Item("APIKeyModified") = False Then
                        CloseConnection()
                        SetException("A cursory table check shows that some required tables or fields are missing.", "ValidateSchema()", 43001)
                        Return False
                    End If
                End With

                If .SchemaTableInfo(.MainTableName).IsInCatalog = False Then
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If

                Dim strTableName As String
                ' The tables below are checked one at a time through strTableName. Each check
                ' repeats the same close, record and return pattern.
                strTableName = .MaintenanceTableName
                If .SchemaTableInfo(strTableName).IsInCatalog = False Then
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If

                strTableName = .ManifestTableName
                If .SchemaTableInfo(strTableName).IsInCatalog = False Then
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If

                strTableName = .MessageACKSTableName
                If .SchemaTableInfo(strTableName).IsInCatalog = False Then
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If

                strTableName = .QueueUsersTableName
                If .SchemaTableInfo(strTableName).IsInCatalog = False Then
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If

                strTableName = .QueueUsersAuditTableName
                If .SchemaTableInfo(strTableName).IsInCatalog = False Then
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If

                strTableName = .QueueTemplatesTableName
                If .SchemaTableInfo(strTableName).IsInCatalog = False Then
                    CloseConnection()
                    SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                    Return False
                End If
                ' SchemaSegmentTableName("MSH", 1) gives the name of the first MSH segment table.
                ' The table must be in the catalog and must carry the MSH_F5_C0 column.
                strTableName = .SchemaSegmentTableName("MSH", 1)
                With .SchemaTableInfo(strTableName)
                    If .IsInCatalog = False Then
                        CloseConnection()
                        SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                        Return False
                    End If

                    If .Item("MSH_F5_C0") = False Then
                        CloseConnection()
                        SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                        Return False
                    End If

                End With
                ' The PID segment table needs two columns, PID_F1_C0 and PID_F5_C0; either missing
                ' fails with the "required elements" message.
                strTableName = .SchemaSegmentTableName("PID", 1)
                With .SchemaTableInfo(strTableName)
                    If .IsInCatalog = False Then
                        CloseConnection()
                        SetException("A cursory table check shows that some required tables are missing.", "ValidateSchema()", 43001)
                        Return False
                    End If
                    If .Item("PID_F1_C0") = False Then
                        CloseConnection()
                        SetException("A cursory table check shows that some required elements are missing.", "ValidateSchema()", 43001)
                        Return False
                    End If
                    If .Item("PID_F5_C0") = False Then
                        CloseConnection()
                        SetException("A cursory table check shows that some required elements are missing.", "ValidateSchema()", 43001)
                        Return False
                    End If
                End With
            End With
            '  If you get here we are golden..
            'check stored procedure.
            If blnRunStoredProcedure = True Then
                ' Errors are cleared so that the IsError checks after each OpenSQLDataTable
                ' reflect only the procedure lookups.
                Me.ClearErrors()
                ' IsMySQL is False whenever IsMicrosoftSQL is True, so at most one of the two
                ' lookup branches runs. The SQL Server branch queries the sys catalog views.
                If Me.IsMicrosoftSQL Then

                    ' The procedure name is quoted with SQuote and concatenated into the query
                    ' text.
                    Dim strSQL As String = "Select * from sys.procedures Where name = " & SQuote(StoredProcedureName)
                    Dim SQLProcedureNames = OpenSQLDataTable(strSQL, "SQLTABLE")
                    If Me.IsError Then Return False
                    ' A zero-row result means no procedure has that name, reported as 331009.
                    If SQLProcedureNames.Rows.Count = 0 Then
                        CloseConnection()
                        SetException($"Stored Procedure: {StoredProcedureName} not found!", "ValidateSchema()", 331009)
                        Return False
                    End If
                    '  Look For Parameters
                    strSQL = "Select * From sys.parameters where object_id = " & SQuote(SQLProcedureNames.Rows(0).Item("object_id").ToString)
                    ' Reuses the variable to load the parameter rows of the first matching
                    ' procedure, looked up by its object_id. The count must be exactly 1. For
                    ' example, a two-parameter procedure yields 2 rows and fails with 443300. Only
                    ' the count is compared, not the parameter type.
                    SQLProcedureNames = OpenSQLDataTable(strSQL, "SQLTABLE")
                    If Me.IsError Then Return False
                    If SQLProcedureNames.Rows.Count <> 1 Then
                        CloseConnection()
                        SetException($"Stored procedures for an inbound processor MUST accept ONE (1) parameter (of type Varchar). Your procedure takes {SQLProcedureNames.Rows.Count.ToString} SQL Parameters.", "ValidateSchema()", 443300)
                        Return False
                    End If

                End If
                ' This branch runs for any known platform that is not Microsoft, which includes
                ' both MySQL and MySQLOdbc. It uses INFORMATION_SCHEMA, scoped to DatabaseName.
                If Me.IsMySQL Then
                    '   here we need to check mySQL for stored procedure and see if it takes a single string argument.
                    Dim strSQL As String

                    '  see if stored procedure exists
                    strSQL = "Select * From INFORMATION_SCHEMA.ROUTINES  Where Routine_Schema = " & SQuote(Me.DatabaseName) & " AND Routine_Name = " & SQuote(StoredProcedureName)
                    ' Matches on Routine_Schema and Routine_Name, so a procedure with the same
                    ' name in another database is not found.
                    Dim SQLProcedureNames = OpenSQLDataTable(strSQL, "SQLProcedureNames")
                    If Me.IsError Then Return False

                    If SQLProcedureNames.Rows.Count = 0 Then
                        CloseConnection()
                        SetException($"There was no stored procedure named [{StoredProcedureName}] found in this database!", "ValidateSchema()", 540038)
                        Return False
                    End If

                    ' The parameter rows are matched by Specific_Schema and Specific_Name. As in
                    ' the SQL Server branch, exactly one row is required, otherwise it fails with
                    ' 403998.
                    strSQL = "Select * From INFORMATION_SCHEMA.PARAMETERS  Where Specific_Schema = " & SQuote(Me.DatabaseName) & " AND Specific_Name = " & SQuote(StoredProcedureName)
                    SQLProcedureNames = OpenSQLDataTable(strSQL, "SQLProcedureNames")
                    If Me.IsError Then Return False

                    If SQLProcedureNames.Rows.Count <> 1 Then
                        CloseConnection()
                        SetException($"Stored procedures for an inbound processor MUST accept ONE (1) parameter (of type Varchar). Your procedure takes {SQLProcedureNames.Rows.Count.ToString} SQL Parameters.", "ValidateSchema()", 403998)
                        Return False
                    End If
                End If
            End If
            ' The success path closes the connection opened by VerifySchemaInfo and the lookups,
            ' then clears errors, so a True result leaves IsError False.
            CloseConnection()
            ClearErrors()
            Return True 'Got this far FINE!!
        Catch ex As Exception
            SetException(ex.Message, "ValidateSchema()", 433100)
            Return False
        End Try
    End Function
    Friend ReadOnly Property IsODBC As Boolean
        Get
            ' True only for the two ODBC platform values.
            If SchemaType = APIKeyPlatform.MySQLOdbc Or SchemaType = APIKeyPlatform.MSOdbc Then Return True
            Return False
        End Get
    End Property
    Friend ReadOnly Property IsMySQL As Boolean
        Get
            ' Any known platform that is not Microsoft counts as MySQL here; Unknown always gives
            ' False.
            If IsValidDatabaseConnn = False Then
                Return False
            End If
            If Me.IsMicrosoftSQL = True Then Return False
            Return True
        End Get
    End Property
    Friend ReadOnly Property IsValidDatabaseConnn As Boolean
        Get
            ' Unknown is the only platform value treated as invalid.
            If SchemaType = APIKeyPlatform.Unknown Then Return False
            Return True
        End Get
    End Property
    Friend ReadOnly Property IsMicrosoftSQL As Boolean
        Get
            ' Covers both native SQL Server and SQL Server over ODBC.
            If SchemaType = APIKeyPlatform.MSSQL Or SchemaType = APIKeyPlatform.MSOdbc Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Starts empty; VerifySchemaInfo fills it and ValidateSchemaForListener reads it.
    ''' </summary>
    Friend MySchemaInfo As New SchemaTablesInfo
    ''' <summary>
    ''' Created once in the constructor. Connection state, SQL execution and settings all come from
    ''' it.
    ''' </summary>
    Private MyAPIs As UltraPortAPIs
    Friend MyKeyReader As APIKeyReader
    ''' <summary>
    ''' The single error slot that every method here writes to and that LastError and IsError read.
    ''' </summary>
    Private _LastException As New UltraPortHL7FW462.HL7Exception

    ''' <summary>
    ''' Copies the platform type, then builds the API wrapper. A setup error inside UltraPortAPIs is
    ''' recorded, but construction still completes, so callers should check IsError after New.
    ''' </summary>
    Public Sub New(oKeyReader As APIKeyReader)

        MyKeyReader = oKeyReader
        MySchemaType = oKeyReader.SchemaType

        MyAPIs = New UltraPortAPIs(MyKeyReader)

        If MyAPIs.IsError Then
            LastException.SetException(MyAPIs.LastException)
        End If

    End Sub

    Public ReadOnly Property APIKeyReport As String
        Get
            Return MyAPIs.APIKeyReport
        End Get
    End Property
    Public ReadOnly Property AutoTrain As Boolean
        Get
            Return MyAPIs.AutoTrain
        End Get
    End Property
    Public ReadOnly Property ConnectionString As String
        Get
            Return MyAPIs.ConnectionString
        End Get
    End Property
    Friend ReadOnly Property DBConnectionState As ConnectionState
        Get
            Return Me.MyAPIs.DBConnectionState
        End Get
    End Property
    Friend ReadOnly Property IsConnected As Boolean
        Get
            ' Closed and Broken count as disconnected. Every other state, such as Open,
            ' Connecting, Executing or Fetching, counts as connected.
            Select Case DBConnectionState
                Case ConnectionState.Closed
                    Return False
                Case ConnectionState.Broken
                    Return False
                Case Else
                    '      Open
                    '   connecting
                    '       Executing
                    '       fetching
                    Return True
            End Select

        End Get
    End Property

    Public ReadOnly Property UserID As String
        Get
            Return MyAPIs.UserID
        End Get
    End Property
    Public ReadOnly Property Password As String
        Get
            Return MyAPIs.Password
        End Get
    End Property
    Public ReadOnly Property ConnectionTimeout As Integer
        Get
            ' ODBC profiles use a fixed 60; other profiles use the profile's ConnectionTimeOut.
            With Me.MyAPIs.Profile
                If .IsODBC Then
                    Return 60
                End If
                Return .ConnectionTimeOut
            End With
        End Get
    End Property
    Public ReadOnly Property UseTrustedConnection As Boolean
        Get
            Return Me.MyAPIs.UseTrustedConnection
        End Get
    End Property
    Public ReadOnly Property ServerName As String
        Get
            Return MyAPIs.ServerName
        End Get
    End Property
    Public ReadOnly Property DSN As String
        Get
            Return MyAPIs.DSN
        End Get
    End Property
    Public ReadOnly Property Catalog As String
        Get
            Return MyAPIs.Catalog
        End Get
    End Property
    Public ReadOnly Property DatabaseName As String
        Get
            Return MyAPIs.DatabaseName
        End Get
    End Property
    Public ReadOnly Property UsePortNumber As Boolean
        Get
            Return MyAPIs.UsePortNumber
        End Get
    End Property
    Public ReadOnly Property RequireSSL As Boolean
        Get
            Return MyAPIs.RequireSSL
        End Get
    End Property
    Public ReadOnly Property PortNumber As Integer
        Get
            Return MyAPIs.PortNumber
        End Get
    End Property

    Public ReadOnly Property UseAzureConnnection
        Get
            Return MyAPIs.UseAzureConnection
        End Get
    End Property
    Public ReadOnly Property UseMsDataShape As Boolean
        Get
            Return MyAPIs.UseAzureConnection
        End Get
    End Property
    Public ReadOnly Property UseODBCLogin As Boolean
        Get
            Return MyAPIs.UseODBCLogin
        End Get
    End Property
    Public ReadOnly Property ODBCLogin As String
        Get
            Return MyAPIs.Profile.ODBCLogin
        End Get
    End Property
    Public ReadOnly Property ODBCPassword As String
        Get
            Return MyAPIs.Profile.ODBCPassword
        End Get
    End Property
    Public ReadOnly Property CommandTimeout As Integer
        Get
            ' ODBC profiles use a fixed 60. Otherwise the result is five times the connection
            ' timeout, for example 30 gives 150.
            With Me.MyAPIs.Profile
                If .IsODBC Then
                    Return 60
                End If
                Return .ConnectionTimeOut * 5
            End With
        End Get
    End Property


    Public ReadOnly Property RecordsAffected As Integer
        Get
            ' Reflects only the most recent SQL statement run through MyAPIs.
            Return MyAPIs.RecordsAffectedByLastSQL
        End Get
    End Property
    Public ReadOnly Property Info As String
        Get
            Return MyAPIs.APIKeyReport
        End Get
    End Property
    ''' <summary>
    ''' Clears errors before closing, so any error recorded earlier is lost. On failure the result
    ''' holds MyAPIs' close error instead.
    ''' </summary>
    Friend Function CloseConnection() As Boolean
        Try
            ClearErrors()
            Dim blnSuccess = MyAPIs.CloseConnection
            If blnSuccess = False Then
                LastException.SetException(MyAPIs.LastException)
            End If
            Return blnSuccess
        Catch ex As Exception
            SetException(ex.Message, "CloseConnection", 349001)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The return value comes from the current connection state via IsConnected, not from
    ''' MyAPIs.OpenConnection itself. On a thrown exception it closes first and records the message
    ''' afterwards, because closing clears errors.
    ''' </summary>
    Friend Function OpenConnection() As Boolean
        Try
            ClearErrors()
            If MyAPIs.OpenConnection = False Then
                LastException.SetException(MyAPIs.LastException)
            End If
            Return IsConnected
        Catch ex As Exception
            CloseConnection()
            SetException(ex.Message, "OpenConnection()", 7210945)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Verifies the connection and then closes it, so a successful test leaves no open connection
    ''' and no error.
    ''' </summary>
    Friend Function TestConnnection() As Boolean
        Try
            If VerifyConnection() = False Then
                Return False
            End If
            CloseConnection()
            ClearErrors()
            Return True
        Catch ex As Exception
            SetException(ex.Message, "TestConnection()", 49400)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Does not clear LastException beforehand, so an error recorded earlier stays visible even
    ''' after a successful check.
    ''' </summary>
    Friend Function VerifyConnection() As Boolean
        Try
            Dim blnResult = MyAPIs.VerifyConnection
            If blnResult = False Then
                LastException.SetException(MyAPIs.LastException)
            End If
            Return blnResult
        Catch ex As Exception
            SetException(ex.Message, "VerifyConnection()", 49881)
            Return False
        End Try
    End Function
    Friend Function ValidateSettings() As Boolean
        '  validate settings..  you can check settings in the UltraPortSQL.MySchemaProfile.. 
        Try

            ' Either copies MyAPIs' exception or clears errors. The return value reads
            ' MyAPIs.IsRunnable a second time.
            If Me.MyAPIs.IsRunnable = False Then
                LastException.SetException(MyAPIs.LastException)
            Else
                ClearErrors()
            End If
            Return MyAPIs.IsRunnable
        Catch ex As Exception
            SetException(ex.Message, "ValidateSettings()", 531220)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Each of the four known platforms builds the same DBSQLTableUpdater around this object. Any
    ''' other type, including Unknown, records "Invalid SchemaProfileType" with number 0 and returns
    ''' Nothing.
    ''' </summary>
    Public Function CreateNewDBSQLUpdater(ByVal strQuery As String, ByVal strTableName As String) As DBSQLTableUpdater
        Try
            Select Case Me.SchemaType
                Case APIKeyPlatform.MSOdbc
                    Return New DBSQLTableUpdater(strQuery, strTableName, Me)
                Case APIKeyPlatform.MSSQL
                    Return New DBSQLTableUpdater(strQuery, strTableName, Me)
                Case APIKeyPlatform.MySQL
                    Return New DBSQLTableUpdater(strQuery, strTableName, Me)
                Case APIKeyPlatform.MySQLOdbc
                    Return New DBSQLTableUpdater(strQuery, strTableName, Me)
                Case Else
                    SetException("Invalid SchemaProfileType", "", 0)
                    Return Nothing
            End Select

        Catch ex As Exception
            SetException(ex.Message, "", 0)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The result is assigned to the function name. There is no Try, so exceptions from MyAPIs
    ''' reach the caller. LastException is not cleared first; it is only updated when MyAPIs reports
    ''' an error.
    ''' </summary>
    Public Function CreateSQLCommand(Optional strCommand As String = "") As System.Data.SqlClient.SqlCommand
        CreateSQLCommand = MyAPIs.CreateSQLCommand(strCommand)
        If MyAPIs.IsError Then
            LastException.SetException(MyAPIs.LastException)
        End If
    End Function
    ''' <summary>
    ''' Creates the command with empty command text; the caller sets CommandText afterwards. Error
    ''' handling works as in CreateSQLCommand.
    ''' </summary>
    Public Function CreateODBCCommand() As System.Data.Odbc.OdbcCommand
        CreateODBCCommand = MyAPIs.CreateOdbcCommand("")
        If MyAPIs.IsError Then
            LastException.SetException(MyAPIs.LastException)
        End If
    End Function
    ''' <summary>
    ''' Same pattern as CreateODBCCommand, for the MySQL client command type.
    ''' </summary>
    Public Function CreateMySQLCommand() As MySql.Data.MySqlClient.MySqlCommand
        CreateMySQLCommand = MyAPIs.CreateMySQLCommand("")
        If MyAPIs.IsError Then
            LastException.SetException(MyAPIs.LastException)
        End If
    End Function
    ''' <summary>
    ''' The string is handed to MyAPIs.ExecuteSQL unchanged, so the caller must supply fully
    ''' formatted SQL, including any quoting of arguments.
    ''' </summary>
    Public Function ExecuteFormattedProcedureString(strSP As String) As Boolean
        Try
            ClearErrors()
            Dim blnExecute As Boolean = MyAPIs.ExecuteSQL(strSP)
            If blnExecute = False Then
                LastException.SetException(MyAPIs.LastException)
            End If
            Return blnExecute
        Catch ex As Exception
            SetException(ex.Message, "ExecuteFormattedStoredProcedure()", 55443)
            Return False
        End Try
    End Function

    Public Function RunSQLNoTransaction(ByVal sSQL As String, Optional commandDelimiter As String = "") As Boolean
        Try
            Dim blnExecute As Boolean = RunTransaction(sSQL, commandDelimiter)

            If blnExecute = False Then
                LastException.SetException(MyAPIs.LastException)
            End If
            Return blnExecute
        Catch ex As Exception
            SetException(ex.Message, "ExecuteSQL()", 140873)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The SQL text and the optional delimiter are passed through as given. MyAPIs' exception is
    ''' copied into LastException on failure.
    ''' </summary>
    Public Function RunTransaction(ByVal sSQL As String, Optional commandDelimiter As String = "") As Boolean
        Try
            ClearErrors()
            Dim blnExecute As Boolean = MyAPIs.RunTransaction(sSQL, commandDelimiter)
            If blnExecute = False Then
                LastException.SetException(MyAPIs.LastException)
            End If
            Return blnExecute
        Catch ex As Exception
            SetException(ex.Message, "RunTransaction()", 576509)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' On an API error, or on a thrown exception, it returns a new empty DataTable rather than
    ''' Nothing. Callers must check IsError to tell a failed query from a query with no rows, as
    ''' ValidateSchemaForListener does.
    ''' </summary>
    Friend Function OpenSQLDataTable(strSQL As String, Optional strTableName As String = "SQLTABLE") As DataTable
        Try
            Dim dt = MyAPIs.OpenSQLDataTable(strSQL, strTableName)
            If MyAPIs.IsError Then
                LastException.SetException(MyAPIs.LastException)
                Return New DataTable
            End If
            Return dt
        Catch ex As Exception
            SetException(ex.Message, "OpenSQLQuery()", 508761)
            Return New DataTable
        End Try
    End Function
    Friend Function OpenSQLQuery(strSQL As String, Optional strTableName As String = "SQLTABLE") As DataSet
        '   Explanation: Used to open a datatable in read only state to get data from it.. 
        Try
            ' Unlike OpenSQLDataTable, this returns MyAPIs' DataSet even when an error is
            ' reported. Callers should check IsValidDataSet or IsError before reading tables.
            Dim ds = MyAPIs.OpenSQLQuery(strSQL, strTableName)
            If MyAPIs.IsError Then
                LastException.SetException(MyAPIs.LastException)
            End If
            Return ds
        Catch ex As Exception
            SetException(ex.Message, "OpenSQLQuery()", 508761)
            Return New DataSet
        End Try
    End Function
    ''' <summary>
    ''' False for Nothing or for a DataSet with no tables; any exception also gives False.
    ''' </summary>
    Friend Function IsValidDataSet(ds As DataSet) As Boolean
        Try
            If ds Is Nothing Then Return False
            If ds.Tables.Count = 0 Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts rows in the first table only. A Nothing argument throws inside the Try and yields 0.
    ''' </summary>
    Friend Function DataSetTableRowCount(ds As DataSet) As Integer
        Try
            If ds.Tables.Count = 0 Then Return 0
            Return ds.Tables(0).Rows.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function
    '       error handling..
    Public Property LastException As UltraPortHL7FW462.HL7Exception
        Get
            Return _LastException
        End Get
        Set(ByVal value As UltraPortHL7FW462.HL7Exception)
            _LastException = value
        End Set
    End Property
    Public Sub ClearErrors()
        ' Callers use this to reset state between operations; most public methods call it
        ' themselves first.
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' Any exception raised while recording is swallowed, so error reporting cannot itself throw.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String, Optional ByVal strErrorMethod As String = "", Optional ByVal nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
            '  Do nothing 

        End Try
    End Sub
    Public ReadOnly Property LastError As String
        Get
            ' The extended message is the one reported, so IsError depends on its text.
            Return LastException.ExtendedErrorMessage
        End Get
    End Property
    Public ReadOnly Property IsError As Boolean
        Get
            ' An error exists exactly when LastError is non-empty; a recorded exception with an
            ' empty extended message reads as no error.
            If Me.LastError.Length > 0 Then Return True
            Return False
        End Get
    End Property
End Class
