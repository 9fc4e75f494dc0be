' Loads the rows of a caller-supplied query into a DataSet and writes edits to those rows back to
' the database through a data adapter and command builder that suit the connection's platform: SQL
' Server, MySQL, or ODBC to either. The constructor checks the connection, fills the table, and
' sets which adapter exists. Callers edit MyTable, then call Update, then Clear to dispose.
' Failures never throw out of these methods and instead record a message in IsError and LastError.
Imports SchemaEngineAPI
Imports System.Data.SqlClient
Imports System.Data.Odbc
Friend Class DBSQLTableUpdater
    ''' <summary>
    ''' Stays -1 until the constructor copies the platform from the connection, and Update uses it
    ''' to choose an adapter.
    ''' </summary>
    Private _SchemaType As SchemaEngineAPI.APIKeyPlatform = -1
    ReadOnly Property SchemaType() As APIKeyPlatform
        Get
            Return _SchemaType
        End Get
    End Property
    Dim _TableName As String
    Dim _InitSQL As String
    Dim da As SqlDataAdapter
    Dim cb As SqlCommandBuilder
    Dim ds As DataSet
    Dim dt As DataTable
    Dim mySQLDA As MySql.Data.MySqlClient.MySqlDataAdapter
    Dim mySQLCmd As MySql.Data.MySqlClient.MySqlCommand
    Dim mySQLcb As MySql.Data.MySqlClient.MySqlCommandBuilder
    Dim oDBCCMD As OdbcCommand
    Dim ODBCDA As Data.Odbc.OdbcDataAdapter
    Dim ODBCCMDBUILDER As Data.Odbc.OdbcCommandBuilder
    ''' <summary>
    ''' Only the Inserted property reads or writes this flag, so its meaning rests with the caller.
    ''' </summary>
    Dim _Adding As Boolean = False
    Dim _RecordsAffected As Integer = 0
    Friend obANY As clsAnyDatabaseConnection
    Public Property Inserted As Boolean
        Get
            Return _Adding
        End Get
        Set(value As Boolean)
            _Adding = value
        End Set
    End Property
    Public Property MySQLStatement As String
        Get
            Return _InitSQL
        End Get
        Set(value As String)
            _InitSQL = value
        End Set
    End Property
    Public Property MyTableName As String
        Get
            Return _TableName
        End Get
        Set(value As String)
            _TableName = value
        End Set
    End Property
    ReadOnly Property MyTable As DataTable
        Get
            Return dt
        End Get
    End Property
    ''' <summary>
    ''' Disposes the objects that the constructor created for the connection's current platform. An
    ''' exception here, such as from objects never built, becomes an error message.
    ''' </summary>
    Public Sub Clear()
        Try
            _RecordsAffected = 0
            dt.Clear()
            dt.Dispose()
            ds.Clear()
            ds.Dispose()
            Select Case obANY.SchemaType
                Case APIKeyPlatform.MSSQLS
                    cb.Dispose()
                    da.Dispose()
                Case APIKeyPlatform.MySQL
                    mySQLCmd.Dispose()
                    mySQLDA.Dispose()
                Case APIKeyPlatform.MSSQLOdbc, APIKeyPlatform.MySQLOdbc
                    ODBCCMDBUILDER.Dispose()
                    ODBCDA.Dispose()
                    oDBCCMD.Dispose()

            End Select
        Catch ex As Exception
            SetError(ex.Message)
        End Try
    End Sub
    Public ReadOnly Property RecordsAffected() As Integer
        Get
            Return _RecordsAffected

        End Get
    End Property
    ''' <summary>
    ''' The adapter sends the DataSet's changed rows for _TableName using the commands the builder
    ''' derived from the select. RecordsAffected is left as it was if the platform matches no
    ''' branch, yet the result is still True.
    ''' </summary>
    Public Function Update() As Boolean
        Try
            ' Clears an earlier error so that IsError afterwards reflects only this call.
            ClearErrors()
            If SchemaType = APIKeyPlatform.MSSQLS Then
                _RecordsAffected = da.Update(ds, _TableName)
            ElseIf SchemaType = APIKeyPlatform.MySQL Then
                _RecordsAffected = mySQLDA.Update(ds, _TableName)

            ElseIf SchemaType = APIKeyPlatform.MSSQLOdbc Then
                _RecordsAffected = ODBCDA.Update(ds, _TableName)

            ElseIf SchemaType = APIKeyPlatform.MySQLOdbc Then
                _RecordsAffected = ODBCDA.Update(ds, _TableName)
            End If
            Return True
        Catch ex As Exception
            SetError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' If the connection is down and cannot be verified, the constructor returns before the DataSet
    ''' or any adapter exists. Callers should check IsError before using MyTable or Update.
    ''' </summary>
    Public Sub New(strQuery As String, strTableName As String, obAnyDB As clsAnyDatabaseConnection)
        Try
            obANY = obAnyDB
            _SchemaType = obAnyDB.SchemaType
            _TableName = strTableName
            _InitSQL = strQuery
            With obAnyDB
                If Not .IsConnected Then
                    If Not .VerifyConnection Then
                        SetError(obAnyDB.LastError)
                        Exit Sub
                    End If
                End If
            End With
            ds = New DataSet
            ds.DataSetName = strTableName
            Select Case obANY.SchemaType
                Case APIKeyPlatform.MSSQLS
                    da = New SqlDataAdapter
                    da.SelectCommand = obANY.CreateSQLCommand(strQuery)
                    ' The builder attaches to the adapter so that it can generate insert, update
                    ' and delete commands for Update. This needs a select that names a single
                    ' table with a key.
                    cb = New SqlCommandBuilder(da)
                    da.Fill(ds, strTableName)
                    dt = ds.Tables(strTableName)
                Case APIKeyPlatform.MySQLOdbc
                    oDBCCMD = obANY.CreateODBCCommand
                    oDBCCMD.CommandText = strQuery
                    ODBCDA = New OdbcDataAdapter(oDBCCMD)
                    ODBCCMDBUILDER = New OdbcCommandBuilder(ODBCDA)

                    ODBCDA.Fill(ds, _TableName)
                    ' The DataSet was just created and holds only this filled table, so index 0 is
                    ' the same table that the SQL Server branch looks up by name.
                    dt = ds.Tables(0)

                Case APIKeyPlatform.MySQL
                    mySQLCmd = obANY.CreateMySQLCommand()
                    mySQLCmd.CommandText = strQuery
                    mySQLDA = New MySql.Data.MySqlClient.MySqlDataAdapter(mySQLCmd)
                    mySQLcb = New MySql.Data.MySqlClient.MySqlCommandBuilder(mySQLDA)
                    mySQLDA.Fill(ds, _TableName)
                    dt = ds.Tables(0)
                Case APIKeyPlatform.MSSQLOdbc
                    oDBCCMD = obANY.CreateODBCCommand
                    oDBCCMD.CommandText = strQuery
                    ODBCDA = New OdbcDataAdapter(oDBCCMD)
                    ODBCCMDBUILDER = New OdbcCommandBuilder(ODBCDA)
                    ODBCDA.Fill(ds, _TableName)
                    dt = ds.Tables(0)
            End Select

        Catch ex As Exception
            SetError(ex.Message)
        End Try
    End Sub

    Public Sub ClearErrors()
        Try
            SetError("")
        Catch ex As Exception
        End Try
    End Sub
    Friend Property ErrorNumber() As Integer


    ''' <summary>
    ''' An empty message clears the error state and sets the number to 0. For example,
    ''' SetError("timeout") gives ErrorNumber 6669, while SetError("timeout", 42) keeps 42. Zero or
    ''' a negative number falls back to 6669.
    ''' </summary>
    Friend Sub SetError(ByVal strMessage As String, Optional ByVal intErrorNumber As Integer = -1)
        Try
            _LastError = strMessage
            _ISError = Len(_LastError) <> 0
            If IsError Then
                If intErrorNumber > 0 Then
                    _ErrorNumber = intErrorNumber
                Else
                    _ErrorNumber = 6669
                End If
            Else
                _ErrorNumber = 0

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private _ISError As Boolean = False
    Public ReadOnly Property IsError() As Boolean
        Get
            Return _ISError
        End Get
    End Property

    Private _LastError As String = ""
    Public ReadOnly Property LastError() As String
        Get
            Return _LastError
        End Get
    End Property
End Class
