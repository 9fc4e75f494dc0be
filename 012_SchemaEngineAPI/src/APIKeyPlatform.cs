namespace SchemaEngineAPI
{
    /// <summary>
    /// The SQL platform an API key is made for, valued as APIKeyReader.APIPlatform maps the key's SCHEMATYPE.
    /// Each caller names the platforms its own way; the names of one platform share its value.
    /// </summary>
    public enum APIKeyPlatform
    {
        SAP_Unknown = -1, Unknown = -1, UnknownPlatform = -1,
        SAP_MicrosoftSQLServer = 0, MSSQL = 0, MSSQLS = 0, SQLServerNative = 0, SQLServer_ = 0, enMicrosoftSQL = 0,
        SAP_MySQLServerNative = 1, MySQL = 1, MySQLNative = 1, enMySQL = 1,
        SAP_MySQLServerODBC = 2, MySQLOdbc = 2, enMySQLODBC = 2,
        SAP_MSSQLServerODBC = 3, MSOdbc = 3, MSSQLOdbc = 3, ODBCMSSQL = 3, SQLServerODBC = 3, enMicrosoftODBC = 3,
        // No key has these platforms.
        Oracle = 100, OdbcAccess_ = 101
    }
}
