' Caches column metadata for the HL7 schema tables, read from INFORMATION_SCHEMA.COLUMNS, and
' answers table and field existence questions from that cache without going back to the database.
' SchemaTablesInfo holds a sorted list of DBTableInfo keyed by uppercase table name, and each
' DBTableInfo holds DBColumnInfo entries keyed by uppercase column name, so lookups ignore case.
' FillSchemaInfo must run before lookups: the connection constructor calls it, but after the
' parameterless constructor the cache stays empty and every existence check returns False.
' Failures are recorded through SetError into IsError, LastError and ErrorNumber rather than
' thrown. Lookups that miss return placeholder objects with IsInCatalog False instead of Nothing.
Option Explicit On

Imports UltraPortHL7FW462
Imports SchemaEngineAPI
Imports UltraPortSQLObjects462
Imports UltraPortMSSQLOdbcObjects462
Imports UltraPortMySQLObjects462
Imports UltraPortMySQLOdbcObjects462
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Friend Class SchemaTablesInfo

    '----------------------------------------------------------------------
    ' Fields defined in the currently-defined HL7 Database Schema
    ' Schema does not go beyond two tables per segment
    ' (though HL7 technically has no limit to those things)
    ' Table A has Field numbers 1 - 40 and Table B has Field numbers 41+
    '----------------------------------------------------------------------
    Private _SchemaPrefix As String = "UNDEFINED"
    'must contain NO underscores...table names
    'will be built from the schema prefix
    Private _SchemaTableInfo As New Collections.Generic.SortedList(Of String, DBTableInfo)
    '= "Schema Information Holder With Table Names Uppercase As Keys"

    Private _ISError As Boolean = False
    ''' <summary>
    ''' _ISError, _LastError and _ErrorNumber are written together only by SetError, which keeps
    ''' them consistent: an empty message means no error and error number 0.
    ''' </summary>
    Private _LastError As String = ""
    Private _ErrorNumber As Integer = 0
    Private _MyKeyReader As APIKeyReader
    'API Key

    ReadOnly Property SchemaMasterTableName() As String
        Get
            ' Each name property appends a fixed suffix to the current prefix, e.g. prefix "HL7"
            ' gives "HL7_SchemaMaster"; none of them consult the cache, so a name is returned
            ' whether or not that table exists.
            Return _SchemaPrefix & "_SchemaMaster"
        End Get
    End Property
    ReadOnly Property MessageACKSTableName() As String
        Get
            Return _SchemaPrefix & "_MessageACKS"
        End Get
    End Property
    ReadOnly Property ErrorsTableName() As String
        Get
            Return _SchemaPrefix & "_MessageErrors"
        End Get
    End Property
    ReadOnly Property MaintenanceTableName() As String
        Get
            Return _SchemaPrefix & "_SchemaMaintenance"
        End Get
    End Property
    ReadOnly Property ManifestTableName() As String
        Get
            Return _SchemaPrefix & "_MessageManifest"
        End Get
    End Property
    ReadOnly Property QueueTemplatesTableName() As String
        Get
            Return _SchemaPrefix & "_QueueTemplates"
        End Get
    End Property
    ReadOnly Property QueueUsersAuditTableName() As String
        Get
            Return _SchemaPrefix & "_QueueUsersAudit"
        End Get
    End Property
    ReadOnly Property QueueUsersTableName() As String
        Get
            Return _SchemaPrefix & "_QueueUsers"
        End Get
    End Property
    ReadOnly Property MainTableName() As String
        Get
            Return _SchemaPrefix & "_HL7Data"
        End Get
    End Property

    Property SchemaPrefix() As String
        Get
            Return _SchemaPrefix
        End Get
        Set(value As String)
            ' Changing the prefix does not touch the cache, so segment table names built
            ' afterwards only match cached keys if FillSchemaInfo loaded tables under the same
            ' prefix.
            _SchemaPrefix = value
        End Set
    End Property

    ReadOnly Property SchemaTablesCollection() As Collections.Generic.SortedList(Of String, DBTableInfo)
        Get
            ' Returns the cache list itself, so callers see later fills; after ClearTablesCache
            ' with redeclare, a reference taken earlier points to the old, emptied list.
            Return _SchemaTableInfo
        End Get
    End Property


    Default ReadOnly Property SchemaSegmentTablesExist(strSegmentName As String) As Boolean
        Get
            ' As the default property, an indexer such as info("PID") is True when at least the
            ' segment's A table is cached.
            Return (SchemaSegmentTablesCount(strSegmentName) <> 0)
        End Get
    End Property

    ReadOnly Property SchemaSegmentTablesCount(strSegmentName As String) As Integer
        Get
            ' The A table is checked first, so a segment whose B table is cached but whose A table
            ' is not counts as 0.
            If Me.SchemaATableExists(strSegmentName) = False Then
                Return 0 'the table does not exist
            ElseIf Me.SchemaBTableExists(strSegmentName) = False Then
                Return 1 'only A table exists
            Else
                Return 2 'both A and B table exist
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resolves field intField of a segment to its table and component-0 column, then asks that
    ''' table whether the column is cataloged; e.g. ("PID", 3) looks for column PID_F3_C0 in table
    ''' &lt;prefix&gt;_Segment_PID_A.
    ''' </summary>
    Public Function FieldExists(strSegmentName As String, intField As Integer) As Boolean
        Try
            ' The A table must exist even for fields above 40, so a B-only segment always yields
            ' False.
            If Me.SchemaATableExists(strSegmentName) = False Then Return False
            Dim TableName As String
            ' Fields 1 to 40 live in the A table and higher fields in the B table, matching
            ' SchemaSegmentTableName.
            If intField <= 40 Then
                TableName = _
                SchemaPrefix & "_Segment_" & strSegmentName & "_" & "A"
            Else
                If Me.SchemaBTableExists(strSegmentName) = False Then Return False
                TableName = _
                SchemaPrefix & "_Segment_" & strSegmentName & "_" & "B"
            End If

            Dim objTable As DBTableInfo
            ' Keys are stored uppercase by FillSchemaInfo, so the built name is uppercased to
            ' match whatever case the caller used.
            Dim intindex As Integer = Me._SchemaTableInfo.IndexOfKey(TableName.ToUpper)
            If intindex < 0 Then Return False
            objTable = Me._SchemaTableInfo.Values(intindex)
            Dim strColumnName As String = strSegmentName & "_F" & intField.ToString & "_C0"
            ' OBX field 5 is stored in a single column, OBX_ResultData, rather than per component;
            ' the segment test ignores case.
            If strSegmentName.ToUpper = "OBX" And intField = 5 Then
                strColumnName = "OBX_ResultData"
            End If
            ' This goes through DBTableInfo's default property Item. Any exception in the
            ' lookup yields False.
            Return (objTable(strColumnName))
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same resolution as the two-argument overload, but with an explicit component, e.g. ("PID",
    ''' 5, 2) checks column PID_F5_C2.
    ''' </summary>
    Public Function FieldExists(strSegmentName As String, intField As Integer, intColumn As Integer) As Boolean
        Try
            If Me.SchemaATableExists(strSegmentName) = False Then Return False
            Dim TableName As String
            If intField <= 40 Then
                TableName = _
                SchemaPrefix & "_Segment_" & strSegmentName & "_" & "A"
            Else
                If Me.SchemaBTableExists(strSegmentName) = False Then Return False
                TableName = _
                SchemaPrefix & "_Segment_" & strSegmentName & "_" & "B"
            End If

            Dim objTable As DBTableInfo
            Dim intindex As Integer = Me._SchemaTableInfo.IndexOfKey(TableName.ToUpper)
            If intindex < 0 Then Return False
            objTable = Me._SchemaTableInfo.Values(intindex)
            Dim strColumnName As String = strSegmentName & "_F" & intField.ToString & _
            "_C" & intColumn.ToString
            If strSegmentName.ToUpper = "OBX" And intField = 5 Then
                strColumnName = "OBX_ResultData"
            End If
            Return (objTable(strColumnName))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ReadOnly Property SchemaBTableExists(strSegmentname As String) As Boolean
        Get
            ' 100 is passed only as some field number above 40, which selects the B table name.
            Dim strTableName As String = SchemaSegmentTableName(strSegmentname, 100)
            Return (Me.SchemaTableExists(strTableName))
        End Get
    End Property
    ReadOnly Property SchemaATableExists(strSegmentname As String) As Boolean
        Get
            Dim strTableName As String = SchemaSegmentTableName(strSegmentname, 1)
            Return (Me.SchemaTableExists(strTableName))
        End Get
    End Property
    ReadOnly Property SchemaSegmentTableName(strSegmentName As String, Optional intForHL7Field As Integer = 1) As String
        Get
            Dim retVal As String
            retVal = SchemaPrefix & "_Segment_" & strSegmentName & "_"
            ' Any value up to 40, including zero or negative numbers, selects the A table;
            ' everything above selects B.
            Select Case intForHL7Field
                Case Is <= 40
                    retVal = retVal & "A"
                Case Else
                    retVal = retVal & "B"
            End Select
            Return retVal
        End Get
    End Property
    ReadOnly Property SchemaSegmentColumnName(strSegmentName As String, intFieldNumber As Integer, intComponent As Integer) As String
        Get
            Dim retval As String
            ' Names follow the pattern Segment_F<field>_C<component>, e.g. ("PV1", 3, 1) gives
            ' "PV1_F3_C1"; the OBX field 5 exception used by FieldExists is not applied here.
            retval = strSegmentName & "_F" & intFieldNumber.ToString & "_C" & intComponent.ToString()
            Return retval
        End Get
    End Property
    ''' <summary>
    ''' Builds the segment table name for the given field and delegates to SchemaTableInfo, so a
    ''' missing table yields a placeholder rather than Nothing.
    ''' </summary>
    Overloads Function SchemaSegmentTableInfo(strSegmentName As String, Optional intForHL7Field As Integer = 1) As DBTableInfo
        Try
            Dim tablename As String
            tablename = SchemaSegmentTableName(strSegmentName, intForHL7Field)
            Return SchemaTableInfo(tablename)
        Catch ex As Exception
            ' On an exception the placeholder is named after the segment, not the full table name.
            Dim retval As New DBTableInfo(strSegmentName)
            retval.IsInCatalog = False
            Return retval
        End Try
    End Function
    Overloads Function SchemaTableInfo(strTableName As String) As DBTableInfo
        Try
            With _SchemaTableInfo
                ' Uppercasing matches the key form used when the cache was filled; a miss returns
                ' a new, uncached DBTableInfo marked IsInCatalog False.
                Dim intindex As Integer = .IndexOfKey(strTableName.ToUpper)
                If intindex < 0 Then
                    Dim retval As New DBTableInfo(strTableName)
                    retval.IsInCatalog = False
                    Return retval
                Else
                    Return .Values(intindex)
                End If
            End With
        Catch ex As Exception
            ' Reached e.g. when strTableName is Nothing, since ToUpper then throws.
            Dim retval As New DBTableInfo(strTableName)
            retval.IsInCatalog = False
            Return retval
        End Try
    End Function

    ReadOnly Property SchemaTableCount As Integer
        Get
            Return _SchemaTableInfo.Count
        End Get
    End Property

    ReadOnly Property SchemaTableExists(strTableName As String) As Boolean
        Get
            ' strTableName must not be Nothing; ToUpper would throw here and nothing in this
            ' property catches it.
            Dim intindex As Integer = _
            _SchemaTableInfo.IndexOfKey(strTableName.ToUpper)
            If intindex < 0 Then Return (False)
            Return (True)
        End Get
    End Property

    Friend Function OldFillSchemaInfo(obAnyConnection As clsAnyDatabaseConnection, Optional strTableFilterString As String = "", _
                                      Optional blnClearCacheFirst As Boolean = True) As Boolean
        '----------------------------------------------------
        'The caller should pass a set of table names to be opened 
        'Each table entry should be, as an individual record:
        '----------------------------------------------------
    End Function
    ''' <summary>
    ''' Runs one INFORMATION_SCHEMA.COLUMNS query, walks the rows in table and ordinal order, and
    ''' builds one DBTableInfo per table with a DBColumnInfo per row. Returns True on success; on
    ''' failure it records the message via SetError and returns False, leaving any tables added
    ''' before the failure in the cache.
    ''' </summary>
    Friend Function FillSchemaInfo(obAny As clsAnyDatabaseConnection, Optional strTableFilterString As String = "", _
    Optional blnClearCacheFirst As Boolean = True) As Boolean
        'obAny--the obAny to be used to read the meta-info
        'The caller can optionally pass a filter string that will be appended
        '  to the INFORMATION_SCHEMA.TABLES query.
        'Fill this object with schema information for
        '  UltraPortHL7 tables.....
        'If the caller passes a table filter string it will be used as
        '  guidance for which tables to load...otherwise
        '  we will load all UltraPortHL7 tables into this object
        '    Error checked...at least minimal error checking

        Dim db As clsAnyDatabaseConnection
        Dim rsMW As DataSet
        Dim dtSchema As DataTable
        Dim i As Integer
        Dim strTableFilter As String
        Dim strTableName As String
        Dim oTable As DBTableInfo
        Dim oColumn As DBColumnInfo

        Try
            db = obAny
            strTableFilter = strTableFilterString
            ' Without clearing, a table that is already cached makes the later Add throw, which
            ' ends the fill with an error.
            If blnClearCacheFirst = True Then Me.ClearTablesCache()

            ' Example: connection prefix HL7 gives WHERE TABLE_NAME LIKE 'HL7_%'; in LIKE the
            ' underscore matches any one character, and embedded quotes are doubled so the literal
            ' stays intact.
            If Len(strTableFilter) = 0 AndAlso Len(db.SchemaPrefix) > 0 Then
                'Use the DB connection's Schema prefix to get Ultraport HL7 tables.
                strTableFilter = _
                    "WHERE TABLE_NAME LIKE '" & Replace(db.SchemaPrefix, "'", "''") & "_%'"
                'Restrict the list to Ultraport HL7 tables.
            End If
            Dim strSQL As String
            ' Platform-specific statements also restrict TABLE_SCHEMA, using the database name or,
            ' for ODBC, the catalog.
            If obAny.IsMicrosoftSQL Then
                strSQL = "Select * From INFORMATION_SCHEMA.COLUMNS " & strTableFilter
                If strTableFilter.Length > 0 Then
                    strSQL &= " AND TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.DatabaseName) _
                & " Order By Table_Name, Ordinal_Position"
                Else
                    strSQL &= "WHERE TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.DatabaseName) _
                    & " Order By Table_Name, Ordinal_Position"
                End If
            ElseIf obAny.IsODBC Then
                strSQL = "Select * From INFORMATION_SCHEMA.COLUMNS " & strTableFilter
                If strTableFilter.Length > 0 Then
                    strSQL &= " AND TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.Catalog) _
                    & " Order By Table_Name, Ordinal_Position"
                Else
                    strSQL &= "WHERE TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.Catalog) _
                    & " Order By Table_Name, Ordinal_Position"
                End If
            Else
                strSQL = "Select * From INFORMATION_SCHEMA.COLUMNS " & strTableFilter
                If strTableFilter.Length > 0 Then

                    strSQL &= " AND TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.DatabaseName) _
                & " Order By Table_Name, Ordinal_Position"
                Else
                    strSQL &= "WHERE TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.DatabaseName) _
                    & " Order By Table_Name, Ordinal_Position"
                End If

            End If

            ' For every platform except Oracle the statement is rebuilt here with only the table
            ' filter and the ordering, so the executed query is this one; Oracle keeps the
            ' TABLE_SCHEMA condition on the database name.
            If obAny.SchemaType <> APIKeyPlatform.Oracle Then
                strSQL = "Select * From INFORMATION_SCHEMA.COLUMNS " & strTableFilter _
       & " Order By Table_Name, Ordinal_Position"
            Else
                strSQL = "Select * From INFORMATION_SCHEMA.COLUMNS " & strTableFilter
                If strTableFilter.Length > 0 Then
                    strSQL &= " AND TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.DatabaseName) _
                & " Order By Table_Name, Ordinal_Position"
                Else
                    strSQL &= "WHERE TABLE_SCHEMA = " & modAlraRixCommon.SQuote(obAny.DatabaseName) _
                    & " Order By Table_Name, Ordinal_Position"
                End If

            End If

            ' Clears this object's own error state first, so a successful fill leaves IsError
            ' False.
            Me.ClearErrors()
            rsMW = db.OpenSQLQuery(strSQL, "SchemaInformation")

            ' The connection reports query failures through its own IsError and LastError, which
            ' are copied here.
            If db.IsError = True Then
                Me.SetError(db.LastError, -1)
                Return (False)
            End If

            If rsMW.Tables.Count = 0 Then
                Me.SetError("Error retrieving schema information", -1)
                Return (False)
            End If

            ' Starts with a dummy table whose name no real table is expected to have, so the first
            ' row always opens a new table; the dummy is never added to the cache.
            strTableName = "XXYYXXN....?$"
            dtSchema = rsMW.Tables(0)
            oTable = New DBTableInfo(strTableName)
            For i = 0 To dtSchema.Rows.Count - 1

                ' Rows are ordered by table name, so a change of name marks the start of the next
                ' table; e.g. rows for HL7_A, HL7_A, HL7_B create two tables with two and one
                ' columns.
                If dtSchema.Rows(i).Item("Table_Name") <> oTable.TableName Then
                    oTable = New DBTableInfo(CStr(dtSchema.Rows(i).Item("TABLE_NAME")))
                    ' Add throws on a duplicate key, which the outer Catch turns into an error
                    ' result.
                    Me._SchemaTableInfo.Add(oTable.TableName.ToUpper, oTable)
                    strTableName = oTable.TableName
                End If

                oColumn = New DBColumnInfo
                oColumn.ColumnName = CStr(dtSchema.Rows(i).Item("COLUMN_NAME"))
                oColumn.IsInCatalog = True
                oColumn.OrdinalPosition = _
                            CInt(dtSchema.Rows(i).Item("ORDINAL_POSITION"))
                ' Appending "" turns a DBNull DATA_TYPE into an empty string, so it falls through
                ' to the inference branch instead of failing.
                Select Case (CStr(dtSchema.Rows(i).Item("DATA_TYPE") & "").ToUpper())
                    Case "VARCHAR", "NVARCHAR"
                        oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_String
                        oColumn.lngDefinedSize = _
                            CLng(dtSchema.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH"))
                        ' A negative length, such as the -1 SQL Server reports for MAX types, is
                        ' treated as unbounded.
                        If (oColumn.lngDefinedSize < 0) Then
                            oColumn.lngDefinedSize = MAXLONG 'huge positive integer
                        End If

                    Case "TEXT", "IMAGE", "BINARY" 'image likely not used, but conversion requires some handling
                        oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_BlobText
                        oColumn.lngDefinedSize = MAXLONG 'huge positive integer

                    Case "INT", "NUMERIC"
                        oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_Numeric
                        oColumn.lngDefinedSize = 50

                    Case "DATE", "DATETIME"
                        oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_Date
                        oColumn.lngDefinedSize = 50

                    Case Else
                        'MySQL ODBC & MySQL .NET doesn't always return values for these columns
                        'For Oracle just treat everything as a String
                        If IsDBNull(dtSchema.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH")) Then
                            If IsDBNull(dtSchema.Rows(i).Item("NUMERIC_PRECISION")) Then
                                If IsDBNull(dtSchema.Rows(i).Item("DATETIME_PRECISION")) Then
                                    'Default is to consider the type character
                                    oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_String
                                    oColumn.lngDefinedSize = MAXLONG 'huge positive integer
                                Else
                                    oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_Date
                                    oColumn.lngDefinedSize = 50
                                End If

                            Else
                                oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_Numeric
                                oColumn.lngDefinedSize = 50
                            End If

                        Else
                            oColumn.BaseDataType = ModDatabase.DBBaseDataTypeEnum.BDT_String
                            oColumn.lngDefinedSize = _
                                CLng(dtSchema.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH"))
                            If (oColumn.lngDefinedSize < 0) Then
                                oColumn.lngDefinedSize = MAXLONG 'huge positive integer
                            End If

                        End If


                End Select
                ' Column names repeated within a table are ignored by AddColumn.
                oTable.AddColumn(oColumn)
            Next
            dtSchema = Nothing
            db = Nothing
        Catch ex As Exception
            Me.SetError(ex.Message, -1)
            Return False
        End Try
        Return (True)
    End Function
#Region "Cache management"

    ''' <summary>
    ''' Clears the list and, by default, replaces it with a new one; exceptions are swallowed.
    ''' </summary>
    Friend Function ClearTablesCache(Optional blnRedeclare As Boolean = True) As Boolean
        Try
            _SchemaTableInfo.Clear()
            If blnRedeclare = True Then
                _SchemaTableInfo = New Collections.Generic.SortedList(Of String, DBTableInfo)
            End If
        Catch ex As Exception

        End Try
    End Function

    Sub ClearErrors()
        Try
            ' An empty message makes SetError reset IsError to False and ErrorNumber to 0.
            SetError("", -1)
        Catch ex As Exception
            '///NOP
        End Try
    End Sub

#End Region

    Friend Property ErrorNumber() As Integer
        Get
            Return (_ErrorNumber)
        End Get
        Set(ByVal Value As Integer)
            _ErrorNumber = Value
        End Set
    End Property
    Friend Sub SetError(ByVal strMessage As String, _
    Optional ByVal intErrorNumber As Integer = -1)
        Try
            _LastError = strMessage
            ' The message length converts to Boolean, so any non-empty message sets IsError True.
            _ISError = Len(_LastError)
            If (IsError) Then
                If intErrorNumber > 0 Then
                    _ErrorNumber = intErrorNumber
                Else
                    ' Callers in this class always pass -1 or nothing, so an error recorded here
                    ' always gets this fixed number.
                    _ErrorNumber = 6669 'we know there is a problem but no error was passed
                End If
            Else
                _ErrorNumber = 0
            End If
        Catch ex As Exception
            '///NOP
        End Try
    End Sub
    ReadOnly Property IsError() As Boolean
        Get
            Return (_ISError)
        End Get
    End Property
    ReadOnly Property LastError() As String
        Get
            Return (_LastError)
        End Get
    End Property
    Friend Property MyKeyReader() As APIKeyReader
        Get
            Return (_MyKeyReader)
        End Get
        Set(ByVal Value As APIKeyReader)
            _MyKeyReader = Value
        End Set
    End Property

    ''' <summary>
    ''' The key reader supplies the prefix used by the table name properties, while FillSchemaInfo's
    ''' default filter uses the connection's own prefix; failures are recorded, not thrown, so check
    ''' IsError after construction.
    ''' </summary>
    Sub New(oAnyDBConn As clsAnyDatabaseConnection)
        Try
            Me.MyKeyReader = oAnyDBConn.MyKeyReader
            Me.SchemaPrefix = Me.MyKeyReader.SchemaPrefix
            Me.FillSchemaInfo(oAnyDBConn)
        Catch ex As Exception
            Me.SetError(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The prefix stays "UNDEFINED" and the cache empty until SchemaPrefix is set and
    ''' FillSchemaInfo is called.
    ''' </summary>
    Sub New()
        ' Default constructor.  Other fields are handled directly by field initializers.
    End Sub

End Class

''' <summary>
''' Column metadata for one table; columns are found by name case-insensitively or by ordinal
''' position.
''' </summary>
Friend Class DBTableInfo
    Public TableName As String = ""
    ''' <summary>
    ''' False marks a placeholder returned for a table that was not found in the cache.
    ''' </summary>
    Public IsInCatalog As Boolean = True
    Private _Columns As New Collections.SortedList

    Function Column( _
        intOrdinalPosition As Integer) _
        As DBColumnInfo
        Try
            Dim intindex As Integer
            Dim oCol As DBColumnInfo
            With _Columns
                ' Positions above the number of stored columns, or below 1, return a placeholder
                ' without scanning, even if some column carries that ordinal.
                If intOrdinalPosition > .Count Then
                    oCol = New DBColumnInfo
                    oCol.IsInCatalog = False
                    Return (oCol)
                End If
                intindex = intOrdinalPosition - 1 '//zero based list
                If intindex < 0 Then
                    oCol = New DBColumnInfo
                    oCol.IsInCatalog = False
                    Return (oCol)
                End If
                ' _Columns is sorted by uppercase column name, so the column is found by its
                ' OrdinalPosition rather than by its index in the list.
                For Each oItem As DBColumnInfo In .Values
                    If oItem.OrdinalPosition = intOrdinalPosition Then Return oItem
                Next
                oCol = New DBColumnInfo
                oCol.IsInCatalog = False
                Return (oCol)
            End With
        Catch ex As Exception
            Dim oCol As New DBColumnInfo
            oCol.IsInCatalog = False
            Return (oCol)
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive name lookup; a missing name or a Nothing argument yields a placeholder with
    ''' IsInCatalog False.
    ''' </summary>
    Function Column(strColumnName As String) As DBColumnInfo
        Try
            If _Columns.IndexOfKey(strColumnName.ToUpper) < 0 Then
                Dim oCol As New DBColumnInfo
                oCol.IsInCatalog = False
                Return (oCol)
            Else

                Return CType(_Columns(strColumnName.ToUpper), DBColumnInfo)

            End If
        Catch ex As Exception
            Dim oCol As New DBColumnInfo
            oCol.IsInCatalog = False
            Return (oCol)

        End Try
    End Function

    ReadOnly Property ColumnCount As Integer
        Get
            Return (_Columns.Count)
        End Get
    End Property


    Default ReadOnly Property Item(strColumnName As String) As Boolean
        Get
            Dim intindex As Integer
            intindex = _Columns.IndexOfKey(strColumnName.ToUpper)
            ' Missing columns read as False; a stored column returns its own IsInCatalog flag. A
            ' Nothing name throws here and is left to the caller.
            If intindex < 0 Then Return (False)
            Return (CType(_Columns.Item(strColumnName.ToUpper), DBColumnInfo).IsInCatalog)
        End Get
    End Property

    Function AddColumn(oCol As DBColumnInfo) As Boolean
        Try
            With _Columns
                ' The first column added under a name wins; later duplicates differing only in
                ' case are dropped and still report True.
                If .IndexOfKey(oCol.ColumnName.ToUpper) < 0 Then
                    .Add(oCol.ColumnName.ToUpper, oCol)
                End If
            End With
            Return (True)
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Empties the column list but leaves TableName and IsInCatalog unchanged.
    ''' </summary>
    Function ClearColumns() As Boolean
        Try
            _Columns.Clear()
            Return (True)
        Catch ex As Exception
            Return (False)
        End Try
    End Function
    Sub New(strTableName As String)
        TableName = strTableName
    End Sub
End Class



''' <summary>
''' Per-column metadata filled by FillSchemaInfo; placeholder instances set IsInCatalog False.
''' </summary>
Friend Class DBColumnInfo
    'used to store MSSQLTableRecord info
    Public ColumnName As String = ""
    ''' <summary>
    ''' ORDINAL_POSITION from the catalog, starting at 1; 0 means it was never set.
    ''' </summary>
    Public OrdinalPosition As Integer = 0
    Public SQLDataType As String = ""
    Public BaseDataType As ModDatabase.DBBaseDataTypeEnum = ModDatabase.DBBaseDataTypeEnum.BDT_String
    ''' <summary>
    ''' Maximum length for strings; numeric and date columns get 50 and unbounded text gets MAXLONG.
    ''' </summary>
    Public lngDefinedSize As Long = 0
    Public IsInCatalog As Boolean = True

End Class
