-- The Anesthesia plug-in's base tables, which ConvertAnesthDatabase alters but creates nowhere.
-- Plainest form: the columns the plug-in's code names. Run once on the practice database before the
-- plug-in is first loaded; ConvertAnesthDatabase then brings them and every other plug-in table up to date.
CREATE TABLE IF NOT EXISTS anestheticrecord (AnestheticRecordNum BIGINT AUTO_INCREMENT PRIMARY KEY, PatNum INT NOT NULL,
  AnestheticDate CHAR(32) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS anestheticdata (AnestheticDataNum BIGINT AUTO_INCREMENT PRIMARY KEY, AnestheticRecordNum INT NOT NULL,
  PatWgt CHAR(3), PatHgt CHAR(2), ASA_EModifier CHAR(1), Asst CHAR(32), IVGauge CHAR(3), IVAtt CHAR(3), IVFVol CHAR(4),
  O2LMin CHAR(3), N2OLMin CHAR(3), RteNasHood BOOL, RteETT BOOL, VSMName CHAR(20), VSMSerNum CHAR(20));
CREATE TABLE IF NOT EXISTS anesthmedsgiven (AnestheticMedNum BIGINT AUTO_INCREMENT PRIMARY KEY, AnestheticRecordNum INT NOT NULL,
  AnesthMedNum INT NOT NULL);
-- LocationNum is added as the seventh column (index 6), which the conversion reads.
CREATE TABLE IF NOT EXISTS anesthmedsintake (AnestheticMedNum BIGINT AUTO_INCREMENT PRIMARY KEY, IntakeDate CHAR(32),
  AnesthMedName VARCHAR(50), Qty INT, SupplierIDNum BIGINT, InvoiceNum VARCHAR(20));
-- Read by position in the conversion: AnestheticMedNum, AnesthMedName, AnesthHowSupplied, QtyOnHand, DEASchedule.
CREATE TABLE IF NOT EXISTS anesthmedsinventory (AnestheticMedNum BIGINT AUTO_INCREMENT PRIMARY KEY, AnesthMedName VARCHAR(50) NOT NULL,
  AnesthHowSupplied VARCHAR(20) NOT NULL, QtyOnHand VARCHAR(10) NOT NULL, DEASchedule VARCHAR(3) NOT NULL);
CREATE TABLE IF NOT EXISTS anesthmedsinventoryadj (AdjustNum BIGINT AUTO_INCREMENT PRIMARY KEY, AnestheticMedNum INT NOT NULL);
CREATE TABLE IF NOT EXISTS anesthscore (AnesthScoreNum BIGINT AUTO_INCREMENT PRIMARY KEY, AnestheticRecordNum INT NOT NULL);
CREATE TABLE IF NOT EXISTS anesthvsdata (AnesthVSDataNum BIGINT AUTO_INCREMENT PRIMARY KEY, AnestheticRecordNum INT NOT NULL,
  PatNum INT NOT NULL, VSMName CHAR(20), VSTimeStamp CHAR(32), BP CHAR(7), HR CHAR(3), SpO2 CHAR(3), EtCO2 CHAR(3), Temp CHAR(4));
-- Renamed to anesthmedsupplier by the conversion.
CREATE TABLE IF NOT EXISTS anesthmedsuppliers (SupplierIDNum BIGINT AUTO_INCREMENT PRIMARY KEY, SupplierName VARCHAR(255) NOT NULL,
  Phone VARCHAR(30), Fax VARCHAR(30));
