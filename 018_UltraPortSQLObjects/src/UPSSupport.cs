namespace UltraPortSQLObjects
{
    public enum DBBaseDataTypeEnum
    {
        BDT_String,
        BDT_Date,
        BDT_Numeric,
        BDT_BlobText,
        BDT_Other
    }
    public enum EHFA_ErrorType
    {
        EHFA_NoError,
        EHFA_SystemError,
        EHFA_FileIsBlank,
        EHFA_FileHasNoMessages,
        EHFA_FileDoesNotExist,
        EHFA_InvalidPropertyValues,
        EHFA_NoFileIsOpen,
        EHFA_MessageNotFound,
        EHFA_FileAccessError,
        EHFA_AnalysisCancelled,
        EHFA_InvalidObjectState
    };
    public delegate void EventDelegate(object sender, System.EventArgs e);
    public enum HL7DateTimePrecision
    {
        enDay,
        enMinute,
        enSeconds,
        enMilliseconds
    }
    public enum HTExistenceState
    {
        enUnknown = -1,
        enFalse = 0,
        enTrue = 1
    }
    internal enum ParentObjectClassType
    {
        enUnknowObjectType = -1,
        enSQLSchemaAPIKey = 0,
        enHL7StringAnalyzer = 1,
        enUPSInfo = 2,
        enHL7FileAnalyzer = 3,
        enSQLHL7Importer = 4,
        enSchemaTrainer = 5,
        enHL7FolderAnalyzer = 6,
        enHL7DefinitionData = 7,
    }
    public enum SQLAPIKeyPlatform
    {
        SAP_Unknown = -1,
        SAP_MicrosoftSQLServer,
        SAP_MySQLServerNative,
        SAP_MySQLServerODBC,
        SAP_MSSQLServerODBC
    }
    public enum SQL_IMPORTAPIWARNINGLEVEL
    {
        enSQLDoNothing = -1,      //do not log the error, ignore and continue
        enSQLAddToWarningTable,   //log the error in the warning table, block the import and continue
        enSQLFatal,               //log the error, rerturn a pass on status and thrOW an exception in the package
        enSQLUseColumnC0,
        SQL_IMPORT_WARNINGLEVEL_INFO = enSQLAddToWarningTable   //the listener's name: log in the warning table and continue
    }
}
