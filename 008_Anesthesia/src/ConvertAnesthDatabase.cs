/*
 * Brings the anesthesia plugin's MySQL schema up to date for the running plugin version. Begin
 * first refuses to run if the plugin's major.minor version is newer than the host application's.
 * It then records the plugin version in the host's preference table and calls To7_1_0. That starts
 * a fixed chain: each ToX step makes its changes and tail-calls the next, down to To21_3_22.
 * Because Begin starts the chain on every start, most steps are written to be rerun. A probing
 * SELECT that throws when a column is missing leads to the ALTER that adds it, CREATE TABLE IF NOT
 * EXISTS guards new tables, and empty catches swallow errors where a change may already be in
 * place. The two static arrays are filled only as a side effect of the inventory copy in To14_2_1.
 */
using OpenDentBusiness;
using System;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using CodeBase;
using DataConnectionBase;

namespace Anesthesia {
	public static class ConvertAnesthDatabase {
		/// <summary>
		/// Version read from the stored preference before this run, or 1.0 when no preference row
		/// existed; Begin uses it only to decide whether to drop anesth_plugin and rewrite the
		/// stored version.
		/// </summary>
		private static Version FromVersion;
		/// <summary>
		/// Full version string of this assembly, as produced by Version.ToString. Begin writes it
		/// to the preference row, and To7_9_9 writes it to anesthpreference.VersionNum.
		/// </summary>
		private static string versionNum;
		/// <summary>
		/// Major.minor part of the assembly version as text, for example "20.4" for assembly
		/// version 20.4.30.0.
		/// </summary>
		private static string versionNumMajMin;
		private static Version ThisAssemblyVersion;

		/// <summary>
		/// Filled in To14_2_1 with one element per anesthmedsinventory row, but only on a run that
		/// copies inventory into anesthmedsinventorycount; otherwise it keeps its previous value,
		/// null if never assigned.
		/// </summary>
		public static AnesthMedsInventory[] ListAnesthMeds;
		/// <summary>
		/// Filled in To14_2_1 with one element per anesthmedsintake row; only LocationNum is read
		/// into each element, and only to decide whether to run the location fix-up.
		/// </summary>
		public static AnesthMedsIntake[] ListAnesthMedsIntake;

		/// <summary>
		/// Entry point for the conversion. It checks versions, keeps the stored plugin version
		/// current, then runs every conversion step in order. An exception from the version check,
		/// from an unparseable stored version, or from any unguarded statement in the chain leaves
		/// Begin early, and later steps are not applied.
		/// </summary>
		public static void Begin() {
			// For the web client role, the call goes to Meth.GetVoid with this method's identity
			// and returns at once, so none of the database work below runs in this process.
			if(RemotingClient.RemotingRole==RemotingRole.ClientWeb) {
				Meth.GetVoid(MethodBase.GetCurrentMethod());
				return;
			}
			Version odVersion=Assembly.GetAssembly(typeof(Db)).GetName().Version;
			Version odVersionMajMin=new Version(odVersion.Major,odVersion.Minor);
			ThisAssemblyVersion=Assembly.GetExecutingAssembly().GetName().Version;
			Version thisAssemblyVersionMajMin=new Version(ThisAssemblyVersion.Major,ThisAssemblyVersion.Minor);
			versionNum=ThisAssemblyVersion.ToString();
			versionNumMajMin=thisAssemblyVersionMajMin.ToString();
			if(thisAssemblyVersionMajMin>odVersionMajMin) { 
				//plugin version can never be newer than OD version
				throw new ApplicationException("Plugin version ("+thisAssemblyVersionMajMin+") must not be newer than OD version ("+odVersionMajMin+"). Please install the correct version."); 
			}
			// The plugin keeps its schema version in the host's preference table under a fixed
			// PrefName, so a single-row lookup is enough.
			string command="SELECT ValueString FROM preference WHERE PrefName='AnesthPlugin_DataBaseVersion'";
			DataTable table=DataCore.GetTable(command);
			// No row means the plugin has never recorded a version. The current version is
			// inserted, and FromVersion is set to 1.0 so that the comparison below still treats
			// this run as a version change.
			if(table.Rows.Count==0) {
				//Insert a preference if it doesn't exist.
				command="INSERT INTO preference (PrefName,ValueString,Comments) VALUES('AnesthPlugin_DataBaseVersion','"+SOut.String(versionNum)+"','Anesthetic record & scheduled medication inventory system for Open Dental <ZalsaRex.com>')";
				FromVersion=new Version(1,0);
				// The INSERT is sent through DataCore.GetTable like every statement in this class,
				// even though it returns no rows.
				table=DataCore.GetTable(command);
			}
			else {
				// The Version(string) constructor throws if the stored text is not a valid version
				// string, so Begin stops before the version check below and before any schema
				// step.
				FromVersion=new Version(table.Rows[0][0].ToString());
			}
			if(FromVersion!=new Version(versionNum)) { 
				// first time upgrading to this plugin version, convert MySQL preferences table.
				try {
					command="DROP TABLE IF EXISTS anesth_plugin";
					table=DataCore.GetTable(command);  //drop bad table. 
				}
				catch {
				}
				// Stores the running version so the next start with the same assembly skips this
				// branch. The version text passes through SOut.String before being placed inside
				// the quoted literal.
				command="UPDATE preference SET ValueString = '"+SOut.String(versionNum)+"' WHERE PrefName = 'AnesthPlugin_DataBaseVersion'";
				table=DataCore.GetTable(command);
			}
			AppDomain domain = AppDomain.CurrentDomain;
			// Called unconditionally, so the whole chain runs on every start, not only after a
			// version change. Every step therefore has to cope with a schema that is already
			// converted.
			To7_1_0();
		}//End Begin method

		/// <summary>
		/// Matches the signature of an AppDomain.AssemblyResolve handler. It compares the simple
		/// name of the requested assembly with those of the assemblies this plugin references. On a
		/// match it loads AutomaticUpdater.dll from the application's startup folder, whichever
		/// referenced name matched.
		/// </summary>
		public static Assembly MyResolveEventHandler(object sender, ResolveEventArgs args) {
			Assembly MyAssemblyObject;
			string MyAssemblyName;
			Assembly MyAssembly = Assembly.GetExecutingAssembly();
			AssemblyName[] MyAssemblyReferences = MyAssembly.GetReferencedAssemblies();
			MyAssemblyName="";
			for (int i = 0; i < MyAssemblyReferences.Length; i++)
			{
				if (MyAssemblyReferences[i].FullName.Substring(0,MyAssemblyReferences[i].FullName.IndexOf(","))==args.Name.Substring(0,args.Name.IndexOf(",")))
				{
					// Every match resolves to the same path, and the loop stops at the first one.
					MyAssemblyName = Application.StartupPath + "\\AutomaticUpdater.dll";
					break;
				}
			}     
			// Assembly.LoadFrom loads by file path, so the result is whatever assembly sits at
			// that path, not one chosen by the requested full name.
			MyAssemblyObject = Assembly.LoadFrom(MyAssemblyName);
			return MyAssemblyObject;
		}//End MyResolveEventHandler method

		/// <summary>
		/// Redefines key and foreign-key columns as bigint(20) and sets a few short text columns to
		/// char(3) NOT NULL. CHANGE with an unchanged name and definition can be repeated on every
		/// start. None of these statements is guarded, so a failure, such as a missing table, ends
		/// the chain here and escapes from Begin.
		/// </summary>
		private static void To7_1_0() {
			string command="";
			// CHANGE replaces the whole column definition, so AUTO_INCREMENT must be restated on
			// each key column or the key would stop generating values.
			command="ALTER TABLE anestheticrecord CHANGE AnestheticRecordNum AnestheticRecordNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command); 
			command="ALTER TABLE anestheticrecord CHANGE PatNum PatNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticdata CHANGE AnestheticDataNum AnestheticDataNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command); 
			command="ALTER TABLE anestheticdata CHANGE AnestheticRecordNum AnestheticRecordNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticdata CHANGE O2LMin O2LMin char(3) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticdata CHANGE N2OLMin N2OLMin char(3) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticdata CHANGE IVGauge IVGauge char(3) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticdata CHANGE IVAtt IVAtt char(3) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthmedsgiven CHANGE AnestheticMedNum AnestheticMedNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthmedsgiven CHANGE AnestheticRecordNum AnestheticRecordNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthmedsgiven CHANGE AnesthMedNum AnesthMedNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthmedsintake CHANGE AnestheticMedNum AnestheticMedNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthmedsinventory CHANGE AnestheticMedNum AnestheticMedNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthmedsinventoryadj CHANGE AdjustNum AdjustNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthmedsinventoryadj CHANGE AnestheticMedNum AnestheticMedNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthscore CHANGE AnesthScoreNum AnesthScoreNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthscore CHANGE AnestheticRecordNum AnestheticRecordNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthvsdata CHANGE AnesthVSDataNum AnesthVSDataNum bigint(20) AUTO_INCREMENT NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthvsdata CHANGE AnestheticRecordNum AnestheticRecordNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthvsdata CHANGE PatNum PatNum bigint(20) NOT NULL";
			DataCore.GetTable(command);
			// Each step calls the next as its last action, so the order of the chain is fixed by
			// these tail calls rather than by Begin.
			To7_6_0();
		}//End To7_1_0 method

		/// <summary>
		/// Creates two preference tables only if they are absent; an existing table with a
		/// different definition is left exactly as it is.
		/// </summary>
		private static void To7_6_0() {
			string command="";
			command=@"CREATE TABLE IF NOT EXISTS anesthuserpref(
					PriKeyNum INT AUTO_INCREMENT NOT NULL,
					ForeignKeyNum INT,
					LoggedInUser BIGINT(32),
					Skin VARCHAR(255),
					PRIMARY KEY(PriKeyNum)
					)";
			DataCore.GetTable(command);
			command=@"CREATE TABLE IF NOT EXISTS anesthpcpref(
					PCNum INT AUTO_INCREMENT NOT NULL,
					ForeignKeyNum INT,
					PCName VARCHAR(255),
					HideSplash BOOL,
					ChangeLog VARCHAR(2084),
					PRIMARY KEY(PCNum)
					)";
			DataCore.GetTable(command);
			To7_7_0();
		}//End To7_6_0 method

		/// <summary>
		/// Creates the inhaled-agent table and then adds many columns with the probe pattern: a
		/// SELECT of the column throws when it does not exist, and the catch adds it. A probe that
		/// fails for any other reason also reaches the ALTER, and an ALTER failure in a catch is
		/// not caught and ends the chain.
		/// </summary>
		private static void To7_7_0() {
			string command="";
			command= @"CREATE TABLE IF NOT EXISTS anesthinhalagentsgiven(
							InhalAgentNum BIGINT(11) AUTO_INCREMENT NOT NULL,
							AnestheticRecordNum BIGINT(11) NOT NULL,
							InhalAgentName CHAR(20),
							QtyGiven CHAR(6),
							O2N2OName CHAR(3),
							QtyO2N2OGiven CHAR(1),
							DoseTimeStamp CHAR(32),
							PRIMARY KEY (InhalAgentNum),
							INDEX (InhalAgentNum)
							)";
			DataCore.GetTable(command);
			try {
				command= @"SELECT IsInhalAgent FROM anesthmedsinventory";
				DataCore.GetTable(command);
			}
			catch {
				// NOT NULL with no default on a BOOL column means existing inventory rows get
				// MySQL's implicit default of 0 when the column is added.
				command= @"ALTER TABLE anesthmedsinventory ADD IsInhalAgent BOOL NOT NULL";
				DataCore.GetTable(command);
			}//end try Alter table anesthmedsinventory add IsInhalAgent
			try {
				command=@"SELECT RteMask FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				// The AFTER clauses chain each new column behind one added just before it:
				// RteTrach goes after RteMask, VentOff after VentOn, and so on. These blocks must
				// stay in this order, because each ALTER needs the column it names to exist
				// already.
				command= @"ALTER TABLE anestheticdata ADD RteMask BOOL AFTER RteNasHood";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add RteMask
			try {
				command= @"SELECT RteTrach FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD RteTrach BOOL AFTER RteMask";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add RteTrach
			try {
				command= @"SELECT ETTSize FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD ETTSize Char(4) AFTER RteETT";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add ETTSize
			try {
				command= @"SELECT VentOn FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD VentOn Char(32) AFTER ETTSize";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add VentOn
			try {
				command= @"SELECT VentOff FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD VentOff Char(32) AFTER VentOn";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add VentOff
			try {
				command= @"SELECT ETTOral FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD ETTOral BOOL AFTER VentOff";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add ETTOral
			try {
				command= @"SELECT ETTNasal FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD ETTNasal BOOL AFTER ETTOral";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add ETTNasal
			try {
				command= @"SELECT IsAdult FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD IsAdult BOOL AFTER ETTNasal";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add IsAdult
			try {
				command= @"SELECT IsPedo FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD IsPedo BOOL AFTER IsAdult";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add IsPedo
			// IsGA is probed and added on two different tables, anestheticrecord here and
			// anestheticdata below, and each has its own probe.
			try {
				command= @"SELECT IsGA FROM anestheticrecord";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticrecord ADD IsGA BOOL";
				DataCore.GetTable(command);
			}//end try Alter table anestheticrecord add IsGA
			try {
				command= @"SELECT IsGA FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD IsGA BOOL AFTER IsPedo";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add IsGA
			try {
				// The anesthmedsgiven column is added as nullable here and tightened to NOT NULL
				// below; that CHANGE needs this column to exist first.
				command= @"SELECT IsInhalAgent FROM anesthmedsgiven";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthmedsgiven ADD IsInhalAgent BOOL";
				DataCore.GetTable(command);
			}
			try {
				command= @"SELECT IsRapidSequence FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD IsRapidSequence BOOL AFTER IsGA";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add IsRapidSequence
			try {
				command= @"SELECT Blade FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD Blade Char (12) AFTER IsRapidSequence";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add Blade
			try {
				command= @"SELECT BladeSize FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD BladeSize Char(3) AFTER Blade";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add BladeSize
			try {
				command= @"SELECT IsCuffedETT FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD IsCuffedETT BOOL AFTER BladeSize";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add IsCuffedETT
			try {
				command= @"SELECT CuffVol FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD CuffVol char(2) AFTER IsCuffedETT";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add CuffVol
			try {
				command= @"SELECT IsEndoscopic FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD IsEndoscopic BOOL AFTER CuffVol ";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add IsEndoscopic
			try {
				command= @"SELECT Cricoid FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD Cricoid BOOL AFTER IsEndoscopic";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add Cricoid
			try {
				command= @"SELECT Stylus FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD Stylus BOOL AFTER Cricoid";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add Stylus
			try {
				command= @"SELECT BSAR FROM anestheticdata";
				DataCore.GetTable(command); 
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD BSAR BOOL AFTER Stylus";
				DataCore.GetTable(command); 
			}//end try Alter table anestheticdata add BSAR
			try {
				command= @"SELECT BSAL FROM anestheticdata";
				DataCore.GetTable(command); 
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD BSAL BOOL AFTER BSAR";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add BSAL
			// These CHANGE statements are unguarded. They rely on the IsInhalAgent and IsGA
			// columns added above, and on IVFVol, PatHgt and PatWgt already being present in
			// anestheticdata.
			command="ALTER TABLE anesthmedsgiven CHANGE IsInhalAgent IsInhalAgent BOOL NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticdata CHANGE IVFVol IVFVol CHAR(4) NOT NULL";
			DataCore.GetTable(command); 
			command="ALTER TABLE anestheticdata CHANGE PatHgt PatHgt CHAR(2) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticdata CHANGE PatWgt PatWgt CHAR(3) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anestheticrecord CHANGE IsGA IsGA BOOL NOT NULL";
			DataCore.GetTable(command);
			To7_9_0();
		}//end To7_7_0 method

		/// <summary>
		/// Creates the procedure-lock table keyed by ProcNum, so it can hold at most one row per
		/// procedure, and adds Mallampati to anestheticdata if it is missing.
		/// </summary>
		private static void To7_9_0() {
			string command="";
			command=@"CREATE TABLE IF NOT EXISTS anesthproclock(
							ProcNum BIGINT(11) NOT NULL,
							LoggedInUser BIGINT(11) NOT NULL,
							PatNum bigint(32) NOT NULL,
							PCName char(32) NOT NULL,
							IsLockedProc tinyint(1) NOT NULL,
							PRIMARY KEY (ProcNum),
							INDEX (ProcNum)
							)";
			DataCore.GetTable(command);
			try {
				command=@"SELECT Mallampati FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				// The position AFTER ASA_EModifier requires that column to exist in
				// anestheticdata, or the ALTER throws out of the catch.
				command= @"ALTER TABLE anestheticdata ADD Mallampati CHAR(4) AFTER ASA_EModifier";
				DataCore.GetTable(command);
			}//end try Alter table anestheticdata add Mallampati CHAR(4)
			To7_9_3();
		}//end To7_9_0 method

		private static void To7_9_3() {
			string command=string.Empty;
			command="ALTER TABLE anestheticrecord REMOVE ChangeLog";
			To7_9_4();
		}//end To7_9_3 method

		/// <summary>
		/// Creates the HL7 message table and makes sure its message column is LONGTEXT even on a
		/// table created earlier with a different type.
		/// </summary>
		private static void To7_9_4() {
			string command="";
			// MessageID is the primary key, so each message is stored once; the secondary index
			// covers lookups by MsgControl and PartnerAPP together.
			command=@"CREATE TABLE IF NOT EXISTS anes_hl7data(
							MessageID VARCHAR(50) NOT NULL,
							VendorName VARCHAR(50) NOT NULL,
							VendorVersion VARCHAR(50) NOT NULL,
							MsgControl VARCHAR(50) NOT NULL,
							PartnerAPP VARCHAR(60) NOT NULL,
							DateLoaded DATETIME,
							LastLoaded DATETIME,
							LoadCount INT(11),
							MsgType VARCHAR(20) NOT NULL,
							MsgEvent VARCHAR(20),
							OutBound INT(11) NOT NULL,							
							InBound INT(11) NOT NULL,
							Processed INT(11) NOT NULL,
							Warnings INT(11),
							Loaded INT(11) NOT NULL,
							SchemaLoaded INT(11) NOT NULL,
							StatusMessage VARCHAR(1024),
							ArchiveID VARCHAR(50),
							HL7Format INT(11),
							SegmentCount INT(11),
							MessageSize INT(11),
							HL7Message LONGTEXT,
							PRIMARY KEY (MessageID),
							INDEX (MsgControl, PartnerAPP)
							)";
			DataCore.GetTable(command);
			try {
				// MODIFY only changes the type of an existing column. On a table just created with
				// LONGTEXT it changes nothing, and any error is ignored.
				command="ALTER TABLE anes_hl7data MODIFY HL7Message LONGTEXT";
				DataCore.GetTable(command);
			}
			catch {
			}
			To7_9_8();
		}//end To7_9_4 method

		/// <summary>
		/// Each statement has its own try, so a failure in one does not stop the others or the call
		/// to the next step.
		/// </summary>
		private static void To7_9_8() {
			try {
				string command="DROP TABLE IF EXISTS anesthpref";
				DataCore.GetTable(command);
			}
			catch {
			
			}
			try {
				// Created with only the key and two time-format flags; later steps add VersionNum,
				// refresh and label columns to this table.
				string command="CREATE TABLE IF NOT EXISTS anesthpreference(\r\n"
								//The PRIMARY KEY.
								+"					PrefNum BIGINT(11) AUTO_INCREMENT NOT NULL,\r\n"
								+"					TimeStandard TINYINT(1) NOT NULL,\r\n"
								+"					TimeMilitary TINYINT(1) NOT NULL,\r\n"
								+"					PRIMARY KEY (PrefNum)\r\n"
								+"					)";
				DataCore.GetTable(command);
			}
			catch {
			}
			//alter anesthrecord AnestheticDate char(32) 2014-01-17
			try {
				string command="ALTER TABLE anestheticrecord CHANGE AnestheticDate AnestheticDate char(32)";
				DataCore.GetTable(command);
			}
			catch {
				//This column has already been updated
			}
			To7_9_9();
		}//end To7_9_8 method

		/// <summary>
		/// Drops an old column if present, then makes sure anesthpreference has a VersionNum column
		/// holding the plugin version.
		/// </summary>
		private static void To7_9_9() {
			string command=string.Empty;
			try {
				command="ALTER TABLE anesthpreference DROP TimeMilitaryNonDelim IF EXISTS";
				DataCore.GetTable(command);
			}
			catch {
				//This column has already been dropped
			}
			try {//See if VersionNum is in the preference table, if so, do an update
				command="SELECT VersionNum FROM anesthpreference";
				// GetScalar reads the first column of the first row; the version is written only
				// when that value renders as an empty string, so a version already stored there is
				// not replaced.
				string fromFile=DataCore.GetScalar(command).ToString();
				if(fromFile==string.Empty) {
					// The UPDATE has no WHERE clause, so every row of anesthpreference gets the
					// same version.
					command= @"UPDATE anesthpreference SET VersionNum = '"+SOut.String(versionNum)+"'";
					DataCore.GetTable(command);
				}
			}
			catch {
				// A missing column lands here. It is added after TimeMilitary, from the table as
				// created in To7_9_8, and then filled for all rows in the same way as the branch
				// above.
				command= @"ALTER TABLE anesthpreference ADD VersionNum CHAR(32) NOT NULL AFTER TimeMilitary ";
				DataCore.GetTable(command);
				command= @"UPDATE anesthpreference SET VersionNum = '"+SOut.String(versionNum)+"'";
				DataCore.GetTable(command);
			}
			To7_9_13();
		}//end To7_9_9 method

		private static void To7_9_13() {
			string command=string.Empty;
			try {
				command="SELECT EKG FROM anesthvsdata";
				DataCore.GetTable(command);
			}
			catch {
				// AFTER Temp requires Temp to exist in anesthvsdata; it is also the column
				// To12_4_25 later redefines.
				command= @"ALTER TABLE anesthvsdata ADD EKG CHAR(32) AFTER Temp";
				DataCore.GetTable(command);
			}
			To11_1_0();
		}//end of To7_9_13 method

		/// <summary>
		/// Adds two throat-pack columns to anestheticdata; with no AFTER clause they are appended
		/// at the end of the table.
		/// </summary>
		private static void To11_1_0() {
			string command=string.Empty;
			try {
				command="SELECT ThroatPackIn FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD ThroatPackIn CHAR(32)";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT ThroatPackOut FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD ThroatPackOut CHAR(32)";
				DataCore.GetTable(command);
			}
			To12_4_25();
		}

		/// <summary>
		/// Both redefinitions are unguarded, so a missing anesthvsdata table or column ends the
		/// chain here.
		/// </summary>
		private static void To12_4_25() {
			string command=string.Empty;
			command="ALTER TABLE anesthvsdata CHANGE Temp Temp CHAR(5) NOT NULL";
			DataCore.GetTable(command);
			command="ALTER TABLE anesthvsdata CHANGE EtCO2 EtCO2 CHAR(5) NOT NULL";
			DataCore.GetTable(command);
			To13_2_1();
		}

		/// <summary>
		/// Extends anesthpreference with settings columns, adds LocationNum to anestheticrecord,
		/// creates anesthlocation with a Default row, and renames the supplier table before adding
		/// its Email column.
		/// </summary>
		private static void To13_2_1() {
			string command=string.Empty;
			try {
				command="SELECT AutoSaveMins FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				// Explicit defaults set what existing rows receive when the column is added:
				// AutoSaveMins becomes 0 and, below, ChartRefInterval becomes 15.
				command= @"ALTER TABLE anesthpreference ADD AutoSaveMins INT(3) DEFAULT '0' NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT FixToothGrphc FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD FixToothGrphc TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT FixPhoneOnRx FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD FixPhoneOnRx TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT SplitNotes FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD SplitNotes TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT ElimDupNotes FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD ElimDupNotes TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT ProcNoteLock FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD ProcNoteLock TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT DynChartRefresh FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD DynChartRefresh TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT ChartRefInterval FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD ChartRefInterval INT(3) NOT NULL DEFAULT '15'";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT DynApptBookRefresh FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD DynApptBookRefresh TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command= @"ALTER TABLE anesthpreference DROP ApptBookRefInterval";
				DataCore.GetTable(command);
			}
			catch {
				//This column has already been dropped
			}
			try {
				command="SELECT AddBackupMenuItem FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD AddBackupMenuItem TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT AddEnhancedMenuItems FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD AddEnhancedMenuItems TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT ToggleAllPrefs FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD ToggleAllPrefs TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			command=string.Empty;
			try {
				command="SELECT LocationNum FROM anestheticrecord";
				DataCore.GetTable(command);
			}
			catch {
				// Default 1 ties every existing anesthetic record to location 1, which is the
				// LocationNum given to the Default row inserted below.
				command= @"ALTER TABLE anestheticrecord ADD LocationNum INT(3) NOT NULL DEFAULT '1'";
				DataCore.GetTable(command);
			}
			try {
				command=@"CREATE TABLE IF NOT EXISTS anesthlocation(
                        LocationNum BIGINT(20) AUTO_INCREMENT NOT NULL,
                        LocationName VARCHAR(255),                        
                        Phone VARCHAR(255),
                        PhoneExt VARCHAR(255),
                        Fax VARCHAR(255),
                        Email VARCHAR(255),
						Addr1 VARCHAR(255),
						Addr2 VARCHAR(255),
						City VARCHAR(255),
						State VARCHAR(255),
                        Zip VARCHAR(255),
                        Contact VARCHAR(255), 
                        WebSite TEXT(0),
                        Notes VARCHAR(255),
						PRIMARY KEY (LocationNum),
						INDEX (LocationNum)
						)";
				DataCore.GetTable(command);
			}
			catch {
			
			}
			long locationNum=0;
			try {
				command="SELECT LocationNum FROM anesthlocation";
				// The Default location row is inserted only if this read or its conversion throws.
				// A table that already yields a convertible value is left alone, and the value
				// read is not used afterwards.
				locationNum=Convert.ToInt64(DataCore.GetScalar(command));
			}
			catch {
				// LocationNum is given explicitly as 1 rather than left to AUTO_INCREMENT, so it
				// matches the default used for anestheticrecord and the copies made in To14_2_1.
				command=@"INSERT INTO anesthlocation(LocationNum,LocationName)VALUES('1','Default')";
				DataCore.GetTable(command);
			}
			try {
				// The rename comes before the Email probe so the probe targets the new singular
				// name. If the rename fails, the probe on anesthmedsupplier may throw and send the
				// ALTER to that name.
				command=@"RENAME TABLE anesthmedsuppliers TO anesthmedsupplier";
				DataCore.GetTable(command);
			}
			catch {
				//Table has already been renamed or it did not exist
			}
			try {
				command="SELECT Email FROM anesthmedsupplier";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthmedsupplier ADD Email VARCHAR(255) NOT NULL AFTER Fax";
				DataCore.GetTable(command);
			}
			To14_2_1();
		}

		/// <summary>
		/// Introduces per-location stock. It adds LocationNum columns, creates
		/// anesthmedsinventorycount and fills it from anesthmedsinventory, moves intake with no
		/// location to location 1, creates anesthprovider, and adds RR to anesthvsdata.
		/// </summary>
		private static void To14_2_1() {
			string command=string.Empty;
			try {
				command="SELECT LocationNum FROM anesthmedsgiven";
				DataCore.GetTable(command);
			}
			catch {
				// Default 1 assigns all existing given-medication rows to the Default location
				// created in To13_2_1.
				command= @"ALTER TABLE anesthmedsgiven ADD LocationNum BigInt(10) NOT NULL DEFAULT '1'";
				DataCore.GetTable(command);
			}
			command=@"CREATE TABLE IF NOT EXISTS anesthmedsinventorycount(
                        ItemNum BIGINT(20) AUTO_INCREMENT NOT NULL,
                        AnestheticMedNum BIGINT(20) NOT NULL REFERENCES anesthmedsinventory(AnestheticMedNum),  
						AnesthMedName VARCHAR(50) NOT NULL,  
						AnesthHowSupplied VARCHAR(20) NOT NULL,                    
                        QtyOnHand BIGINT(20),
						LocationNum	BIGINT(10),
                        DEASchedule VARCHAR(3) NOT NULL,
                        IsInhalAgent TINYINT(1) NOT NULL,
						PRIMARY KEY (ItemNum),
						INDEX (ItemNum)
						)";
			DataCore.GetTable(command);
            //This Inserts all the Anesthetic Meds Inventory in the new Anesthetic Meds inventory count
            //* Just QtyOnHand in anesthmedsinventory Doesn't change anymore we use QtyOnhand in anesthmedsinventorycount
            //* this operation is handle by the plugin.
			command=String.Empty;
			try {
				// The copy runs only when this scalar compares equal to string.Empty; otherwise
				// the copy is skipped and control goes straight to the intake pass below.
				command="SELECT AnesthMedName FROM AnesthMedsInventoryCount";
				if(DataCore.GetScalar(command)==string.Empty) { 
					// This probe makes the whole try jump to its empty catch when
					// anesthmedsinventory has no QtyOnHand column, which skips both the copy and
					// the intake pass.
					command="SELECT QtyOnHand FROM anesthmedsinventory";
					DataCore.GetTable(command);
					command="SELECT * FROM anesthmedsinventory";
					// Columns are read by position, 0 to 5, so the copy depends on the physical
					// column order of anesthmedsinventory: key, name, how supplied, quantity, DEA
					// schedule, inhaled-agent flag.
					DataTable dtbl=DataCore.GetTable(command);
					ListAnesthMeds=new AnesthMedsInventory[dtbl.Rows.Count];
					for(int i=0;i<dtbl.Rows.Count;i++) {
						ListAnesthMeds[i]=new AnesthMedsInventory();
						ListAnesthMeds[i].AnestheticMedNum=SIn.Long(dtbl.Rows[i][0].ToString(),true);
						ListAnesthMeds[i].AnesthMedName=SIn.String(dtbl.Rows[i][1].ToString());
						ListAnesthMeds[i].AnesthHowSupplied=SIn.String(dtbl.Rows[i][2].ToString());
						ListAnesthMeds[i].QtyOnHand=SIn.String(dtbl.Rows[i][3].ToString());
						ListAnesthMeds[i].DEASchedule=SIn.String(dtbl.Rows[i][4].ToString());
						ListAnesthMeds[i].IsInhalAgent=SIn.Bool(dtbl.Rows[i][5].ToString());
						command=@"INSERT INTO anesthmedsinventorycount(AnestheticMedNum,AnesthMedName,AnesthHowSupplied,DEASchedule,QtyOnHand,LocationNum,IsInhalAgent)"
						+@"values('"+ListAnesthMeds[i].AnestheticMedNum.ToString()+"','"+SOut.String(ListAnesthMeds[i].AnesthMedName)+"','"+SOut.String(ListAnesthMeds[i].AnesthHowSupplied)+"','"+ SOut.String(ListAnesthMeds[i].DEASchedule) +"','"+SOut.String(ListAnesthMeds[i].QtyOnHand)+"', '1', '"+SOut.Bool(ListAnesthMeds[i].IsInhalAgent)+"')";
						DataCore.GetTable(command);
					}
				}//end of empty
				// Runs inside the same try as the copy, so an exception anywhere in the copy skips
				// it.
				command="SELECT * FROM anesthmedsintake";
				DataTable dtblIntake=DataCore.GetTable(command);
				ListAnesthMedsIntake=new AnesthMedsIntake[dtblIntake.Rows.Count];
				for(int i=0;i<dtblIntake.Rows.Count;i++) {
					ListAnesthMedsIntake[i]=new AnesthMedsIntake();
					// Index 6 is read as LocationNum. If the intake table has fewer than seven
					// columns, the index throws and the empty catch ends the block.
					ListAnesthMedsIntake[i].LocationNum=SIn.Long(dtblIntake.Rows[i][6].ToString(),true);
					if(ListAnesthMedsIntake[i].LocationNum == 0) {
						// This sets every intake row that has no location. One zero row is enough
						// to move all such intake to location 1, and any repeat runs are
						// redundant but harmless.
						command="UPDATE anesthmedsintake SET LocationNum = 1 WHERE LocationNum = 0";
						DataCore.GetTable(command);
					}
				}//end i
			}//end of try
			catch {
			
			}//end of catch
            //check if LocationNum Column exist in anesthmedsintake if not alter table add LocationNum
			try {
				// LocationNum is added only after the intake pass above has run. So on the run
				// that adds it, intake rows get 0 from NOT NULL with no default, and the fix-up to
				// location 1 happens on the next start.
				command="SELECT LocationNum FROM anesthmedsintake";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthmedsintake ADD LocationNum BIGINT(10) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT LocationNum FROM anesthmedsinventoryadj";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthmedsinventoryadj ADD LocationNum BIGINT(10) NOT NULL";
				DataCore.GetTable(command);
			}
			//Add Table for Anesthesia Provider if anesthesia provider is checked for locations in Medication set up
			command=@"CREATE TABLE IF NOT EXISTS anesthprovider(
                        ItemNum BIGINT(20) AUTO_INCREMENT NOT NULL,
                        ProviderNum BIGINT(20) NOT NULL REFERENCES provider(ProvNum),
                        LocationNum BIGINT(20) NOT NULL,
                        PRIMARY KEY (ItemNum)
						)";
			DataCore.GetTable(command);
			try {
				command="SELECT RR FROM anesthvsdata";
				DataCore.GetTable(command);
			}
			catch {
				// AFTER EtCO2 depends on that column, which To12_4_25 redefined earlier in the
				// chain.
				command= @"ALTER TABLE anesthvsdata ADD RR CHAR(3) AFTER EtCO2";
				DataCore.GetTable(command);
			}
			To15_1_8();
		}//end To14_2_1 method

		/// <summary>
		/// Creates the note-snippet and grouped-prescription tables only if they are absent;
		/// neither statement is guarded, so a failure ends the chain.
		/// </summary>
		private static void To15_1_8() {
			string command="CREATE TABLE IF NOT EXISTS anesthnotesnippet (\r\n"
                         +"                     SnippetNum BIGINT(20) AUTO_INCREMENT NOT NULL,\r\n"
                         +"                     Snippet TEXT,\r\n"
                         +"                     PRIMARY KEY(SnippetNum),\r\n"
                         +"                     INDEX(SnippetNum)\r\n"
                         +"                     )";
			DataCore.GetTable(command);
			command="CREATE TABLE IF NOT EXISTS anesthgrouprx (\r\n"
                         +"                     GroupRxNum BIGINT(20) AUTO_INCREMENT NOT NULL,\r\n"
                         +"                     GroupRxName TEXT,\r\n"
                         +"                     Rx1 TEXT,\r\n"
                         +"                     Rx2 TEXT,\r\n"
                         +"                     Rx3 TEXT,\r\n"
                         +"                     Rx4 TEXT,\r\n"
                         +"                     PRIMARY KEY(GroupRxNum),\r\n"
                         +"                     INDEX(GroupRxNum)\r\n"
                         +"                     )";
			DataCore.GetTable(command);
			To16_3_21();
		}

		private static void To16_3_21() {
			// LIKE copies the column definitions and indexes of anes_hl7data but no rows, so
			// aaa_hl7data starts empty; the MODIFY below then brings HL7Message to LONGTEXT as in
			// To7_9_4.
			string command=@"CREATE TABLE IF NOT EXISTS aaa_hl7data LIKE anes_hl7data";
			DataCore.GetTable(command);
			try {
				command="ALTER TABLE aaa_hl7data MODIFY HL7Message LONGTEXT";
				DataCore.GetTable(command);
			}
			catch {
			}
			try {
				command=@"SELECT Hidden FROM anesthlocation";
				DataCore.GetTable(command);
			}
			catch {
				// Unlike the Hidden columns added to the two medicine tables below, this one is
				// nullable.
				command=@"ALTER TABLE anesthlocation ADD Hidden TINYINT(1) AFTER Notes";
				DataCore.GetTable(command);
			}
			try {
				command=@"SELECT Hidden FROM anesthmedsinventory";
				DataCore.GetTable(command);
			}
			catch {
				command=@"ALTER TABLE anesthmedsinventory ADD Hidden TINYINT(1) NOT NULL AFTER IsInhalAgent";
				DataCore.GetTable(command);
			}
			try {
				command=@"SELECT Hidden FROM anesthmedsinventorycount";
				DataCore.GetTable(command);
			}
			catch {
				command=@"ALTER TABLE anesthmedsinventorycount ADD Hidden TINYINT(1) NOT NULL AFTER IsInhalAgent";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT LotNum FROM anesthmedsintake";
				DataCore.GetTable(command);
			}
			catch {
				// Placed after LocationNum, so this depends on To14_2_1 having added that column
				// to anesthmedsintake.
				command= @"ALTER TABLE anesthmedsintake ADD LotNum VARCHAR(30) AFTER LocationNum";
				DataCore.GetTable(command);
			}
			try {
				// Removes the old plural-named supplier table if it is still there, such as when
				// the rename in To13_2_1 could not run because the singular table already existed.
				command="DROP TABLE IF EXISTS anesthmedsuppliers";
				DataCore.GetTable(command);
			}
			catch {
				//No Action Required.
			}
			To16_4_20();
		}

		private static void To16_4_20() {
			string command=string.Empty;
			try {
				command="SELECT ExpDate FROM anesthmedsintake";
				DataCore.GetTable(command);
			}
			catch {
				// AFTER LotNum relies on the column added in To16_3_21.
				command= @"ALTER TABLE anesthmedsintake ADD ExpDate char(32) AFTER LotNum";
				DataCore.GetTable(command);
			}
			To16_4_22();
		}

		/// <summary>
		/// Makes no schema change; it only continues the chain.
		/// </summary>
		private static void To16_4_22() {
			To17_4_17();
		}

		private static void To17_4_17() {
			string command=string.Empty;
			try {
				command="SELECT Asst2 FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				// AFTER Asst requires an Asst column in anestheticdata, or the ALTER throws out of
				// the catch and ends the chain.
				command= @"ALTER TABLE anestheticdata ADD Asst2 CHAR(32) AFTER Asst";
				DataCore.GetTable(command);
			}//end of try Alter table anesthdata Asst2 (need to add separate labels)
			To17_4_35();
		}

		private static void To17_4_35() {
			// Creates the vital-signs monitor table with IPAddress, Location and VendorVersion;
			// To_20_3_28 later reworks these columns and adds more.
			string command="CREATE TABLE IF NOT EXISTS anesthvsmdata (\r\n"
                         +"                     VSMNum BIGINT(20) AUTO_INCREMENT NOT NULL,\r\n"
                         +"                     VSMName CHAR(50) NOT NULL,\r\n"
                         +"                     IPAddress CHAR(15) NOT NULL,\r\n"
						 +"                     Location CHAR (20) NOT NULL,\r\n"
						 +"                     VendorVersion CHAR(4) NOT NULL,\r\n"
                         +"                     PRIMARY KEY(VSMNum),\r\n"
                         +"                     INDEX(VSMNum)\r\n"
                         +"                     )";
			DataCore.GetTable(command);
			To_19_3_13();
		}//ENd 17.4.35 method

		/// <summary>
		/// The CREATE has no IF NOT EXISTS, so on every run after the first it fails and the error
		/// is ignored.
		/// </summary>
		private static void To_19_3_13() {
			string command=@"CREATE TABLE anesthmedinventories LIKE anesthlocation";
			try {
				DataCore.GetTable(command);
			}
			catch {
			}
			// Copies every anesthlocation row. On a rerun the same LocationNum keys are already
			// present, so the statement fails and the error is ignored instead of adding
			// duplicates.
			command=@"INSERT INTO anesthmedinventories SELECT * FROM anesthlocation ";
			try {
				DataCore.GetTable(command);
			}
			catch {
			}
			To_19_4_18();
		}

		/// <summary>
		/// Adds label columns to anesthpreference and the Complications flag to anestheticdata,
		/// each only if its probe throws.
		/// </summary>
		private static void To_19_4_18() {
			string command=string.Empty;
			try {
				command="SELECT labelAnesthetist FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelAnesthetist CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT labelSurgeon FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelSurgeon CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT labelSurgeon FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelSurgeon CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT labelAsst FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelAsst CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT labelAsst2 FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelAsst2 CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT labelCirc FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelCirc CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT labelEscort FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelEscort CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT labelEscortCell FROM anesthpreference";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreference ADD labelEscortCell CHAR(32) NOT NULL";
				DataCore.GetTable(command);
			}
			// The probe here goes through NonQ rather than GetTable; like the others, only an
			// exception leads to the ALTER.
			try {
				command="SELECT Complications FROM anestheticdata";
				DataCore.NonQ(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD Complications TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			To_20_1_0();
		}
		
		/// <summary>
		/// Creates the pre-operative data table, then adds emergency-medicine, code-timing and
		/// show-hidden-medicine columns. The method is public, so it can be called directly, and
		/// calling it runs every later step of the chain as well.
		/// </summary>
		public static void To_20_1_0() {
			// AnestheticRecordNum is the primary key, so the table holds at most one pre-operative
			// row per anesthetic record.
			string command="CREATE TABLE IF NOT EXISTS anesthpreopdata("
							//The PRIMARY KEY.
							+"				AnestheticRecordNum BIGINT(20) NOT NULL,\r\n"
							+"				AnestheticDate CHAR(30) NOT NULL,\r\n"
							+"				PatNum BIGINT(11) NOT NULL,\r\n"
							+"				Surgeon CHAR(30) NOT NULL,\r\n"
							+"				ProcTimeOut TINYINT(1) NOT NULL,\r\n"
							+"				SedationLevel CHAR(20) NOT NULL,\r\n"
							+"				SedationDelegated TINYINT(1) NOT NULL,\r\n"
							+"				DelegatedProvider CHAR(30) NOT NULL,\r\n"
							+"				DelegatedNotes VARCHAR(255) NOT NULL,\r\n"
							+"				PatHgt CHAR(3) NOT NULL,\r\n"
							+"				PatHgtUnits CHAR(3) NOT NULL,\r\n"
							+"				PatWgt CHAR(3) NOT NULL,\r\n"
							+"				PatWgtUnits CHAR(3) NOT NULL,\r\n"
							+"				BP CHAR(7) NOT NULL,\r\n"
							+"				HR CHAR(3) NOT NULL,\r\n"
							+"				RR CHAR(2) NOT NULL,\r\n"
							+"				ReviewedPMH TINYINT(1) NOT NULL,\r\n"
							+"				ReviewedPMHNotes VARCHAR(255) NOT NULL,\r\n"
							+"				ReviewedAllergies TINYINT(1) NOT NULL,\r\n"
							+"				ReviewedAllergiesNotes VARCHAR(255) NOT NULL,\r\n"
							+"				ReviewedPSH TINYINT(1) NOT NULL,\r\n"
							+"				ReviewedPSHNotes VARCHAR(255) NOT NULL,\r\n"
							+"				ReviewedFamPSH TINYINT(1) NOT NULL,\r\n"
							+"				ReviewedFamPSHNotes VARCHAR(255) NOT NULL,\r\n"
							+"				ReviewedMeds TINYINT(1) NOT NULL,\r\n"
							+"				ReviewedMedsNotes VARCHAR(255) NOT NULL,\r\n"
							+"				ReviewedMedCons TINYINT(1) NOT NULL,\r\n"
							+"				ReviewedMedConsNotes VARCHAR(255) NOT NULL,\r\n"
							+"				ASAStatusChecked TINYINT(1) NOT NULL,\r\n"
							+"				ASA CHAR(2) NOT NULL,\r\n"
							+"				ASAEModifier CHAR(1) NOT NULL,\r\n"
							+"				NPOStatusChecked TINYINT(1) NOT NULL,\r\n"
							+"				NPOTime CHAR(30) NOT NULL,\r\n"
							+"				AirwayStatusMallampati TINYINT(1) NOT NULL,\r\n"
							+"				AirwayStatusBrodsky TINYINT(1) NOT NULL,\r\n"
							+"				MallampatiScore CHAR(2) NOT NULL,"
							+"				BrodskyScore CHAR(2) NOT NULL,\r\n"
							+"				TimeoutStartTime CHAR(12) NOT NULL,\r\n"
							+"				TimeoutEndTime CHAR(12) NOT NULL,\r\n"
							+"				Signature TEXT NOT NULL,\r\n"
							+"				SigIsTopaz TINYINT(1) NOT NULL,\r\n"
							+"				PRIMARY KEY (AnestheticRecordNum),\r\n"
							+"				INDEX (AnestheticRecordNum)\r\n"
							+"				)";
			DataCore.GetTable(command);
			try {
				command="SELECT IsEmergencyMed FROM anesthmedsinventory";
				DataCore.GetTable(command);;
			}
			catch {
				// Column names are case-insensitive in MySQL, so AFTER DEASCHEDULE finds the
				// DEASchedule column; the flag is added to both the inventory and count tables so
				// the two stay aligned.
				command= @"ALTER TABLE anesthmedsinventory ADD IsEmergencyMed TINYINT(1) NOT NULL AFTER DEASCHEDULE";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT IsEmergencyMed FROM anesthmedsinventorycount";
				DataCore.GetTable(command);;
			}
			catch {
				command= @"ALTER TABLE anesthmedsinventorycount ADD IsEmergencyMed TINYINT(1) NOT NULL AFTER DEASCHEDULE";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT HasCoded FROM anestheticdata";
				DataCore.GetTable(command);;
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD HasCoded TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT CodeStartTime FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD CodeStartTime CHAR(20) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT CodeEndTime FROM anestheticdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anestheticdata ADD CodeEndTime CHAR(20) NOT NULL";
				DataCore.GetTable(command);
			}
			try{
				command="SELECT ShowHiddenMeds FROM anesthlocation";
				DataCore.GetTable(command);
			}
			catch {
				command =@"ALTER TABLE anesthlocation ADD ShowHiddenMeds TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			To_20_1_12();
		}

		public static void To_20_1_12() {
			string command=string.Empty;
			try {
				command="SELECT Temp FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				// Temp goes after RR, and TempUnits then goes after Temp, so these two blocks must
				// run in this order.
				command= @"ALTER TABLE anesthpreopdata ADD Temp CHAR(5) NOT NULL AFTER RR ";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT TempUnits FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreopdata ADD TempUnits CHAR(1) NOT NULL AFTER Temp";
				DataCore.GetTable(command);
			}
			To_20_3_28();
		}

		/// <summary>
		/// Renames the VSM_-prefixed monitor columns to their plain names, widens and adds columns,
		/// and drops two HL7 tables. Steps that can fail on a rerun, such as a CHANGE whose source
		/// column is already renamed or an ADD of an existing column, swallow their errors.
		/// </summary>
		public static void To_20_3_28() {
			string command=string.Empty;
			try {
				// CHANGE from VSM_IPAddress only succeeds where the old column name still exists;
				// a table created by To17_4_35 already has IPAddress, so the error is ignored.
				command="ALTER TABLE anesthvsmdata CHANGE VSM_IPAddress IPAddress CHAR(15) NOT NULL";
				DataCore.GetTable(command);
			}
			catch { }
			try {
				command="ALTER TABLE anesthvsmdata CHANGE VSM_Location Location CHAR(20) NOT NULL ";
				DataCore.GetTable(command);
			}
			catch { }
			try {
				command="ALTER TABLE anesthvsmdata CHANGE VendorVersion VendorVersion CHAR(7) NOT NULL ";
				DataCore.GetTable(command);
			}
			catch { }
			try {
				command="SELECT Subnet FROM anesthvsmdata";
				string fromFile=DataCore.GetTable(command).ToString();
			}
			catch {
				// Subnet goes after VSMName and Port goes after IPAddress, so Port relies on
				// IPAddress being present, either from creation or from the rename above.
				command= @"ALTER TABLE anesthvsmdata ADD Subnet CHAR(11) NOT NULL AFTER VSMName ";
				DataCore.GetTable(command); 
			}
			try {
				command="SELECT Port FROM anesthvsmdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthvsmdata ADD Port CHAR(5) NOT NULL AFTER IPAddress ";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT InUse FROM anesthvsmdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthvsmdata ADD InUse TINYINT(1) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT InUseBy FROM anesthvsmdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthvsmdata ADD InUseBy CHAR(30) NOT NULL";
				DataCore.GetTable(command);
			}
			try {
				command="ALTER TABLE anestheticdata CHANGE VSMName VSMName CHAR(40) NOT NULL";
				DataCore.GetTable(command);
			}
			catch { }
			try {
				command="ALTER TABLE anestheticdata CHANGE VSMSerNum VSMSerNum CHAR(40) NOT NULL";
				DataCore.GetTable(command);
			}
			catch { }
			try {
				// There is no probe here; once the column exists, this ADD fails on every later
				// run and the empty catch absorbs it.
				command="ALTER TABLE anesthvsmdata ADD AnestheticRecordNum BigInt(20) AFTER VSMNum";
				DataCore.GetTable(command);
			}
			catch { }
			try {
				command="ALTER TABLE anesthvsmdata DROP VendorVersion";
				DataCore.GetTable(command);
			}
			catch { }
			// DROP TABLE IF EXISTS succeeds whether or not the table is present, so these two
			// drops run without a try.
			command="DROP TABLE IF EXISTS a25_hl7data";
			DataCore.GetTable(command);
			command="DROP TABLE IF EXISTS a26_hl7data";
			DataCore.GetTable(command);
			To20_4_28();
		}

		/// <summary>
		/// Adds five checklist columns to anesthpreopdata in a chain of AFTER clauses. Each column
		/// is placed behind the one added before it, starting after DelegatedNotes, so the blocks
		/// must keep this order.
		/// </summary>
		public static void To20_4_28() {
			string command=string.Empty;
			try {
				command="SELECT EquipmentReady FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreopdata ADD EquipmentReady TINYINT(1) NOT NULL AFTER DelegatedNotes";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT PreopInstructionsGiven FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreopdata ADD PreopInstructionsGiven TINYINT(1) NOT NULL AFTER EquipmentReady";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT CorrectPatient FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreopdata ADD CorrectPatient TINYINT(1) NOT NULL AFTER PreopInstructionsGiven";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT CorrectProcedure FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreopdata ADD CorrectProcedure TINYINT(1) NOT NULL AFTER CorrectPatient";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT ProcedureNotes FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreopdata ADD ProcedureNotes VARCHAR(255) NOT NULL AFTER CorrectProcedure";
				DataCore.GetTable(command);
			}
			To20_4_30();
		}
		
		public static void To20_4_30() {
			// Creates a single-column reminder table with no primary key, only if it is absent.
			string command="CREATE TABLE IF NOT EXISTS anesthlicensingreminder (\r\n"
			 +"								ReminderDate CHAR(22) NOT NULL\r\n"
			 +"                             )";
			DataCore.GetTable(command);
			To21_2_19();
		}

		public static void To21_2_19() {
			string command=string.Empty;
			try {
				command="SELECT IsSmoker FROM anesthpreopdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthpreopdata ADD IsSmoker TINYINT(1) NOT NULL";
				DataCore.GetTable(command);

			}
			try {
				// MODIFY to DOUBLE converts the stored quantities in place, allowing fractional
				// amounts; an error is ignored and the next step still runs.
				command="ALTER TABLE anesthmedsinventorycount MODIFY QtyOnHand DOUBLE NOT NULL";
				DataCore.GetTable(command);
			}
			catch {
			
			}
			To21_3_21();
		}
		
		private static void To21_3_21() {
			string command=string.Empty;
			// Created with DEFAULT CHARSET=utf8 and sent through NonQ, without a guard, so a
			// failure ends the chain before To21_3_22.
			command="CREATE TABLE IF NOT EXISTS anesthwaveformdata (\r\n"
					+"						WaveformDataNum BIGINT(7) NOT NULL auto_increment, "
					+"						AnestheticRecordNum BIGINT(7) NOT NULL, "
					+"						PatNum BIGINT(7) NOT NULL, "
					+"						EKGWaveform LONGTEXT NOT NULL, "
					+"						SpO2Waveform LONGTEXT NOT NULL, "
					+"						EtCO2Waveform LONGTEXT NOT NULL, "
					+"						VSTimeStamp CHAR(32) NOT NULL,\r\n"
					+"						MessageID LONGTEXT NOT NULL,\r\n"
					+"						PRIMARY KEY (WaveformDataNum)) "
					+"						DEFAULT CHARSET=utf8";
			DataCore.NonQ(command);
			To21_3_22();
		}

		/// <summary>
		/// Last step of the chain; it calls nothing further. It widens IVGauge and adds
		/// per-waveform sample-rate and correction-factor columns to anesthwaveformdata.
		/// </summary>
		private static void To21_3_22() {
			string command=string.Empty;
			try {
				command="ALTER TABLE anestheticdata MODIFY IVGauge CHAR(20) NOT NULL";
				DataCore.GetTable(command);
			}
			catch {
			
			}
			try {
				command="SELECT EKG_SampleRate FROM anesthwaveformdata";
				DataCore.GetTable(command);
			}
			catch {
				// Each sample-rate column sits after its own waveform, and each correction factor
				// after that sample rate. The blocks must keep this order because every AFTER
				// clause needs the column added just before it.
				command= @"ALTER TABLE anesthwaveformdata ADD EKG_SampleRate INT(4) NOT NULL AFTER EKGWaveform ";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT EKG_Res_Correction_Factor FROM anesthwaveformdata";
				DataCore.GetTable(command);
			}
			catch {
				// DOUBLE(8,6) allows 8 digits in total, 6 of them after the decimal point, so
				// values range up to 99.999999.
				command= @"ALTER TABLE anesthwaveformdata ADD EKG_Res_Correction_Factor DOUBLE(8,6) NOT NULL AFTER EKG_SampleRate";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT SpO2_SampleRate FROM anesthwaveformdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthwaveformdata ADD SpO2_SampleRate INT(4) NOT NULL AFTER SpO2Waveform ";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT SpO2_Res_Correction_Factor FROM anesthwaveformdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthwaveformdata ADD SpO2_Res_Correction_Factor DOUBLE(8,6) NOT NULL AFTER SpO2_SampleRate";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT EtCO2_SampleRate FROM anesthwaveformdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthwaveformdata ADD EtCO2_SampleRate INT(4) NOT NULL AFTER EtCO2Waveform ";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT EtCO2_Res_Correction_Factor FROM anesthwaveformdata";
				DataCore.GetTable(command);
			}
			catch {
				command= @"ALTER TABLE anesthwaveformdata ADD EtCO2_Res_Correction_Factor DOUBLE(8,6) NOT NULL AFTER EtCO2_SampleRate";
				DataCore.GetTable(command);
			}
			try {
				command="SELECT VSMName FROM anesthwaveformdata";
				DataCore.GetTable(command);
			}
			catch {
				// VSMName is placed after EtCO2_Res_Correction_Factor, so it relies on the EtCO2
				// correction-factor block above having run first.
				command= @"ALTER TABLE anesthwaveformdata ADD VSMName CHAR(32) NOT NULL AFTER EtCO2_Res_Correction_Factor";
				DataCore.GetTable(command);
			}//end of try Alter table waveformdata add VSMName
		}
	}
}
