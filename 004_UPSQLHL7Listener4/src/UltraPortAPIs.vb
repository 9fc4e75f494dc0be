Option Explicit On
Option Infer Off

Imports System.Environment
Imports UltraPortHL7FW462
Imports SchemaEngineAPI
Imports UltraPortSQLObjects
Imports UltraPortMSSQLOdbcObjects
Imports UltraPortMySQLObjects
Imports UltraPortMySQLOdbcObjects
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
''' <summary>
''' Puts four parallel database back ends behind one set of members: SQL Server native, SQL Server
''' through ODBC, MySQL native and MySQL through ODBC. Callers can then import HL7 messages, record
''' acknowledgements and run SQL without knowing which back end is configured. The constructor
''' builds a schema profile from the key reader, and InitializeMe creates one key for the profile's
''' platform; when that key is runnable, it also creates that key's connector and message object,
''' leaving the other three sets Nothing. Almost every later member chooses its branch again from
''' the same profile flags, so those flags and the populated set must agree. Members catch their own
''' exceptions and record them in LastException, then return False, "", 0, Nothing or an empty
''' table/set instead.
''' </summary>
Friend Class UltraPortAPIs
    ''' <summary>
    ''' One error slot for the whole instance. Each wrapper copies the inner component's error here,
    ''' and LastError and IsError read it back.
    ''' </summary>
    Public Property LastException As HL7Exception = New HL7Exception()
    ''' <summary>
    ''' Resets the shared error slot. Most operations call this after their runnable check, so
    ''' IsError then describes only the current call.
    ''' </summary>
    Sub ClearErrors()
        LastException.Clear()
    End Sub
    ''' <summary>
    ''' All error recording goes through here. If recording itself throws, the exception is
    ''' swallowed, so an error path inside a caller's Catch block cannot throw again. The method
    ''' name and number default to "" and 0 when not given.
    ''' </summary>
    Private Sub SetException(ByVal strErrorMessage As String,
Optional strErrorMethod As String = "",
                    Optional nErrorNumber As Integer = 0)
        Try
            LastException.SetException(strErrorMessage, strErrorMethod, nErrorNumber)
        Catch ex As Exception
            ' Do Nothing...
        End Try
    End Sub
    ''' <summary>
    ''' The extended message of the stored exception. An empty string means nothing has been
    ''' recorded since the last clear.
    ''' </summary>
    Public ReadOnly Property LastError As String
        Get
            Return LastException.ExtendedErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Depends only on the message text: any non-empty LastError makes this True, whatever the
    ''' stored error number is.
    ''' </summary>
    Public ReadOnly Property IsError As Boolean
        Get
            If LastError.Length > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Keeps the reader that supplies the profile XML and the API key value used during
    ''' construction.
    ''' </summary>
    Public Property MyKeyReader As APIKeyReader = Nothing
    ''' <summary>
    ''' The order matters. Profile must exist before InitializeMe, because InitializeMe reads
    ''' SchemaType, IsMicrosoftSQL and IsODBC to choose a back end. APIKeyValue must also be set
    ''' first, because each key is built from that string. A Nothing reader throws at the ProfileXML
    ''' read, outside any Try, before the profile is assigned.
    ''' </summary>
    Public Sub New(oReader As APIKeyReader)
        MyKeyReader = oReader
        Profile = New clsSchemaProfile(oReader.ProfileXML)
        APIKeyValue = MyKeyReader.APIKeyValue
        InitializeMe()
    End Sub
    ''' <summary>
    ''' Builds the key, connector and message for the configured platform. _IsRunnable changes only
    ''' when a key has been created and its IsRunnable copied. If the schema type is unknown, or
    ''' creating a key throws, the flag keeps its initial False and every guarded member refuses to
    ''' work.
    ''' </summary>
    Private Sub InitializeMe()
        Try
            ' Starts from a clean slot, so any error recorded below belongs to initialization.
            ClearErrors()
            With Profile
                ' An unknown platform stops here before any key is made, so all four key,
                ' connector and message sets remain Nothing.
                If .SchemaType = APIKeyPlatform.UnknownPlatform Then
                    SetException("SQL Schema Profile is not initialized.",
                                 "InitSchemaProfile()",
                                 43002)
                    Exit Sub
                End If
                ' The two profile flags choose one of four branches. Microsoft SQL with ODBC uses
                ' the MSSQL ODBC library and Microsoft SQL without it uses the native SQL library;
                ' the two MySQL branches mirror that. This same two-flag test is repeated in
                ' almost every member below.
                If .IsMicrosoftSQL Then
                    If .IsODBC Then
                        MS2Key = New UltraPortMSSQLOdbcObjects.SQLSchemaAPIKey(APIKeyValue)
                        ' The If on the next line reads IsRunnable through its getter. When the
                        ' key refuses, the getter records its own not-runnable error, and the
                        ' key's LastError is then passed to SetException as well.
                        IsRunnable = MS2Key.IsRunnable
                        If Not IsRunnable Then
                            SetException(MS2Key.LastError, "InitializeAPIs", 334109)
                            Exit Sub
                        End If
                        ' The connector and the message are created only after the key reports
                        ' itself runnable, and both are produced by that same key object.
                        MS2Connector = MS2Key.NewSchemaConnector()
                        MS2Message = MS2Key.NewHL7Message()
                    Else
                        MS1Key = New UltraPortSQLObjects.SQLSchemaAPIKey(APIKeyValue)
                        IsRunnable = MS1Key.IsRunnable
                        If Not IsRunnable Then
                            SetException(MS1Key.LastError, "InitializeAPIs", 334109)
                            Exit Sub
                        End If
                        MS1Connector = MS1Key.NewSchemaConnector()
                        MS1Message = MS1Key.NewHL7Message()
                    End If
                Else
                    ' MySQL branches follow the same shape as the SQL Server ones, using the MySQL
                    ' ODBC and MySQL native libraries respectively.
                    If .IsODBC Then
                        My2Key = New UltraPortMySQLOdbcObjects.SQLSchemaAPIKey(APIKeyValue)
                        IsRunnable = My2Key.IsRunnable
                        If Not IsRunnable Then
                            SetException(My2Key.LastError, "InitializeAPIs", 334111)
                            Exit Sub
                        End If
                        My2Connector = My2Key.NewSchemaConnector()
                        My2Message = My2Key.NewHL7Message()
                    Else
                        My1Key = New UltraPortMySQLObjects.SQLSchemaAPIKey(APIKeyValue)
                        IsRunnable = My1Key.IsRunnable
                        If Not IsRunnable Then
                            SetException(My1Key.LastError, "InitializeAPIs", 334112)
                            Exit Sub
                        End If
                        My1Connector = My1Key.NewSchemaConnector()
                        My1Message = My1Key.NewHL7Message()
                    End If
                End If
            End With
        Catch ex As Exception
            ' Any exception while creating objects ends initialization with that message. Fields
            ' already assigned before the throw keep their values.
            SetException(ex.Message, "InitializAPIs()", 424012)
        End Try
    End Sub

    ''' <summary>
    ''' The parsed schema profile. Its SchemaType, IsMicrosoftSQL and IsODBC decide which of the
    ''' four field sets is used throughout this class.
    ''' </summary>
    Friend Property Profile As clsSchemaProfile
    Friend Property APIKeyValue As String = ""
    ''' <summary>
    ''' InitializeMe assigns only the key that matches the profile; the other three stay Nothing.
    ''' </summary>
    Friend Property MS1Key As UltraPortSQLObjects.SQLSchemaAPIKey
    Friend Property MS2Key As UltraPortMSSQLOdbcObjects.SQLSchemaAPIKey
    Friend Property My1Key As UltraPortMySQLObjects.SQLSchemaAPIKey
    Friend Property My2Key As UltraPortMySQLOdbcObjects.SQLSchemaAPIKey

    ''' <summary>
    ''' Connector fields for each back end, declared WithEvents. As with the keys, only the set for
    ''' the configured platform is populated.
    ''' </summary>
    Private WithEvents MS1Connector As UltraPortSQLObjects.SqlServerConnector
    Private WithEvents MS2Connector As UltraPortMSSQLOdbcObjects.SqlServerConnector
    Private WithEvents My1Connector As UltraPortMySQLObjects.SqlServerConnector
    Private WithEvents My2Connector As UltraPortMySQLOdbcObjects.SqlServerConnector
    ''' <summary>
    ''' Message objects start as Nothing. ImportHL7Message creates one from its key if it is still
    ''' Nothing when an import begins.
    ''' </summary>
    Private WithEvents MS1Message As UltraPortSQLObjects.HTSQLHL7Message = Nothing
    Private WithEvents MS2Message As UltraPortMSSQLOdbcObjects.HTSQLHL7Message = Nothing
    Private WithEvents My1Message As UltraPortMySQLObjects.HTSQLHL7Message = Nothing
    Private WithEvents My2Message As UltraPortMySQLOdbcObjects.HTSQLHL7Message = Nothing


    ''' <summary>
    ''' Imports one received HL7 message through the MySQL ODBC back end and returns its message ID.
    ''' Returns "" when loading, importing or any thrown exception fails. The steps run in a fixed
    ''' order: load the raw text, import it, read MessageID, optionally stamp that ID into the
    ''' acknowledgement, insert an acknowledgement row, then optionally call the procedure. No
    ''' return type is declared, so the value comes back as Object.
    ''' </summary>
    Public Function ImportMySQLODBCMessage(obHL7Message As ListenerHL7Message,
                                   blnIncludeMessageIDInACKS As Boolean,
                                   blnRunSP As Boolean, sProcName As String)
        Try
            ' ImportMessage works on the text loaded here, so loading must succeed first. The
            ' message object's message, method name and number are copied field by field, so
            ' callers see where inside the message object the failure arose.
            If Not My2Message.LoadHL7MessageString(obHL7Message.HL7MessageReceived.Value) Then
                SetException(My2Message.LastException.ExceptionMessage, My2Message.LastException.ExceptionMethod, My2Message.LastException.ExceptionNumber)
                Return ""
            End If
            If Not My2Message.ImportMessage() Then
                SetException(My2Message.LastException.ExceptionMessage, My2Message.LastException.ExceptionMethod, My2Message.LastException.ExceptionNumber)
                Return ""
            End If
            ' Read only after a successful import. This one ID is used both in the acknowledgement
            ' row and as the procedure argument.
            Dim sMSID As String = My2Message.MessageID
            Dim sSQL As String
            ' When requested, the current acknowledgement type is applied again together with the
            ' message ID. This must run before the INSERT below, which reads AcknowledgementType
            ' and HL7Acknowledgement after this call.
            If blnIncludeMessageIDInACKS Then
                Dim strType As String = obHL7Message.AcknowledgementType
                obHL7Message.SetAcknowledgementType(strType, sMSID)
            End If
            ' Builds the acknowledgement row in the table named by the key's SchemaPrefix followed
            ' by "_MessageAcks". For example, a prefix "HL7" gives INSERT INTO HL7_MessageAcks.
            ' RecordID is a fresh GUID on every call, ACKDirection is the literal 0 and ACKDate
            ' comes from the server's Now(). Every other value passes through SQuote.
            sSQL = "INSERT INTO " + My2Key.SchemaPrefix + "_MessageAcks (RecordID,MessageID,ACKDirection,ACKDate,ACKCode,ACKStatusMessage,ACKHL7Message) " + vbCrLf +
                "VALUES (" + vbCrLf +
                SQuote(System.Guid.NewGuid().ToString()) + ", " +
                SQuote(sMSID) + ", 0, Now(), " +
                SQuote(obHL7Message.AcknowledgementType) + ", " +
                SQuote(obHL7Message.AcknowledgementErrorMessage) + ", " +
                SQuote(obHL7Message.HL7Acknowledgement.Value) + ");"
            ' ExecuteSQL clears errors on entry and records its own failure. This method goes on
            ' to the next step whatever the call returns, and a later ExecuteSQL clears what this
            ' one left.
            ExecuteSQL(sSQL)
            If blnRunSP Then
                ' MySQL syntax: the procedure runs as CALL followed by the name exactly as given,
                ' with the message ID passed through SQuote inside the parentheses.
                ' ImportHL7Message rejects this flag for MySQL ODBC before calling here, so only a
                ' direct call to this method reaches this branch.
                sSQL = "CALL " + sProcName + "(" + SQuote(sMSID) + ")"
                ExecuteSQL(sSQL)
            End If
            Return sMSID
        Catch ex As Exception
            ' All four import methods report thrown exceptions with the same number 78234 and
            ' return "".
            SetException(ex.Message, "ImportSQLMessage()", 78234)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The same sequence as ImportMySQLODBCMessage, using the MySQL native message and key. The
    ''' acknowledgement date also comes from Now(), and the procedure also runs with CALL.
    ''' </summary>
    Public Function ImportMySQLMessage(obHL7Message As ListenerHL7Message,
                                   blnIncludeMessageIDInACKS As Boolean,
                                   blnRunSP As Boolean, sProcName As String)
        Try
            If Not My1Message.LoadHL7MessageString(obHL7Message.HL7MessageReceived.Value) Then
                SetException(My1Message.LastException.ExceptionMessage, My1Message.LastException.ExceptionMethod, My1Message.LastException.ExceptionNumber)
                Return ""
            End If
            If Not My1Message.ImportMessage() Then
                SetException(My1Message.LastException.ExceptionMessage, My1Message.LastException.ExceptionMethod, My1Message.LastException.ExceptionNumber)
                Return ""
            End If
            Dim sMSID As String = My1Message.MessageID
            Dim sSQL As String
            ' As in the ODBC variant, the acknowledgement type must be updated before the INSERT
            ' reads it.
            If blnIncludeMessageIDInACKS Then
                Dim strType As String = obHL7Message.AcknowledgementType
                obHL7Message.SetAcknowledgementType(strType, sMSID)
            End If
            sSQL = "INSERT INTO " + My1Key.SchemaPrefix + "_MessageAcks (RecordID,MessageID,ACKDirection,ACKDate,ACKCode,ACKStatusMessage,ACKHL7Message) " + vbCrLf +
                "VALUES (" + vbCrLf +
                SQuote(System.Guid.NewGuid().ToString()) + ", " +
                SQuote(sMSID) + ", 0, Now(), " +
                SQuote(obHL7Message.AcknowledgementType) + ", " +
                SQuote(obHL7Message.AcknowledgementErrorMessage) + ", " +
                SQuote(obHL7Message.HL7Acknowledgement.Value) + ");"
            ExecuteSQL(sSQL)
            If blnRunSP Then
                sSQL = "CALL " + sProcName + "(" + SQuote(sMSID) + ")"
                ExecuteSQL(sSQL)
            End If
            Return sMSID
        Catch ex As Exception
            SetException(ex.Message, "ImportMySQLMessage()", 78234)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The same sequence on the SQL Server ODBC message and key, with two differences: the date
    ''' comes from GetDate(), and the procedure runs with EXEC.
    ''' </summary>
    Public Function ImportSQLODBCMessage(obHL7Message As ListenerHL7Message,
                                   blnIncludeMessageIDInACKS As Boolean,
                                   blnRunSP As Boolean, sProcName As String)
        Try
            If Not MS2Message.LoadHL7MessageString(obHL7Message.HL7MessageReceived.Value) Then
                SetException(MS2Message.LastException.ExceptionMessage, MS2Message.LastException.ExceptionMethod, MS2Message.LastException.ExceptionNumber)
                Return ""
            End If
            If Not MS2Message.ImportMessage() Then
                SetException(MS2Message.LastException.ExceptionMessage, MS2Message.LastException.ExceptionMethod, MS2Message.LastException.ExceptionNumber)
                Return ""
            End If
            Dim sMSID As String = MS2Message.MessageID
            Dim sSQL As String
            If blnIncludeMessageIDInACKS Then
                Dim strType As String = obHL7Message.AcknowledgementType
                obHL7Message.SetAcknowledgementType(strType, sMSID)
            End If
            ' T-SQL form of the acknowledgement row; GetDate() supplies ACKDate where the MySQL
            ' variants use Now().
            sSQL = "INSERT INTO " + MS2Key.SchemaPrefix + "_MessageAcks (RecordID,MessageID,ACKDirection,ACKDate,ACKCode,ACKStatusMessage,ACKHL7Message) " + vbCrLf +
                "VALUES (" + vbCrLf +
                SQuote(System.Guid.NewGuid().ToString()) + ", " +
                SQuote(sMSID) + ", 0, GetDate(), " +
                SQuote(obHL7Message.AcknowledgementType) + ", " +
                SQuote(obHL7Message.AcknowledgementErrorMessage) + ", " +
                SQuote(obHL7Message.HL7Acknowledgement.Value) + ");"
            ExecuteSQL(sSQL)
            If blnRunSP Then
                ' EXEC passes the quoted message ID as the procedure's first positional argument,
                ' separated from the name by a space, without parentheses.
                sSQL = "EXEC " + sProcName + " " + SQuote(sMSID)
                ExecuteSQL(sSQL)
            End If

            Return sMSID
        Catch ex As Exception
            SetException(ex.Message, "ImportSQLMessage()", 78234)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The SQL Server native variant. It is identical to ImportSQLODBCMessage except that it works
    ''' on the MS1 message and key.
    ''' </summary>
    Public Function ImportSQLMessage(obHL7Message As ListenerHL7Message,
                                   blnIncludeMessageIDInACKS As Boolean,
                                   blnRunSP As Boolean, sProcName As String)
        Try
            If Not MS1Message.LoadHL7MessageString(obHL7Message.HL7MessageReceived.Value) Then
                SetException(MS1Message.LastException.ExceptionMessage, MS1Message.LastException.ExceptionMethod, MS1Message.LastException.ExceptionNumber)
                Return ""
            End If
            If Not MS1Message.ImportMessage() Then
                SetException(MS1Message.LastException.ExceptionMessage, MS1Message.LastException.ExceptionMethod, MS1Message.LastException.ExceptionNumber)
                Return ""
            End If
            Dim sMSID As String = MS1Message.MessageID
            Dim sSQL As String
            If blnIncludeMessageIDInACKS Then
                Dim strType As String = obHL7Message.AcknowledgementType
                obHL7Message.SetAcknowledgementType(strType, sMSID)
            End If
            sSQL = "INSERT INTO " + MS1Key.SchemaPrefix + "_MessageAcks (RecordID,MessageID,ACKDirection,ACKDate,ACKCode,ACKStatusMessage,ACKHL7Message) " + vbCrLf +
                "VALUES (" + vbCrLf +
                SQuote(System.Guid.NewGuid().ToString()) + ", " +
                SQuote(sMSID) + ", 0, GetDate(), " +
                SQuote(obHL7Message.AcknowledgementType) + ", " +
                SQuote(obHL7Message.AcknowledgementErrorMessage) + ", " +
                SQuote(obHL7Message.HL7Acknowledgement.Value) + ");"
            ExecuteSQL(sSQL)
            If blnRunSP Then
                sSQL = "EXEC " + sProcName + " " + SQuote(sMSID)
                ExecuteSQL(sSQL)
            End If

            Return sMSID
        Catch ex As Exception
            SetException(ex.Message, "ImportSQLMessage()", 78234)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The public entry point for imports. It picks the back end from Profile.SchemaType, makes
    ''' sure that back end's message object exists, sets how strictly the import treats problems,
    ''' and hands off to the matching Import…Message method, returning that method's message ID.
    ''' Unknown platforms and thrown exceptions return "" with an error recorded.
    ''' </summary>
    Public Function ImportHL7Message(obHL7Message As ListenerHL7Message,
                                     blnIncludeMessageIDInACKS As Boolean,
                                     blnRunStoredProcedure As Boolean,
                                     strStoredProcedureName As String) As String
        Try
            ' Dispatches on SchemaType, not on the IsMicrosoftSQL and IsODBC flags used elsewhere,
            ' so each Case must match the branch where InitializeMe created the key. If
            ' initialization stopped before that key was assigned, the key is Nothing and calling
            ' it throws, which lands in the Catch below.
            Select Case Profile.SchemaType
                Case APIKeyPlatform.SQLServerNative
                    ' Recreates the message from its key when it is still Nothing, so an import
                    ' can go ahead even if InitializeMe never created one.
                    If IsNothing(MS1Message) Then MS1Message = MS1Key.NewHL7Message()
                    ' In auto-train mode, four warning levels (data truncation, unknown component,
                    ' unknown field and unknown segment) are set to the info level, and the import
                    ' behaviour becomes MAKE_WARNINGS_NONFATAL. Otherwise only the behaviour
                    ' changes, to MAKE_ERRORS_FATAL, and the warning levels keep whatever values
                    ' they already had. This reads the key's AutoTrain, not the profile's.
                    If MS1Key.AutoTrain Then
                        MS1Message.DataTruncationWarningLevel = UltraPortSQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS1Message.UnknownComponentWarningLevel = UltraPortSQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS1Message.UnknownFieldWarningLevel = UltraPortSQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS1Message.UnknownSegmentWarningLevel = UltraPortSQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS1Message.ImportBehavior = UltraPortSQLObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_WARNINGS_NONFATAL
                    Else
                        MS1Message.ImportBehavior = UltraPortSQLObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_ERRORS_FATAL
                    End If
                    Return ImportSQLMessage(obHL7Message, blnIncludeMessageIDInACKS, blnRunStoredProcedure, strStoredProcedureName)
                ' The same pattern for SQL Server ODBC. Each library defines its own copy of the
                ' warning-level and behaviour enums, so every branch must use the values qualified
                ' by its own library.
                Case APIKeyPlatform.SQLServerODBC
                    If IsNothing(MS2Message) Then MS2Message = MS2Key.NewHL7Message()
                    If MS2Key.AutoTrain Then
                        MS2Message.DataTruncationWarningLevel = UltraPortMSSQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS2Message.UnknownComponentWarningLevel = UltraPortMSSQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS2Message.UnknownFieldWarningLevel = UltraPortMSSQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS2Message.UnknownSegmentWarningLevel = UltraPortMSSQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        MS2Message.ImportBehavior = UltraPortMSSQLOdbcObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_WARNINGS_NONFATAL
                    Else
                        MS2Message.ImportBehavior = UltraPortMSSQLOdbcObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_ERRORS_FATAL
                    End If
                    Return ImportSQLODBCMessage(obHL7Message, blnIncludeMessageIDInACKS, blnRunStoredProcedure, strStoredProcedureName)

                ' MySQL native follows the same pattern with that library's enum values.
                Case APIKeyPlatform.MySQLNative
                    If IsNothing(My1Message) Then My1Message = My1Key.NewHL7Message()
                    If My1Key.AutoTrain Then
                        My1Message.DataTruncationWarningLevel = UltraPortMySQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My1Message.UnknownComponentWarningLevel = UltraPortMySQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My1Message.UnknownFieldWarningLevel = UltraPortMySQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My1Message.UnknownSegmentWarningLevel = UltraPortMySQLObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My1Message.ImportBehavior = UltraPortMySQLObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_WARNINGS_NONFATAL
                    Else
                        My1Message.ImportBehavior = UltraPortMySQLObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_ERRORS_FATAL
                    End If
                    Return ImportMySQLMessage(obHL7Message, blnIncludeMessageIDInACKS, blnRunStoredProcedure, strStoredProcedureName)
                ' Rejects a stored-procedure request for MySQL ODBC before the message is created
                ' or configured, so nothing is imported or acknowledged when the flag is set.
                Case APIKeyPlatform.MySQLODBC
                    If blnRunStoredProcedure Then
                        SetException("You cannot run a stored procedure with the MySQL ODBC Connection", "ImportHL7Messge()", 99348)
                        Return ""
                    End If
                    If IsNothing(My2Message) Then My2Message = My2Key.NewHL7Message()
                    If My2Key.AutoTrain Then
                        My2Message.DataTruncationWarningLevel = UltraPortMySQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My2Message.UnknownComponentWarningLevel = UltraPortMySQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My2Message.UnknownFieldWarningLevel = UltraPortMySQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My2Message.UnknownSegmentWarningLevel = UltraPortMySQLOdbcObjects.SQL_IMPORTAPIWARNINGLEVEL.SQL_IMPORT_WARNINGLEVEL_INFO
                        My2Message.ImportBehavior = UltraPortMySQLOdbcObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_WARNINGS_NONFATAL
                    Else
                        My2Message.ImportBehavior = UltraPortMySQLOdbcObjects.HTSQLHL7Message.TreatAsFatalErrorHandling.MAKE_ERRORS_FATAL
                    End If
                    Return ImportMySQLODBCMessage(obHL7Message, blnIncludeMessageIDInACKS, blnRunStoredProcedure, strStoredProcedureName)

                ' Reached for UnknownPlatform and for any other SchemaType value not listed above.
                Case Else
                    SetException("ImportHL7Message(): Invalid API Platform (Unknown)", "ImportHL7Message()", 34300)
                    Return ""
            End Select
        Catch ex As Exception
            ' Anything thrown inside a branch, such as a call on a Nothing key, is reported with a
            ' "System Error: " prefix.
            SetException("System Error: " + ex.Message,
                                 "ImportHL7Message()", 32001)
            Return ""
        End Try
    End Function
    Private WithEvents MS1UPSInfo As UltraPortSQLObjects.UPSInfo
    Private WithEvents MS2UPSInfo As UltraPortMSSQLOdbcObjects.UPSInfo
    Private WithEvents My1UPSInfo As UltraPortMySQLObjects.UPSInfo
    Private WithEvents My2UPSInfo As UltraPortMySQLOdbcObjects.UPSInfo
    ''' <summary>
    ''' Reads the profile's AutoTrain flag; ImportHL7Message instead consults the flag on the active
    ''' key.
    ''' </summary>
    Public ReadOnly Property AutoTrain As Boolean
        Get
            Return Profile.AutoTrain
        End Get
    End Property

    ''' <summary>
    ''' Backing flag. It stays False until InitializeMe copies a key's IsRunnable into it.
    ''' </summary>
    Private _IsRunnable As Boolean = False
    ''' <summary>
    ''' Reading this property has a side effect: whenever the flag is False, it records a
    ''' not-runnable error. Members that check it and then call ClearErrors keep that error only
    ''' when they refuse, because ClearErrors runs after the check.
    ''' </summary>
    Public Property IsRunnable As Boolean
        Get
            If Not _IsRunnable Then
                SetException("The UltraPort SQL Engine API is not runnable.",
                             "~IsRunnable",
                             1100477)
            End If
            Return _IsRunnable
        End Get
        Private Set(value As Boolean)
            _IsRunnable = value
        End Set
    End Property
    ''' <summary>
    ''' Returns ConnectionState.Broken rather than throwing when the API is not runnable. Otherwise
    ''' it reports the state of the connector chosen by the two profile flags.
    ''' </summary>
    Friend ReadOnly Property DBConnectionState As ConnectionState
        Get
            If Not IsRunnable Then
                SetException("API Is Not Runnable", "SQL Schema APIs", 434301)
                Return ConnectionState.Broken
            End If
            With Profile
                If .IsMicrosoftSQL Then
                    If .IsODBC Then
                        Return MS2Connector.DBConnectionState
                    Else
                        Return MS1Connector.DBConnectionState
                    End If
                Else
                    If .IsODBC Then
                        Return My2Connector.DBConnectionState
                    Else
                        Return My1Connector.DBConnectionState
                    End If
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Declared without a type, so it returns Object. It returns "" when the API is not runnable or
    ''' the profile reports no valid database connection; otherwise it returns the active
    ''' connector's string.
    ''' </summary>
    Public ReadOnly Property ConnectionString
        Get
            If Not IsRunnable Then Return ""
            With Profile
                ' This profile check comes before any connector is touched, so an invalid
                ' configuration yields "" rather than a connector's value.
                If Not .IsValidDatabaseConnn Then Return ""
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Return MS1Connector.ConnectionString
                    Else
                        Return MS2Connector.ConnectionString
                    End If
                Else
                    If Not .IsODBC Then
                        Return My1Connector.ConnectionString
                    Else
                        Return My2Connector.ConnectionString
                    End If
                End If
            End With
        End Get
    End Property


    ''' <summary>
    ''' For ODBC connectors, trust is the inverse of UseODBCLogin: a connector that logs in with
    ''' ODBC credentials reports False, and one that does not reports True. Native connectors report
    ''' their own UseTrustedConnection.
    ''' </summary>
    Public ReadOnly Property UseTrustedConnection As Boolean
        Get
            If Not IsRunnable Then Return False
            With Profile
                If .IsMicrosoftSQL Then
                    If .IsODBC Then
                        If MS2Connector.UseODBCLogin Then
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        Return MS1Connector.UseTrustedConnection
                    End If
                Else
                    If .IsODBC Then
                        If My2Connector.UseODBCLogin Then
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        Return My1Connector.UseTrustedConnection
                    End If
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Returns "" for native back ends; otherwise it returns the DSN of whichever ODBC connector is
    ''' active.
    ''' </summary>
    Public ReadOnly Property DSN As String
        Get
            If Not IsRunnable Then Return ""
            With Profile
                If Not .IsODBC Then Return ""
                If .IsMicrosoftSQL Then
                    Return MS2Connector.DSN
                Else
                    Return My2Connector.DSN
                End If
            End With
        End Get
    End Property


    ''' <summary>
    ''' One user-name question with two sources: ODBC connectors supply ODBCLogin and native
    ''' connectors supply SQLUserID. Returns "" when the API is not runnable.
    ''' </summary>
    Public ReadOnly Property UserID As String
        Get
            If Not IsRunnable Then Return ""
            With Profile
                If .IsODBC Then
                    If .IsMicrosoftSQL Then
                        Return MS2Connector.ODBCLogin
                    Else
                        Return My2Connector.ODBCLogin
                    End If
                Else
                    If Profile.IsMicrosoftSQL Then
                        Return MS1Connector.SQLUserID
                    Else
                        Return My1Connector.SQLUserID
                    End If
                End If
            End With
        End Get
    End Property


    ''' <summary>
    ''' Mirrors UserID: ODBCPassword for ODBC, SQLPassword for native connectors, and "" when the
    ''' API is not runnable.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            If Not IsRunnable Then Return ""
            With Profile
                If .IsODBC Then
                    If .IsMicrosoftSQL Then
                        Return MS2Connector.ODBCPassword
                    Else
                        Return My2Connector.ODBCPassword
                    End If
                Else
                    If Profile.IsMicrosoftSQL Then
                        Return MS1Connector.SQLPassword
                    Else
                        Return My1Connector.SQLPassword
                    End If
                End If
            End With
        End Get
    End Property


    ''' <summary>
    ''' ODBC connections return the literal "ODBC" in place of a server name; native connectors
    ''' report their ServerName.
    ''' </summary>
    Public ReadOnly Property ServerName As String
        Get
            If Not IsRunnable Then Return ""
            With Profile
                If .IsODBC Then
                    Return "ODBC"
                Else
                    If Profile.IsMicrosoftSQL Then
                        Return MS1Connector.ServerName
                    Else
                        Return My1Connector.ServerName
                    End If
                End If
            End With
        End Get
    End Property
    ''' <summary>
    ''' Only MySQL through ODBC asks the key for its Catalog; the other three combinations return
    ''' the profile's DataBaseName. For example, a SQL Server ODBC profile returns DataBaseName,
    ''' because the first test sends every non-MySQL profile to that branch.
    ''' </summary>
    Public ReadOnly Property Catalog() As String
        Get
            If Not IsRunnable Then Return ""
            With Profile
                If Not .IsMySQL Then
                    Return .DataBaseName
                Else
                    If Not .IsODBC Then
                        Return .DataBaseName
                    End If
                    Return My2Key.Catalog
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Unlike Catalog, this asks the connector. Native connectors give DatabaseName, while ODBC
    ''' connectors return their DSN in its place.
    ''' </summary>
    Public ReadOnly Property DatabaseName As String
        Get
            If Not IsRunnable Then Return ""
            With Profile
                If Not .IsODBC Then
                    If Profile.IsMicrosoftSQL Then
                        Return MS1Connector.DatabaseName
                    Else
                        Return My1Connector.DatabaseName
                    End If
                Else
                    If Profile.IsMicrosoftSQL Then
                        Return MS2Connector.DSN
                    Else
                        Return My2Connector.DSN
                    End If
                End If
            End With
        End Get
    End Property
    ''' <summary>
    ''' Only MySQL native can specify a port; both SQL Server variants and MySQL ODBC return False.
    ''' ClearErrors runs after the runnable check, so a successful read removes any earlier error.
    ''' </summary>
    Public ReadOnly Property UsePortNumber As Boolean
        Get
            If Not IsRunnable Then Return False
            ClearErrors()
            With Profile
                If .IsMicrosoftSQL Then
                    Return False
                ElseIf .IsODBC Then
                    Return False
                Else
                    Return My1Connector.SpecifyPortNumber
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Encryption flag from the native connectors: UseEncryption for SQL Server and RequireSSL for
    ''' MySQL. Both ODBC variants return False here.
    ''' </summary>
    Public ReadOnly Property RequireSSL As Boolean
        Get
            If Not IsRunnable Then Return False
            With Profile
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Return MS1Connector.UseEncryption
                    Else
                        Return False
                    End If
                Else
                    If Not .IsODBC Then
                        Return My1Connector.RequireSSL
                    Else
                        Return False
                    End If
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Only MySQL native reads a configured port. Tracing the branches: any SQL Server profile,
    ''' ODBC or not, gets 1433 because the IsMicrosoftSQL test comes first; MySQL ODBC gets 3306; a
    ''' non-runnable API gets 0. Like UsePortNumber, it clears errors on the runnable path.
    ''' </summary>
    Public ReadOnly Property PortNumber As Integer
        Get
            If Not IsRunnable Then Return 0
            ClearErrors()
            With Profile
                If .IsMicrosoftSQL Then
                    Return 1433
                ElseIf .IsODBC Then
                    Return 3306
                Else
                    Return My1Connector.PortNumber
                End If
            End With
        End Get
    End Property
    ''' <summary>
    ''' Returns False for native connections. For ODBC it forwards the active connector's flag, the
    ''' same flag that UseTrustedConnection inverts.
    ''' </summary>
    Public ReadOnly Property UseODBCLogin As Boolean
        Get
            If Not IsRunnable Then Return False
            With Profile()
                If Not .IsODBC Then Return False
                If .IsMicrosoftSQL Then
                    Return MS2Connector.UseODBCLogin
                Else
                    Return My2Connector.UseODBCLogin
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Only SQL Server native can report an Azure connection; every other combination returns
    ''' False.
    ''' </summary>
    Public ReadOnly Property UseAzureConnection As Boolean
        Get
            If Not IsRunnable Then Return False
            With Profile()
                If Not .IsMicrosoftSQL Then
                    Return False
                End If
                If .IsODBC Then Return False
                Return MS1Connector.UseAzureConnection
            End With
        End Get
    End Property
    ''' <summary>
    ''' Untyped (Object) property. It returns the active key's Report, or "" when the API is not
    ''' runnable.
    ''' </summary>
    Public ReadOnly Property APIKeyReport
        Get
            If Not IsRunnable Then Return ""
            With Profile
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Return MS1Key.Report
                    Else
                        Return MS2Key.Report
                    End If
                Else

                    If Not .IsODBC Then
                        Return My1Key.Report
                    Else
                        Return My2Key.Report
                    End If
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Forwards the count held by the active connector, or returns 0 when the API is not runnable.
    ''' </summary>
    Public ReadOnly Property RecordsAffectedByLastSQL As Integer
        Get
            If Not IsRunnable Then Return 0
            With Profile
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Return MS1Connector.RecordsAffectedByLastSQL
                    Else
                        Return MS2Connector.RecordsAffectedByLastSQL
                    End If
                Else

                    If Not .IsODBC Then
                        Return My1Connector.RecordsAffectedByLastSQL
                    Else
                        Return My2Connector.RecordsAffectedByLastSQL
                    End If
                End If
            End With
        End Get
    End Property

    ''' <summary>
    ''' Opens the active connector's connection and returns its result. On failure, the connector's
    ''' LastError and exception number are copied into this object's error, labelled with
    ''' "OpenConnection()".
    ''' </summary>
    Public Function OpenConnection() As Boolean
        Try
            If Not IsRunnable Then Return False
            ClearErrors()
            With Profile()
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Dim yRet As Boolean = MS1Connector.OpenConnection()
                        If Not yRet Then
                            SetException(MS1Connector.LastError,
                                       "OpenConnection()",
                                       MS1Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    Else
                        Dim yRet As Boolean = MS2Connector.OpenConnection()
                        If Not yRet Then
                            SetException(MS2Connector.LastError,
                                       "OpenConnection()",
                                       MS2Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    End If

                Else
                    If Not .IsODBC Then
                        Dim yRet As Boolean = My1Connector.OpenConnection()
                        If Not yRet Then
                            SetException(My1Connector.LastError,
                                       "OpenConnection()",
                                       My1Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    Else
                        Dim yRet As Boolean = My2Connector.OpenConnection()
                        If Not yRet Then
                            SetException(My2Connector.LastError,
                                       "OpenConnection()",
                                       My2Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    End If
                End If

            End With
        Catch ex As Exception
            SetException(ex.Message,
                         "OpenConnection()",
                         4300212)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The counterpart of OpenConnection, with the same error copying. It also runs in the Catch
    ''' blocks of OpenSQLDataTable, OpenSQLQuery and RunTransaction; because it calls ClearErrors,
    ''' those methods record their own error only after it returns.
    ''' </summary>
    Public Function CloseConnection() As Boolean
        Try
            If Not IsRunnable Then Return False
            ClearErrors()
            With Profile()
                If .IsMicrosoftSQL Then

                    If Not .IsODBC Then
                        Dim yRet As Boolean = MS1Connector.CloseConnection()
                        If Not yRet Then
                            SetException(MS1Connector.LastError,
                                           "CloseConnection()",
                                           MS1Connector.LastException.ExceptionNumber)
                        End If

                        Return yRet
                    Else
                        Dim yRet As Boolean = MS2Connector.CloseConnection()
                        If Not yRet Then
                            SetException(MS2Connector.LastError,
                                           "CloseConnection()",
                                           MS2Connector.LastException.ExceptionNumber)
                        End If

                        Return yRet
                    End If
                Else
                    If Not .IsODBC Then
                        Dim yRet As Boolean = My1Connector.CloseConnection()
                        If Not yRet Then
                            SetException(My1Connector.LastError,
                                           "CloseConnection()",
                                           My1Connector.LastException.ExceptionNumber)
                        End If

                        Return yRet
                    Else
                        Dim yRet As Boolean = My2Connector.CloseConnection()
                        If Not yRet Then
                            SetException(My2Connector.LastError,
                                           "CloseConnection()",
                                           My2Connector.LastException.ExceptionNumber)
                        End If

                        Return yRet
                    End If
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message,
                         "CloseConnection()",
                         4354672)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the active connector to verify its connection. Unlike OpenConnection, it does not call
    ''' ClearErrors first, so an error recorded before the call stays in place when verification
    ''' succeeds.
    ''' </summary>
    Public Function VerifyConnection() As Boolean
        Try
            If Not IsRunnable Then Return False
            With Profile()
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Dim yRet As Boolean = MS1Connector.VerifyConnection()
                        If Not yRet Then
                            SetException(MS1Connector.LastError,
                               "OpenConnection()",
                               MS1Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    Else
                        Dim yRet As Boolean = MS2Connector.VerifyConnection()
                        If Not yRet Then
                            SetException(MS2Connector.LastError,
                               "OpenConnection()",
                               MS2Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    End If
                Else
                    If Not .IsODBC Then
                        Dim yRet As Boolean = My1Connector.VerifyConnection()
                        If Not yRet Then
                            SetException(My1Connector.LastError,
                               "OpenConnection()",
                               My1Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    Else
                        Dim yRet As Boolean = My2Connector.VerifyConnection()
                        If Not yRet Then
                            SetException(My2Connector.LastError,
                               "OpenConnection()",
                               My2Connector.LastException.ExceptionNumber)
                        End If
                        Return yRet
                    End If

                End If

            End With

        Catch ex As Exception
            SetException(ex.Message, "VerifyConnection()", 430022)
            Return False


        End Try
    End Function

    ''' <summary>
    ''' Runs a query on the active connector and returns its DataTable; strTableName (default
    ''' "SQLTABLE") and a fixed False are passed through. Failure is detected through the
    ''' connector's IsError, not through the return value, so the connector's table is returned even
    ''' when an error was recorded. These errors go straight to LastException with number 77098,
    ''' bypassing the SetException wrapper.
    ''' </summary>
    Friend Function OpenSQLDataTable(strSQL As String, Optional strTableName As String = "SQLTABLE") As DataTable
        Try
            ' Not runnable returns a new empty DataTable rather than Nothing.
            If Not IsRunnable Then Return New DataTable()
            ClearErrors()
            With Profile()
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Dim yRet As DataTable = MS1Connector.OpenSQLDataTable(strSQL, strTableName, False)
                        If MS1Connector.IsError Then
                            LastException.SetException(MS1Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    Else
                        Dim yRet As DataTable = MS2Connector.OpenSQLDataTable(strSQL, strTableName, False)
                        If MS2Connector.IsError Then
                            LastException.SetException(MS2Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    End If
                Else
                    If Not .IsODBC Then
                        Dim yRet As DataTable = My1Connector.OpenSQLDataTable(strSQL, strTableName, False)
                        If My1Connector.IsError Then
                            LastException.SetException(My1Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    Else
                        Dim yRet As DataTable = My2Connector.OpenSQLDataTable(strSQL, strTableName, False)
                        If My2Connector.IsError Then
                            LastException.SetException(My2Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    End If

                End If

            End With

        Catch ex As Exception
            ' Closes the connection first, because CloseConnection clears errors and would
            ' otherwise wipe the message recorded next. Then returns an empty DataTable.
            CloseConnection()
            SetException(ex.Message, "OpenSQLQuery()", 70930)
            Return New DataTable()

        End Try
    End Function
    ''' <summary>
    ''' The same pattern as OpenSQLDataTable, except that it returns the connector's DataSet and an
    ''' empty DataSet on refusal or exception.
    ''' </summary>
    Friend Function OpenSQLQuery(strSQL As String, Optional strTableName As String = "SQLTABLE") As DataSet
        Try
            If Not IsRunnable Then Return New DataSet()
            ClearErrors()
            With Profile()
                If .IsMicrosoftSQL Then
                    If Not .IsODBC Then
                        Dim yRet As DataSet = MS1Connector.OpenSQLQuery(strSQL, strTableName, False)
                        If MS1Connector.IsError Then
                            LastException.SetException(MS1Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    Else
                        Dim yRet As DataSet = MS2Connector.OpenSQLQuery(strSQL, strTableName, False)
                        If MS2Connector.IsError Then
                            LastException.SetException(MS2Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    End If
                Else
                    If Not .IsODBC Then
                        Dim yRet As DataSet = My1Connector.OpenSQLQuery(strSQL, strTableName, False)
                        If My1Connector.IsError Then
                            LastException.SetException(My1Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    Else
                        Dim yRet As DataSet = My2Connector.OpenSQLQuery(strSQL, strTableName, False)
                        If My2Connector.IsError Then
                            LastException.SetException(My2Connector.LastError,
                                   "OpenSQLQuery()",
                                   77098)
                        End If
                        Return yRet
                    End If
                End If

            End With

        Catch ex As Exception
            CloseConnection()
            SetException(ex.Message, "OpenSQLQuery()", 70930)
            Return New DataSet()
        End Try
    End Function

    ''' <summary>
    ''' Runs one or more statements as a single transaction on the active connector. With a
    ''' delimiter, the text is split and empty pieces are dropped; without one, the whole text is a
    ''' single command. The list is passed with -1 as the second argument.
    ''' </summary>
    Public Function RunTransaction(sSQL As String,
                          Optional commandDelimiter As String = "") As Boolean
        Try
            If Not IsRunnable Then Return False
            ClearErrors()
            Dim myCommands As New List(Of String)
            ' Example: "A;B;;C;" with ";" splits into A, B, "", C, "", and A, B and C are kept.
            ' Pieces made only of spaces have a non-zero length and are kept. An empty sSQL splits
            ' into one empty piece, so the list passed on is empty.
            If commandDelimiter.Length > 0 Then

                Dim myParsedCommands As String() = Split(sSQL, commandDelimiter)
                For i As Integer = 0 To UBound(myParsedCommands)
                    If myParsedCommands(i).Length > 0 Then
                        myCommands.Add(myParsedCommands(i))
                    End If
                Next
            Else
                myCommands.Add(sSQL)
            End If

            With Profile()
                If .IsMicrosoftSQL Then
                    If .IsODBC Then
                        Dim yRet As Boolean = MS2Connector.RunTransaction(myCommands, -1)
                        If Not yRet Then SetException(MS2Connector.LastError,
                                                      "RunTransaction()",
                                                      MS2Connector.LastException.ExceptionNumber)
                        Return yRet
                    Else
                        Dim yRet As Boolean = MS1Connector.RunTransaction(myCommands, -1)
                        If Not yRet Then SetException(MS1Connector.LastError,
                                                      "RunTransaction()",
                                                      MS1Connector.LastException.ExceptionNumber)
                        Return yRet
                    End If


                Else
                    If .IsODBC Then
                        Dim yRet As Boolean = My2Connector.RunTransaction(myCommands, -1)
                        If Not yRet Then SetException(My2Connector.LastError,
                                                      "RunTransaction()",
                                                      My2Connector.LastException.ExceptionNumber)
                        Return yRet
                    Else
                        Dim yRet As Boolean = My1Connector.RunTransaction(myCommands, -1)
                        If Not yRet Then SetException(My1Connector.LastError,
                                                      "RunTransaction()",
                                                      My1Connector.LastException.ExceptionNumber)
                        Return yRet
                    End If
                End If
            End With

        Catch ex As Exception
            ' The connection is closed before the error is recorded, because CloseConnection
            ' clears the error slot.
            CloseConnection()
            SetException(ex.Message, "RunTransaction()", 32430)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a single statement on the active connector. It calls ClearErrors on entry, so an error
    ''' left by an earlier call is gone as soon as the next call starts.
    ''' </summary>
    Public Function ExecuteSQL(sSQL As String) As Boolean
        Try
            If Not IsRunnable Then Return False
            ClearErrors()
            With Profile()
                If .IsMicrosoftSQL Then

                    If Not .IsODBC Then
                        Dim yRet As Boolean = MS1Connector.ExecuteSQL(sSQL)
                        If Not yRet Then SetException(MS1Connector.LastError,
                                                      "ExecuteSQL()",
                                                      MS1Connector.LastException.ExceptionNumber)
                        Return yRet
                    Else
                        Dim yRet As Boolean = MS2Connector.ExecuteSQL(sSQL)
                        If Not yRet Then SetException(MS2Connector.LastError,
                                                      "ExecuteSQL()",
                                                      MS2Connector.LastException.ExceptionNumber)
                        Return yRet
                    End If
                Else
                    If Not .IsODBC Then
                        Dim yRet As Boolean = My1Connector.ExecuteSQL(sSQL)
                        If Not yRet Then SetException(My1Connector.LastError,
                                                      "ExecuteSQL()",
                                                      My1Connector.LastException.ExceptionNumber)
                        Return yRet
                    Else
                        Dim yRet As Boolean = My2Connector.ExecuteSQL(sSQL)
                        If Not yRet Then SetException(My2Connector.LastError,
                                                      "ExecuteSQL()",
                                                      My2Connector.LastException.ExceptionNumber)
                        Return yRet
                    End If
                End If
            End With
        Catch ex As Exception
            SetException(ex.Message, "ExecuteSQL()", 54002)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the SQL Server native connector produces a SqlCommand here. MySQL profiles and SQL
    ''' Server ODBC are refused with error 50406 and Nothing. The command text goes straight to the
    ''' connector's CreateCommand, and a Nothing result copies the connector's error.
    ''' </summary>
    Public Function CreateSQLCommand(Optional strCommand As String = "") As SqlCommand
        Try
            If Not IsRunnable Then Return Nothing
            With Profile
                If Not .IsMicrosoftSQL Then
                    SetException("Invalid Schema Type. Must be MS SQL Native.",
                                 "CreateSQLCommand()",
                                 50406)
                    Return Nothing
                End If
                ' A Microsoft SQL profile using ODBC passes the first test, so this second test is
                ' needed to keep the ODBC connector out.
                If .IsODBC Then
                    SetException("Invalid Schema Type. Must be MS SQL Native.",
                                "CreateSQLCommand()",
                                50406)
                    Return Nothing
                End If
                Dim oTempCommand As SqlCommand = MS1Connector.CreateCommand(strCommand)
                If IsNothing(oTempCommand) Then
                    LastException.SetException(MS1Connector.LastError,
                                               "CreateSQLCommand()",
                                               MS1Connector.LastException.ExceptionNumber)
                End If
                Return oTempCommand

            End With
        Catch ex As Exception
            SetException(ex.Message,
                         "CreateSQLCommand()",
                         433100)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Accepts both ODBC back ends and refuses native ones. CreateCommand is called with no
    ''' argument, and CommandText is set afterwards only when a command came back. A Nothing result
    ''' is returned as it is, with the connector's error copied.
    ''' </summary>
    Public Function CreateOdbcCommand(Optional strCommand As String = "") As Odbc.OdbcCommand
        Try
            If Not IsRunnable Then Return Nothing
            With Profile
                If Not .IsODBC Then
                    SetException("Invalid Schema Type. Must be ODBC.",
                                 "CreateOdbcCommand()",
                                 50406)
                    Return Nothing
                End If
                Dim oTempCommand As Odbc.OdbcCommand
                If .IsMicrosoftSQL Then
                    oTempCommand = MS2Connector.CreateCommand()
                    If IsNothing(oTempCommand) Then
                        LastException.SetException(MS2Connector.LastError,
                                                   "CreateSQLCommand()",
                                                   MS2Connector.LastException.ExceptionNumber)
                    End If
                Else
                    oTempCommand = My2Connector.CreateCommand()
                    If IsNothing(oTempCommand) Then
                        LastException.SetException(My2Connector.LastError,
                                                   "CreateSQLCommand()",
                                                   My2Connector.LastException.ExceptionNumber)
                    End If
                End If
                If Not IsNothing(oTempCommand) Then oTempCommand.CommandText = strCommand
                Return oTempCommand
            End With
        Catch ex As Exception
            SetException(ex.Message,
                         "CreateMySQLCommand()",
                         433100)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' MySQL native only: any SQL Server profile and any ODBC profile are refused with 50406. As in
    ''' CreateOdbcCommand, CreateCommand takes no argument, and the text is set only on a command
    ''' that is not Nothing.
    ''' </summary>
    Public Function CreateMySQLCommand(Optional strCommand As String = "") As MySql.Data.MySqlClient.MySqlCommand
        Try
            If Not IsRunnable Then Return Nothing
            With Profile
                If .IsMicrosoftSQL Then
                    SetException("Invalid Schema Type. Must be MySQL Native.",
                                 "CreateSQLCommand()",
                                 50406)
                    Return Nothing
                End If
                If .IsODBC Then
                    SetException("Invalid Schema Type. Must be MySQL Native.",
                                "CreateSQLCommand()",
                                50406)
                    Return Nothing
                End If
                Dim oTempCommand As MySql.Data.MySqlClient.MySqlCommand = My1Connector.CreateCommand()
                If IsNothing(oTempCommand) Then
                    LastException.SetException(My1Connector.LastError,
                                               "CreateSQLCommand()",
                                               My1Connector.LastException.ExceptionNumber)
                End If
                If Not IsNothing(oTempCommand) Then oTempCommand.CommandText = strCommand
                Return oTempCommand
            End With
        Catch ex As Exception
            SetException(ex.Message,
                         "CreateMySQLCommand()",
                         433100)
            Return Nothing
        End Try

    End Function
End Class
