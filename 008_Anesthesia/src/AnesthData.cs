using System;
using System.Data;
using System.Windows.Forms;
using DataConnectionBase;
using OpenDental;
using OpenDentBusiness;

namespace Anesthesia {
	///<summary>One anestheticrecord row: a patient's anesthetic on a date.</summary>
	public class AnestheticRecord {
		public long AnestheticRecordNum, PatNum;
		public string AnestheticDate = "";
	}

	///<summary>The anestheticdata row of a record. Fields lists the columns the record form edits.</summary>
	public class AnestheticData {
		public static readonly string[] Fields = { "PatWgt", "PatHgt", "IVGauge", "IVAtt", "IVFVol", "O2LMin", "N2OLMin", "Asst", "VSMName" };
		public long AnestheticDataNum, AnestheticRecordNum;
	}

	///<summary>The switches of the anesthpreference row (PrefNum 1); Switches names their columns.</summary>
	public class AnesthPreference {
		public static readonly string[] Switches = { "FixToothGrphc", "FixPhoneOnRx", "SplitNotes", "ElimDupNotes", "ProcNoteLock",
			"DynChartRefresh", "DynApptBookRefresh", "AddBackupMenuItem", "AddEnhancedMenuItems" };
		public bool FixToothGrphc, FixPhoneOnRx, SplitNotes, ElimDupNotes, ProcNoteLock, DynChartRefresh, DynApptBookRefresh, AddBackupMenuItem, AddEnhancedMenuItems;
		public int ChartRefInterval = 15;
	}

	public class AnestheticRecords {
		///<summary>The number of anesthetic records saved for the patient.</summary>
		public static int GetNumberOfIVRecords(long patNum) {
			return Convert.ToInt32(DataCore.GetScalar("SELECT COUNT(*) FROM anestheticrecord WHERE PatNum=@p0", patNum));
		}

		public static DataTable GetForPat(long patNum) {
			return DataCore.GetTable("SELECT AnestheticRecordNum,AnestheticDate FROM anestheticrecord WHERE PatNum=@p0 ORDER BY AnestheticRecordNum", patNum);
		}

		///<summary>Adds a record dated now, with its data row; returns its number.</summary>
		public static long Insert(long patNum) {
			long recNum = DataCore.NonQ("INSERT INTO anestheticrecord (PatNum,AnestheticDate) VALUES (@p0,@p1)", patNum, DateTime.Now.ToString("yyyy-MM-dd HH:mm"));
			DataCore.NonQ("INSERT INTO anestheticdata (AnestheticRecordNum) VALUES (@p0)", recNum);
			return recNum;
		}

		public static void Delete(long recNum) {
			DataCore.NonQ("DELETE FROM anestheticdata WHERE AnestheticRecordNum=@p0", recNum);
			DataCore.NonQ("DELETE FROM anestheticrecord WHERE AnestheticRecordNum=@p0", recNum);
		}

		///<summary>Keeps an update's change log on this computer's anesthpcpref row.</summary>
		public static void SetChangeLogInfo(string changeLog) {
			AnesthPCPrefs.CreateObject(Environment.MachineName);
			DataCore.NonQ("UPDATE anesthpcpref SET ChangeLog=@p0 WHERE PCName=@p1", changeLog, Environment.MachineName);
		}

		///<summary>The plug-in version the database was converted to.</summary>
		public static string GetAssemblyNum() {
			return DataCore.GetScalar("SELECT ValueString FROM preference WHERE PrefName='AnesthPlugin_DataBaseVersion'");
		}
	}

	public class AnesthPrefs {
		private static bool Pref(string column) {
			DataTable table = AnestheticQueries.GetPrefs();
			return table.Rows.Count > 0 && SIn.Bool(table.Rows[0][column].ToString());
		}

		public static bool FixToothGrphc() => Pref("FixToothGrphc");
		public static bool FixPhoneOnRx() => Pref("FixPhoneOnRx");
		public static bool SplitNotes() => Pref("SplitNotes");
		public static bool ProcNoteLock() => Pref("ProcNoteLock");
		public static bool DynChartRefresh() => Pref("DynChartRefresh");
		public static bool DynApptBookRefresh() => Pref("DynApptBookRefresh");
		public static bool AddEnhancedMenuItems() => Pref("AddEnhancedMenuItems");
		public static bool GetAddBackupMenuItem() => Pref("AddBackupMenuItem");

		///<summary>Seconds between chart refreshes; 0 (off) while there is no preference row.</summary>
		public static int GetDynChartRefreshInterval() {
			DataTable table = AnestheticQueries.GetPrefs();
			return table.Rows.Count == 0 ? 0 : Convert.ToInt32(table.Rows[0]["ChartRefInterval"]);
		}

		public static string GetVersionNum() {
			return DataCore.GetScalar("SELECT VersionNum FROM anesthpreference WHERE PrefNum=1");
		}

		public static void UpdateVersionNum(string versionNum) {
			DataCore.NonQ("UPDATE anesthpreference SET VersionNum=@p0 WHERE PrefNum=1", versionNum);
		}

		///<summary>Writes the preference row (PrefNum 1), adding it when missing.</summary>
		public static void Save(AnesthPreference pref) {
			string cols = string.Join(",", AnesthPreference.Switches) + ",ChartRefInterval";
			object[] values = new object[AnesthPreference.Switches.Length + 1];
			string pars = "", updates = "";
			for (int i = 0; i < values.Length; i++) {
				string col = i < AnesthPreference.Switches.Length ? AnesthPreference.Switches[i] : "ChartRefInterval";
				values[i] = typeof(AnesthPreference).GetField(col).GetValue(pref);
				pars += ",@p" + i;
				updates += (i > 0 ? "," : "") + col + "=VALUES(" + col + ")";
			}
			DataCore.NonQ("INSERT INTO anesthpreference (PrefNum," + cols + ") VALUES (1" + pars + ") ON DUPLICATE KEY UPDATE " + updates, values);
		}

		///<summary>Records the user who logged on at this computer (row ProcNum 0 of anesthproclock, never locked).</summary>
		public static void SaveFirstUser(long procNum, long curUser, long firstUser) {
			DataCore.NonQ("INSERT INTO anesthproclock (ProcNum,LoggedInUser,PatNum,PCName,IsLockedProc) VALUES (@p0,@p1,0,@p2,0) "
				+ "ON DUPLICATE KEY UPDATE LoggedInUser=@p1,PCName=@p2", procNum, firstUser, Environment.MachineName);
		}

		///<summary>The user holding the procedure's lock. Throws (FormatException) when it is not locked.</summary>
		public static long GetFirstUser(long procNum) {
			return Convert.ToInt64(DataCore.GetScalar("SELECT LoggedInUser FROM anesthproclock WHERE ProcNum=@p0 AND IsLockedProc=1", procNum));
		}

		public static string GetPCName(long procNum) {
			return DataCore.GetScalar("SELECT PCName FROM anesthproclock WHERE ProcNum=@p0", procNum);
		}
	}

	public class AnesthPCPrefs {
		///<summary>Adds this computer's anesthpcpref row when missing; returns its HideSplash switch.</summary>
		public static bool CreateObject(string pcName) {
			DataTable table = DataCore.GetTable("SELECT HideSplash FROM anesthpcpref WHERE PCName=@p0", pcName ?? "");
			if (table.Rows.Count == 0) {
				DataCore.NonQ("INSERT INTO anesthpcpref (PCName,HideSplash) VALUES (@p0,0)", pcName ?? "");
				return false;
			}
			return SIn.Bool(table.Rows[0][0].ToString());
		}
	}

	public class AnesthLicensingReminders {
		///<summary>Until when the user asked not to be reminded. Throws when no reminder was asked for.</summary>
		public static DateTime GetReminderDate() {
			return DateTime.Parse(DataCore.GetScalar("SELECT ReminderDate FROM anesthlicensingreminder"));
		}

		public static void SetReminderDate(DateTime date) {
			DataCore.NonQ("DELETE FROM anesthlicensingreminder");
			DataCore.NonQ("INSERT INTO anesthlicensingreminder (ReminderDate) VALUES (@p0)", date.ToString("yyyy-MM-dd HH:mm:ss"));
		}
	}

	///<summary>One anesthmedsinventory row.</summary>
	public class AnesthMedsInventory {
		public long AnestheticMedNum;
		public string AnesthMedName, AnesthHowSupplied, QtyOnHand, DEASchedule;
		public bool IsInhalAgent;
	}

	///<summary>One anesthmedsintake row.</summary>
	public class AnesthMedsIntake {
		public long LocationNum;
	}

	///<summary>The appointment module's side of the plug-in.</summary>
	public class ContrApptA {
		///<summary>Redraws the appointment book ("ContrAppt") with its current data.</summary>
		public static void RefreshModuleData(FormOpenDental sender) {
			foreach (Control control in sender.Controls.Find("ContrAppt", true)) {
				control.Refresh();
			}
		}
	}
}
