' Loads the rows of a SELECT query into a DataSet and later writes the edited rows back to the
' database. The data adapter it uses is chosen by the connection's platform: SQL Server, MySQL, or
' ODBC for SQL Server and Access. The constructor does all the loading, so MyTable is only usable
' once it has finished without error. Callers edit MyTable, then call Update, and finally call
' Clear to release the adapters. Failures are not thrown: each method records the message through
' SetError, and callers check IsError and LastError afterwards.
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports SchemaEngineAPI
Friend Class DBSQLTableUpdater
   ''' <summary>
   ''' Starts at -1 and is set only by the constructor from the connection, so Update dispatches on
   ''' the same platform the adapters were built for.
   ''' </summary>
   Private _SchemaType As APIKeyPlatform = -1

   Private _TableName As String
   Private _InitSQL As String

   Private da As SqlDataAdapter
   Private cb As SqlCommandBuilder
   Private ds As DataSet
   Private dt As DataTable
   Private mySQLDA As MySql.Data.MySqlClient.MySqlDataAdapter
   Private mySQLCmd As MySql.Data.MySqlClient.MySqlCommand
   Private mySQLcb As MySql.Data.MySqlClient.MySqlCommandBuilder
   Private oDBCCMD As System.Data.Odbc.OdbcCommand
   Private ODBCDA As System.Data.Odbc.OdbcDataAdapter
   Private ODBCCMDBUILDER As System.Data.Odbc.OdbcCommandBuilder

   Public ReadOnly Property SchemaType() As APIKeyPlatform
      Get
         Return _SchemaType
      End Get
   End Property
   Private _Adding As Boolean = False
   Public Property Inserted() As Boolean
      Get
         Return _Adding
      End Get
      Set(ByVal value As Boolean)
         _Adding = value
      End Set
   End Property
   Public Property MySQLStatement() As String
      Get
         Return _InitSQL
      End Get
      Set(ByVal value As String)
         _InitSQL = value
      End Set
   End Property
   Public Property MyTableName() As String
      Get
         Return _TableName
      End Get
      Set(ByVal value As String)
         _TableName = value
      End Set
   End Property
   Public ReadOnly Property MyTable() As DataTable
      Get
         Return dt
      End Get
   End Property
   ''' <summary>
   ''' Empties and disposes the table and the DataSet, then disposes the adapter objects of the
   ''' connection's platform; both ODBC platforms share the same three objects. Any exception, for
   ''' example from objects the constructor never created, is recorded through SetError instead of
   ''' thrown.
   ''' </summary>
   Public Sub Clear()
      Try
         _RecordsAffected = 0
         dt.Clear()
         dt.Dispose()
         ds.Clear()
         ds.Dispose()

         If obANY.SchemaType = APIKeyPlatform.SQLServer_ Then
            cb.Dispose()
            da.Dispose()

         ElseIf obANY.SchemaType = APIKeyPlatform.MySQL Then
            mySQLCmd.Dispose()
            mySQLDA.Dispose()
         ElseIf obANY.SchemaType = APIKeyPlatform.ODBCMSSQL Or obANY.SchemaType = APIKeyPlatform.OdbcAccess_ Then
            ODBCCMDBUILDER.Dispose()
            ODBCDA.Dispose()
            oDBCCMD.Dispose()
         End If
      Catch ex As Exception
         SetError(ex.Message)
      End Try
   End Sub
   Private _RecordsAffected As Integer = 0
   Public ReadOnly Property RecordsAffected() As Integer
      Get
         Return _RecordsAffected
      End Get
   End Property
   ''' <summary>
   ''' Sends the inserts, updates and deletes pending in MyTable through the adapter, whose command
   ''' builder generates the SQL from the SELECT statement, and stores the adapter's row count in
   ''' RecordsAffected. Returns False with LastError set if the database rejects the change; a
   ''' platform matching no branch runs nothing and still returns True.
   ''' </summary>
   Public Function Update() As Boolean
      Try
         ' Clearing first means a failure from an earlier call does not linger after a successful
         ' update.
         ClearErrors()
         If SchemaType = APIKeyPlatform.SQLServer_ Then
            _RecordsAffected = da.Update(ds, _TableName)
         ElseIf SchemaType = APIKeyPlatform.MySQL Then
            _RecordsAffected = mySQLDA.Update(ds, _TableName)
         ElseIf SchemaType = APIKeyPlatform.OdbcAccess_ Then
            _RecordsAffected = ODBCDA.Update(ds, _TableName)
         ElseIf SchemaType = APIKeyPlatform.ODBCMSSQL Then
            _RecordsAffected = ODBCDA.Update(ds, _TableName)
         End If
         Return True
      Catch ex As Exception
         SetError(ex.Message)
         Return False
      End Try
   End Function
   Friend obANY As clsAnyDatabaseConnection
   ''' <summary>
   ''' If the connection is closed and cannot be verified, the constructor returns early with the
   ''' connection's error and leaves the DataSet, table and adapters unset, so check IsError before
   ''' touching MyTable.
   ''' </summary>
   Public Sub New(ByVal strQuery As String, ByVal strTableName As String, ByVal obAnyDB As clsAnyDatabaseConnection)
      Try
         obANY = obAnyDB
         _SchemaType = obAnyDB.SchemaType
         _TableName = strTableName      ' the name of the table to update
         _InitSQL = strQuery            ' The initial select statement
         With obAnyDB
            If .IsConnected = False Then
               If .VerifyConnection = False Then
                  SetError(obAnyDB.LastError)
                  Exit Sub
               End If
            End If
         End With

         ds = New DataSet()
         ds.DataSetName = strTableName
         Select Case obANY.SchemaType
            Case APIKeyPlatform.SQLServer_
               da = New SqlDataAdapter()
               da.SelectCommand = obANY.CreateSQLCommand(strQuery)
               ' Creating the command builder on the adapter is what lets da.Update generate
               ' INSERT, UPDATE and DELETE commands; for that the query must return a primary key
               ' or unique column.
               cb = New SqlCommandBuilder(da)
               da.Fill(ds, strTableName)
               ' SQL Server looks the table up by name while the other platforms take the first
               ' table; both yield the table just filled, because the DataSet starts empty.
               dt = ds.Tables(strTableName)
            Case APIKeyPlatform.ODBCMSSQL
               oDBCCMD = obANY.CreateODBCCommand()
               oDBCCMD.CommandText = strQuery
               ODBCDA = New System.Data.Odbc.OdbcDataAdapter(oDBCCMD)
               ODBCCMDBUILDER = New System.Data.Odbc.OdbcCommandBuilder(ODBCDA)
               ODBCDA.Fill(ds, _TableName)
               dt = ds.Tables(0)
            Case APIKeyPlatform.MySQL
               mySQLCmd = obANY.CreateMySQLCommand()
               mySQLCmd.CommandText = strQuery
               mySQLDA = New MySql.Data.MySqlClient.MySqlDataAdapter(mySQLCmd)
               mySQLcb = New MySql.Data.MySqlClient.MySqlCommandBuilder(mySQLDA)

               mySQLDA.Fill(ds, _TableName)

               dt = ds.Tables(0)
            Case APIKeyPlatform.OdbcAccess_
               oDBCCMD = obANY.CreateODBCCommand()
               oDBCCMD.CommandText = strQuery
               ODBCDA = New System.Data.Odbc.OdbcDataAdapter(oDBCCMD)
               ODBCCMDBUILDER = New System.Data.Odbc.OdbcCommandBuilder(ODBCDA)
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
      Get
         Return _ErrorNumber
      End Get
      Set(ByVal value As Integer)
         _ErrorNumber = value
      End Set
   End Property
   Private _ErrorNumber As Integer = 0
   ''' <summary>
   ''' The message length converts to the Boolean flag, so any non-empty message sets IsError and an
   ''' empty one clears it. Example: SetError("timeout") gives ErrorNumber 6669, SetError("timeout",
   ''' 12) gives 12, and SetError("") resets ErrorNumber to 0.
   ''' </summary>
   Friend Sub SetError(ByVal strMessage As String, Optional ByVal intErrorNumber As Integer = -1)
      Try
         _LastError = strMessage
         _ISError = Len(_LastError)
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
   Public ReadOnly Property IsError() As Boolean
      Get
         Return _ISError
      End Get
   End Property
   Public ReadOnly Property LastError() As String
      Get
         Return _LastError
      End Get
   End Property
   Private _ISError As Boolean = False
   Private _LastError As String = ""

End Class
