-- UltraPort SQL Schema API: the base tables for MySQL / MariaDB (016 native, 017 ODBC).
-- Written for the schema prefix HL7: for a key with another SCHEMAPREFIX, replace "HL7_" with "<prefix>_".
-- Segment tables (<prefix>_Segment_<SEG>_A/_B) and their columns are made by schema training;
-- the engine needs the MSH and PID tables to be there before it trains.
-- Apply with: mysql -u <user> -p <database> < UltraPortMySQLSchema.sql

CREATE TABLE IF NOT EXISTS HL7_SchemaMaster (
  APIKey LONGTEXT NULL,
  APIKeyModified DATETIME NULL,
  VendorDefinition LONGTEXT NULL
);

CREATE TABLE IF NOT EXISTS HL7_HL7Data (
  MessageID VARCHAR(50) NOT NULL PRIMARY KEY,
  DateLoaded DATETIME NULL,
  LastLoaded DATETIME NULL,
  LoadCount INT NULL,
  VendorName VARCHAR(50) NULL,
  VendorVersion VARCHAR(50) NULL,
  MsgControl VARCHAR(255) NULL,
  MsgType VARCHAR(50) NULL,
  MsgEvent VARCHAR(50) NULL,
  PartnerAPP VARCHAR(255) NULL,
  Inbound TINYINT NULL,
  Outbound TINYINT NULL,
  Processed TINYINT NULL,
  Loaded TINYINT NULL,
  SchemaLoaded TINYINT NULL,
  HL7Format TINYINT NULL,
  StatusMessage VARCHAR(255) NULL,
  Warnings INT NULL,
  MessageSize INT NULL,
  SegmentCount INT NULL,
  HL7Message LONGTEXT NULL
);

CREATE TABLE IF NOT EXISTS HL7_MessageManifest (
  MessageID VARCHAR(50) NOT NULL,
  SegmentName VARCHAR(50) NOT NULL,
  SegmentIDX INT NOT NULL,
  SegmentData LONGTEXT NULL,
  PRIMARY KEY (MessageID, SegmentIDX)
);

CREATE TABLE IF NOT EXISTS HL7_MessageErrors (
  Error_ID VARCHAR(50) NOT NULL PRIMARY KEY,
  DateLoaded DATETIME NULL,
  MessageID VARCHAR(50) NULL,
  ErrorMessage LONGTEXT NULL
);

CREATE TABLE IF NOT EXISTS HL7_MessageAcks (
  RecordID VARCHAR(50) NOT NULL PRIMARY KEY,
  MessageID VARCHAR(50) NULL,
  ACKDirection INT NULL,
  ACKDate DATETIME NULL,
  ACKCode VARCHAR(10) NULL,
  ACKStatusMessage LONGTEXT NULL,
  ACKHL7Message LONGTEXT NULL
);

CREATE TABLE IF NOT EXISTS HL7_Segment_MSH_A (MessageID VARCHAR(50) NOT NULL, IDX INT NOT NULL, UNIQUE INDEX EH_MSH1_MSGIDX (MessageID, IDX));
CREATE TABLE IF NOT EXISTS HL7_Segment_PID_A (MessageID VARCHAR(50) NOT NULL, IDX INT NOT NULL, UNIQUE INDEX EH_PID1_MSGIDX (MessageID, IDX));

-- The listener (004) checks that these exist before it starts.
CREATE TABLE IF NOT EXISTS HL7_SchemaMaintenance (RecordID VARCHAR(50) NOT NULL PRIMARY KEY);
CREATE TABLE IF NOT EXISTS HL7_QueueUsers (RecordID VARCHAR(50) NOT NULL PRIMARY KEY);
CREATE TABLE IF NOT EXISTS HL7_QueueUsersAudit (RecordID VARCHAR(50) NOT NULL PRIMARY KEY);
CREATE TABLE IF NOT EXISTS HL7_QueueTemplates (RecordID VARCHAR(50) NOT NULL PRIMARY KEY);
