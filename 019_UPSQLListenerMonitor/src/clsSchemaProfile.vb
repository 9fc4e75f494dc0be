' Stores a database connection profile as attributes on a single XML root element and exposes each
' setting as a typed property. Every named property reads or writes one attribute through Item.
' ItemBoolean, ItemInteger and ItemBase64 sit on top of Item and turn the stored text into
' booleans, integers or Base64-encoded strings. The XML has to be loaded through a constructor or
' ProfileXML before any value is stored, because Item does nothing while no root element exists.
' Failures are not thrown to callers; they are recorded in LastError and IsError, and most getters
' reset that error state at the start of each read.
Option Explicit On

Imports SchemaEngineAPI


''' <summary>
''' Mutable holder with no locking, so concurrent readers and writers share the same XML root and
''' error fields.
''' </summary>
Friend Class clsSchemaProfile


#Region "Class Variables"
    ''' <summary>
    ''' Only a successful non-empty load sets this, and SchemaName checks it to decide whether the
    ''' profile has content.
    ''' </summary>
    Private _XMLString As String = ""
    Private _XMLCollection As New APIXml()
    ''' <summary>
    ''' Target of every Item read and write; while this is Nothing, reads return "" and writes are
    ''' silently dropped.
    ''' </summary>
    Private _XMLRoot As System.Xml.XmlElement
    ''' <summary>
    ''' Kept in step with _LastError by SetError, so it is True exactly when the last message is
    ''' non-empty.
    ''' </summary>
    Private _ISError As Boolean = False
    Private _LastError As String = ""
    ''' <summary>
    ''' Held in memory only and never written to the XML; MaskedPassword reads this field rather
    ''' than the stored DB_PASSWORD attribute.
    ''' </summary>
    Friend _DBPASSWORD As String = ""

    ''' <summary>
    ''' These public fields, like the two warning levels below, are plain in-memory values that do
    ''' not go through Item, so ProfileXML does not include them.
    ''' </summary>
    Friend _PurgeDays As Integer = 0
    Friend _OnlyPurgeProcessed As Boolean = False

    Friend _MaintenancePlanType As SQL_SCHEMAMAINTENANCELEVEL = SQL_SCHEMAMAINTENANCELEVEL.enSQLNoMaintenance

    Friend _TruncationWarningLevel As SQL_SCHEMAWARNINGLEVEL = SQL_SCHEMAWARNINGLEVEL.enSQLNoWarning
    Friend _UNKSegmentWarningLevel As SQL_SCHEMAWARNINGLEVEL = SQL_SCHEMAWARNINGLEVEL.enSQLNoWarning
#End Region

#Region "ODBC DSN"
    Friend Property ODBCDSN() As String
        Get
            Return Item("DSN")
        End Get
        Set(ByVal value As String)
            Item("DSN") = value
        End Set
    End Property
#End Region

#Region "Force TLS For MySQL Connection"
    Friend Property RequireSSL() As Boolean
        Get
            ' Booleans are written as value.ToString, which gives "True" or "False", and CBool in
            ' ItemBoolean reads that form back.
            Return ItemBoolean("REQUIRESSLFORMYSQL", False)
        End Get
        Set(ByVal value As Boolean)
            Item("REQUIRESSLFORMYSQL") = value.ToString
        End Set
    End Property
#End Region

#Region "Force MyISAM"
    Friend Property ForceMyISAM() As Boolean
        Get
            Return ItemBoolean("FORCEMYISAM", False)
        End Get
        Set(ByVal value As Boolean)
            Item("FORCEMYISAM") = value.ToString
        End Set
    End Property
#End Region

#Region "AutoTrain || AutoLearn"
    Friend Property AutoTrain() As Boolean
        Get
            Return ItemBoolean("AUTOTRAIN", False)
        End Get
        Set(ByVal value As Boolean)
            ' Goes through the ItemBoolean setter, which ignores the default argument and stores
            ' value.ToString, so the result is the same as writing Item directly.
            ItemBoolean("AUTOTRAIN", False) = value
        End Set
    End Property
#End Region

#Region "Use ODBC Login"
    Friend Property UseODBCLogin() As Boolean
        Get
            Return ItemBoolean("USEODBCLOGIN", False)
        End Get
        Set(ByVal value As Boolean)
            Item("USEODBCLOGIN") = value.ToString
        End Set
    End Property
#End Region

#Region "ODBC Username"
    Friend Property ODBCLogin() As String
        Get
            Return Item("ODBCLOGIN")
        End Get
        Set(ByVal value As String)
            Item("ODBCLOGIN") = value
        End Set
    End Property
#End Region

#Region "ODBC Password"
    Friend Property ODBCPassword() As String
        Get
            ' The attribute holds Base64 text; ItemBase64 decodes it on read and encodes it on
            ' write, so callers see plain text.
            Return ItemBase64("ODBCPASSWORD")
        End Get
        Set(value As String)
            ItemBase64("ODBCPASSWORD") = value
        End Set
    End Property
#End Region

#Region "MySQL Custom Port"
    Friend Property MySQLPortNumber() As Integer
        Get
            ' Returns 3306 when the attribute is missing or does not parse as an integer.
            Return ItemInteger("MYSQLPORTNUMBER", 3306)
        End Get
        Set(ByVal value As Integer)
            Item("MYSQLPORTNUMBER") = value.ToString
        End Set
    End Property
#End Region

#Region "MySQL Force Lower Case"
    Friend Property MySQLForceLowerCase() As Boolean
        Get
            Return ItemBoolean("FORCELOWERCASE", False)
        End Get
        Set(ByVal value As Boolean)
            Item("FORCELOWERCASE") = value.ToString
        End Set
    End Property
#End Region

#Region "MySQL Custom Port"
    Friend Property UseAlternatePort() As Boolean
        Get
            Return ItemBoolean("USEALTERNATEMYSQLPORT", False)
        End Get
        Set(ByVal value As Boolean)
            Item("USEALTERNATEMYSQLPORT") = value.ToString
        End Set
    End Property
#End Region


    Friend ReadOnly Property IsODBC() As Boolean
        Get
            ' Gives False for an Unknown platform before testing for either ODBC member.
            If IsValidDatabaseConnn = False Then Return False
            Return SchemaType = APIKeyPlatform.enMicrosoftODBC _
                Or SchemaType = APIKeyPlatform.enMySQLODBC
        End Get

    End Property

    Friend ReadOnly Property IsMySQL() As Boolean
        Get
            ' SchemaType only ever returns four platform members or Unknown, so this is True
            ' exactly for enMySQL and enMySQLODBC.
            If IsValidDatabaseConnn = False Then Return False
            If IsMicrosoftSQL = True Then Return False
            Return True
        End Get

    End Property

    Friend ReadOnly Property IsValidDatabaseConnn() As Boolean
        Get
            If SchemaType = APIKeyPlatform.Unknown Then Return False
            Return True
        End Get
    End Property
    Friend ReadOnly Property IsMicrosoftSQL() As Boolean
        Get
            If IsValidDatabaseConnn = False Then Return False
            Return SchemaType = APIKeyPlatform.enMicrosoftSQL Or SchemaType = APIKeyPlatform.enMicrosoftODBC
        End Get

    End Property

#Region "Platform ID Number"
    ''' <summary>
    ''' Stored as the enum's integer value in text form, for example CInt(enMySQL).ToString.
    ''' </summary>
    Friend Property SchemaType() As APIKeyPlatform
        Get
            Dim strIDNumber As String = Item("SCHEMATYPE")
            ' This getter has a side effect: a missing attribute is written back as "-1" before
            ' Unknown is returned.
            If Len(strIDNumber) = 0 Then
                Item("SCHEMATYPE") = "-1"
                Return APIKeyPlatform.Unknown
            End If

            ' A number that matches none of the four listed members, such as the "-1" written
            ' above, falls through to Case Else and gives Unknown.
            Select Case CInt(strIDNumber)
                Case APIKeyPlatform.enMySQL
                    Return APIKeyPlatform.enMySQL

                Case APIKeyPlatform.enMySQLODBC
                    Return APIKeyPlatform.enMySQLODBC

                Case APIKeyPlatform.enMicrosoftODBC
                    Return APIKeyPlatform.enMicrosoftODBC

                Case APIKeyPlatform.enMicrosoftSQL
                    Return APIKeyPlatform.enMicrosoftSQL

                Case Else : Return APIKeyPlatform.Unknown
            End Select


        End Get
        Set(value As APIKeyPlatform)
            Item("SCHEMATYPE") = CInt(value).ToString
        End Set
    End Property

    ''' <summary>
    ''' Builds one asterisk for each character of _DBPASSWORD; for example, an eight-character value
    ''' gives "********". An empty field gives "".
    ''' </summary>
    Friend Function MaskedPassword() As String
        Try
            Dim lngCounter As Integer = 0
            Dim strRet As String = ""


            For lngCounter = 1 To Len(_DBPASSWORD)
                strRet &= "*"
            Next
            Return strRet
        Catch ex As Exception : Return ""
        End Try
    End Function
#End Region

#Region "Property Get / Let"

#Region "Boolean Value"
    ''' <summary>
    ''' Marked Default, so indexing the object by a name alone, as in profile("AUTOTRAIN"), reads
    ''' this boolean view. A missing attribute returns blnDefaultValue.
    ''' </summary>
    Default Friend Property ItemBoolean(strPropertyName As String, Optional blnDefaultValue As Boolean = False) As Boolean
        Get
            Try
                ' Wipes any earlier error, so after this read IsError only reflects failures from
                ' this call or from the Item read inside it.
                ClearErrors()
                Dim blnRet As Boolean = False
                Dim val As String = Item(strPropertyName)

                If Len(val) = 0 Then
                    blnRet = blnDefaultValue
                Else
                    Try
                        ' Text that CBool cannot convert records the exception message and falls
                        ' back to the default instead of throwing.
                        blnRet = CBool(val)
                    Catch ex As System.Exception
                        SetError(ex.Message)
                        blnRet = blnDefaultValue
                    End Try
                End If

                Return blnRet
            Catch ex As System.Exception
                SetError(ex.Message)
                Return blnDefaultValue
            End Try


        End Get
        Set(value As Boolean)
            ' The default argument plays no part when writing.
            Item(strPropertyName) = value.ToString
        End Set
    End Property
#End Region

#Region "Create API Key Flag"
    Friend Property CreateDockerKey() As Boolean
        Get
            Return ItemBoolean("CREATEAPIKEY", False)
        End Get
        Set(value As Boolean)
            ItemBoolean("CREATEAPIKEY", False) = value
        End Set
    End Property
#End Region

#Region "API Key ID"
    Friend Property DockerKeyID() As String
        Get
            Return Item("APIKEYID")
        End Get
        Set(value As String)
            Item("APIKEYID") = value
        End Set
    End Property
#End Region

#Region "Should we save the make the key a file for docker?"
    Friend Property ExportDockerKeyToFile() As Boolean
        Get
            Return ItemBoolean("EXPORTAPIKEY", False)
        End Get
        Set(value As Boolean)
            ItemBoolean("EXPORTAPIKEY", False) = value
        End Set
    End Property
#End Region

#Region "Docker File Folder"
    Friend Property DockerKeyFolder() As String
        Get
            Return Item("DOCKERKEYFOLDER")
        End Get
        Set(value As String)
            Item("DOCKERKEYFOLDER") = value
        End Set
    End Property
#End Region

#Region "Widget Allowed to create tables"
    Friend Property AllowAPIToAlterSchema() As Boolean
        Get
            Return ItemBoolean("ALLOWAPITOALTERSCHEMA", False)
        End Get
        Set(value As Boolean)
            ItemBoolean("ALLOWAPITOALTERSCHEMA", False) = value
        End Set
    End Property
#End Region

#Region "Connection Verified"
    Friend Property ConnectionVerified() As Boolean
        Get
            Return ItemBoolean("CONNECTIONVERIFIED", False)
        End Get
        Set(value As Boolean)
            ItemBoolean("CONNECTIONVERIFIED", False) = value
        End Set
    End Property
#End Region

#Region "Schema Created Property"
    Friend Property SchemaCreated() As Boolean
        Get
            Return ItemBoolean("SCHEMACREATED", False)
        End Get
        Set(value As Boolean)
            ItemBoolean("SCHEMACREATED", False) = value
        End Set
    End Property
#End Region

#Region "Connection Verified and Schema Created"
    Friend ReadOnly Property ConnectedAndCreated() As Boolean
        Get
            ' Both stored flags must be True; a missing attribute reads as False and so fails this
            ' check.
            If Not ConnectionVerified Then Return False
            If Not SchemaCreated Then Return False
            Return True
        End Get
    End Property
#End Region

#Region "Connection Timeout"
    Friend Property ConnectionTimeOut() As Integer
        Get
            Return ItemInteger("DB_CONNECTIONTIMEOUT", 30)
        End Get
        Set(value As Integer)
            ItemInteger("DB_CONNECTIONTIMEOUT", 30) = value
        End Set
    End Property
#End Region

#Region "Enhanced SQL Drive (AzureConnector)"
    Friend Property UseAzureConnector() As Boolean
        Get
            Return ItemBoolean("USEALTERNATESQLDRIVER", False)
        End Get
        Set(value As Boolean)
            ItemBoolean("USEALTERNATESQLDRIVER", False) = value
        End Set
    End Property
#End Region

#Region "Schema Prefix"
    Friend Property SchemaPrefix() As String
        Get
            Return Item("SCHEMAPREFIX")
        End Get
        Set(value As String)
            Item("SCHEMAPREFIX") = value
        End Set
    End Property
#End Region

#End Region

#Region "ItemInteger"
    Friend Property ItemInteger(strPropertyName As String, Optional intError As Integer = -1) As Integer
        Get
            ClearErrors()
            Try
                Dim strNumber As String = Item(strPropertyName)
                ' An empty attribute is replaced by the default's text, so CInt turns it straight
                ' back into intError.
                If strNumber.Length = 0 Then strNumber = intError.ToString

                Return CInt(strNumber)
            Catch ex As Exception : Return intError
            End Try

        End Get
        Set(value As Integer)
            Item(strPropertyName) = value.ToString
        End Set
    End Property
#End Region

#Region "SQL Connection Class"

#Region "Properties"

    ''' <summary>
    ''' Read-only view of the decoded DB_PASSWORD attribute; it is separate from the _DBPASSWORD
    ''' field used by MaskedPassword.
    ''' </summary>
    Friend ReadOnly Property GetDatabasePassword() As String
        Get
            Return ItemBase64("DB_PASSWORD")
        End Get
    End Property

    Friend Property ItemBase64(strPropertyName As String) As String
        Get
            Dim strTemp As String = Item(strPropertyName)

            If Len(strTemp) > 0 Then
                ' Returns StringOut whether or not the decode reports success.
                Dim ret As EHStringManagerType = PUB_DecodeBase64(strTemp)
                Return ret.StringOut
            End If
            Return strTemp
        End Get
        Set(value As String)
            ' Empty input skips encoding and stores an empty attribute. Non-empty input is stored
            ' only when the encoding succeeds; otherwise the old attribute stays as it was.
            If Len(value) > 0 Then
                Dim ret As EHStringManagerType = PUB_EncodeBase64(value)
                If ret.Success Then
                    Item(strPropertyName) = ret.StringOut
                End If
                Return
            End If
            Item(strPropertyName) = value
        End Set
    End Property

    Friend Property UserID() As String
        Get
            Return Item("DB_USERID")
        End Get
        Set(ByVal value As String)
            Item("DB_USERID") = value
        End Set
    End Property

    Friend Property UseTrustedConnection() As Boolean
        Get
            Return ItemBoolean("DB_TRUSTEDCONNECTION", False)
        End Get
        Set(ByVal value As Boolean)
            ItemBoolean("DB_TRUSTEDCONNECTION", False) = value
        End Set
    End Property

    Friend Property DataBaseName() As String
        Get
            Return Item("DB_DATABASENAME")
        End Get
        Set(ByVal value As String)
            Item("DB_DATABASENAME") = value
        End Set
    End Property

    Friend Property ServerName() As String
        Get
            Return Item("DB_SERVERNAME")
        End Get
        Set(ByVal value As String)
            Item("DB_SERVERNAME") = value
        End Set
    End Property

#End Region

#End Region


#Region "Schema Vendor Friendly Name"
    Friend Property VendorDisplayName() As String
        Get
            Return Item("VENDORDISPLAYNAME")
        End Get
        Set(value As String)
            Item("VENDORDISPLAYNAME") = value
        End Set
    End Property
#End Region

#Region "Schema Vendor ID"
    Friend Property VendorID() As String
        Get
            Return Item("SCHEMAVENDORID")
        End Get
        Set(value As String)
            Item("SCHEMAVENDORID") = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Names are upper-cased before lookup, so "dsn" and "DSN" reach the same attribute. Every
    ''' typed property in this class routes through here.
    ''' </summary>
    Friend Property Item(strPropertyName As String) As String
        Get
            Try

                If _XMLRoot Is Nothing Then Return ""
                ' Passes "" as the value returned when the attribute is absent, which is what the
                ' Len checks in the callers test for.
                Return _XMLCollection.GetAttribute(_XMLRoot, strPropertyName.ToUpper, "")
            Catch ex As Exception
                SetError(ex.Message)
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            Try
                ' Writing before a root element exists is dropped without any error being
                ' recorded.
                If _XMLRoot Is Nothing Then Exit Property
                Call _XMLCollection.SetAttribute(_XMLRoot, strPropertyName.ToUpper, value)
            Catch ex As Exception
                SetError(ex.Message)
            End Try

        End Set
    End Property


#Region "Profile XML"
    Friend Property ProfileXML() As String
        Get
            ' Setting this reloads the whole profile through LoadProfileXML, while reading it
            ' takes the XML wrapper's current Value.
            Return _XMLCollection.Value
        End Get
        Set(ByVal value As String)
            LoadProfileXML(value)
        End Set
    End Property
#End Region

#Region "Store Segment Data"
    Friend Property StoreSegmentData() As Boolean
        Get
            ' Reads default to True when the attribute is missing. The False passed in the setter
            ' has no effect, since the setter ignores the default.
            Return ItemBoolean("STORESEGMENTDATA", True)
        End Get
        Set(ByVal value As Boolean)
            ItemBoolean("STORESEGMENTDATA", False) = value
        End Set
    End Property
#End Region

#Region "Profile Name"
    Friend Property ProfileName() As String
        Get
            Return Item("PROFILENAME")
        End Get
        Set(value As String)
            Item("PROFILENAME") = value
        End Set
    End Property
#End Region

#Region "Profile ID"
    Friend Property ProfileID() As String
        Get
            Return Item("PROFILEID")
        End Get
        Set(value As String)
            Item("PROFILEID") = value
        End Set
    End Property
#End Region

#Region "SchemaName"
    ''' <summary>
    ''' For prefix "HL7" and profile name "Main" this gives "[HL7] Main". It is "" for a profile
    ''' created from empty XML, even after properties have been set, because _XMLString stays empty.
    ''' </summary>
    Friend ReadOnly Property SchemaName() As String
        Get
            Try
                If Len(_XMLString) > 0 Then
                    Return "[" & Item("SCHEMAPREFIX") & "] " & Item("PROFILENAME")
                End If

                Return ""

            Catch ex As Exception
                SetError(ex.Message)
                Return ""
            End Try
        End Get
    End Property
#End Region

#Region "Clear XML Application Options"
    Private Function LoadProfileXML(sXML As String) As Boolean
        Try
            ClearErrors()

            ' Empty input starts over with a new wrapper holding an empty PROFILE root. _XMLString
            ' is left unchanged on this path.
            If Len(sXML) = 0 Then
                _XMLCollection = New APIXml()
                _XMLCollection.OpenFromString("<PROFILE></PROFILE>")
                _XMLRoot = _XMLCollection.GetRootElement
                Return True
            End If

            ' Non-empty input reuses the existing wrapper instead of creating a new one.
            With _XMLCollection
                ' When parsing fails, the method returns before _XMLRoot is reassigned, so the
                ' root reference keeps pointing at the previously loaded element.
                If .OpenFromString(sXML) = False Then
                    SetError("Error opening profile xml")
                    Return False
                End If

                ' Recorded only after a successful parse, so SchemaName treats the profile as
                ' loaded from this point on.
                _XMLString = sXML
                _XMLRoot = .GetRootElement
            End With

            Return True

        Catch ex As Exception : SetError(ex.Message) : Return False
        End Try

    End Function
#End Region

#Region "Error Handling"
    ''' <summary>
    ''' Works by passing an empty message, which SetError treats as "no error".
    ''' </summary>
    Public Sub ClearErrors()
        '###################################################################
        'ROUTINE: ClearErrors
        'PURPOSE: This clears the internal error variables
        '###################################################################
        Try : SetError("")
        Catch ex As Exception
            'Do Nothing, cant clear error so why throw an error?!
        End Try

    End Sub

    Friend Sub SetError(strMessage As String)
        '###################################################################
        'ROUTINE: SetError
        'PURPOSE: This function is used to set the current error (if any) stored in 
        '                       this class.
        '###################################################################

        Try
            _LastError = strMessage
            ' Any non-empty message marks the object as being in error, and passing "" clears that
            ' state.
            _ISError = (Len(_LastError) <> 0)
            Return
        Catch ex As Exception
            'Do Nothing, cant clear error so why throw an error?!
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
#End Region

#Region "New and Destroy"

    Sub New()
        ' Parameterless construction gives an empty PROFILE root, so properties can be written at
        ' once. Exceptions are swallowed here, although LoadProfileXML already catches its own.
        Try : LoadProfileXML("")
        Catch ex As Exception : End Try
    End Sub
    ''' <summary>
    ''' Load failures are not thrown; check IsError and LastError after construction to see whether
    ''' the XML was accepted.
    ''' </summary>
    Sub New(strProfileXML As String)
        Try : LoadProfileXML(strProfileXML)
        Catch ex As Exception : End Try
    End Sub

#End Region


End Class
