// STAND-IN for the dental practice program's business and data layers (OpenDentBusiness,
// DataConnectionBase, CodeBase) that host the Anesthesia plug-in. Only the types and members the
// plug-in calls. Data calls run their SQL on MariaDB through MySql.Data; the connection comes from
// DataCore.ConnectionString or else the UPTEST_DB_* environment variables (never a fixed address).
// Tables: host-schema.sql beside this file.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using MySql.Data.MySqlClient;

namespace DataConnectionBase {
	///<summary>Reads values that came out of the database.</summary>
	public static class SIn {
		public static long Long(string s, bool hasExceptions = false) => string.IsNullOrEmpty(s) ? 0 : Convert.ToInt64(s);
		public static string String(string s) => s ?? "";
		public static bool Bool(string s) => s == "1" || string.Equals(s, "true", StringComparison.OrdinalIgnoreCase);
	}

	///<summary>Writes values into SQL text (quotes and backslashes escaped).</summary>
	public static class SOut {
		public static string String(string s) => MySqlHelper.EscapeString(s ?? "");
		public static string Long(long l) => l.ToString();
		public static string Bool(bool b) => b ? "1" : "0";
	}
}

namespace CodeBase {
	public static class Logging {
		///<summary>Appends the exception to DentalHost.log beside the program.</summary>
		public static void LogException(Exception e) {
			File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DentalHost.log"), DateTime.Now + " " + e + Environment.NewLine);
		}
	}
}

namespace OpenDentBusiness {
	using DataConnectionBase;

	///<summary>Runs SQL on the practice database. Values given after the command are bound as @p0, @p1, ...</summary>
	public static class DataCore {
		public static string ConnectionString;

		private static string Env(string name) => Environment.GetEnvironmentVariable("UPTEST_DB_" + name);

		private static T Run<T>(string command, object[] values, Func<MySqlCommand, T> run) {
			string conStr = ConnectionString ?? new MySqlConnectionStringBuilder {
				Server = Env("HOST"), Port = uint.Parse(Env("PORT") ?? "3306"), Database = Env("NAME"),
				UserID = Env("USER"), Password = Env("PASSWORD"), TreatTinyAsBoolean = false, SslMode = MySqlSslMode.None
			}.ConnectionString;
			using (MySqlConnection con = new MySqlConnection(conStr)) {
				con.Open();
				new MySqlCommand("SET SESSION sql_mode='NO_ENGINE_SUBSTITUTION'", con).ExecuteNonQuery();//not strict: omitted columns get their type's default
				MySqlCommand cmd = new MySqlCommand(command, con);
				for (int i = 0; i < values.Length; i++) {
					cmd.Parameters.AddWithValue("@p" + i, values[i]);
				}
				return run(cmd);
			}
		}

		public static DataTable GetTable(string command, params object[] values) {
			return Run(command, values, cmd => { DataTable table = new DataTable(); new MySqlDataAdapter(cmd).Fill(table); return table; });
		}

		///<summary>The first column of the first row as text; "" when there is no row or the value is null.</summary>
		public static string GetScalar(string command, params object[] values) {
			return Run(command, values, cmd => cmd.ExecuteScalar()?.ToString() ?? "");
		}

		///<summary>Returns the new row's key after an INSERT.</summary>
		public static long NonQ(string command, params object[] values) {
			return Run(command, values, cmd => { cmd.ExecuteNonQuery(); return cmd.LastInsertedId; });
		}
	}

	///<summary>The data layer's assembly marker.</summary>
	public class Db { }

	public enum RemotingRole { ClientDirect, ClientWeb }

	public static class RemotingClient {
		public static RemotingRole RemotingRole = RemotingRole.ClientDirect;
	}

	///<summary>Calls forwarded to a middle tier. This stand-in has none: it always runs ClientDirect.</summary>
	public static class Meth {
		private static Exception NoMiddleTier(MethodBase m) => new NotSupportedException("No middle tier for " + m.Name);
		public static DataTable GetTable(MethodBase m, params object[] p) { throw NoMiddleTier(m); }
		public static void GetVoid(MethodBase m, params object[] p) { throw NoMiddleTier(m); }
		public static string GetString(MethodBase m, params object[] p) { throw NoMiddleTier(m); }
		public static bool GetBool(MethodBase m, params object[] p) { throw NoMiddleTier(m); }
	}

	public abstract class PluginBase {
		public abstract Form Host { get; set; }
		public abstract bool HookMethod(object sender, string hookName, params object[] parameters);
		public abstract bool HookAddCode(object sender, string hookName, params object[] parameters);
		public abstract void LaunchToolbarButton(long patNum);
		public abstract void HookException(Exception e);
	}

	public class Patient {
		public long PatNum;
		public string LName = "", FName = "", ChartNumber = "", HmPhone = "", WirelessPhone = "";
	}

	public static class Patients {
		///<summary>Null when no patient has this number.</summary>
		public static Patient GetPat(long patNum) {
			DataTable t = DataCore.GetTable("SELECT * FROM patient WHERE PatNum=@p0", patNum);
			if (t.Rows.Count == 0) return null;
			DataRow r = t.Rows[0];
			return new Patient { PatNum = patNum, LName = r["LName"].ToString(), FName = r["FName"].ToString(),
				ChartNumber = r["ChartNumber"].ToString(), HmPhone = r["HmPhone"].ToString(), WirelessPhone = r["WirelessPhone"].ToString() };
		}
	}

	public enum ProcStat { TP = 1, C, EC, EO, R, Cn }

	public class Procedure {
		public long ProcNum, PatNum, ProvNum, CodeNum;
		public string ToothNum = "", Note = "";
		public ProcStat ProcStatus = ProcStat.TP;
		public Procedure Copy() => (Procedure)MemberwiseClone();
	}

	///<summary>Not static: the appointment's set-complete hook passes an instance as its sender.</summary>
	public class Procedures {
		private static Procedure FromRow(DataRow r) {
			return new Procedure { ProcNum = SIn.Long(r["ProcNum"].ToString()), PatNum = SIn.Long(r["PatNum"].ToString()),
				ProvNum = SIn.Long(r["ProvNum"].ToString()), CodeNum = SIn.Long(r["CodeNum"].ToString()), ToothNum = r["ToothNum"].ToString(),
				Note = r["Note"].ToString(), ProcStatus = (ProcStat)SIn.Long(r["ProcStatus"].ToString()) };
		}

		public static List<Procedure> Refresh(long patNum) {
			List<Procedure> list = new List<Procedure>();
			foreach (DataRow r in DataCore.GetTable("SELECT * FROM procedurelog WHERE PatNum=@p0 ORDER BY ProcNum", patNum).Rows) {
				list.Add(FromRow(r));
			}
			return list;
		}

		public static Procedure GetOneProc(long procNum, bool includeNote) {
			DataTable t = DataCore.GetTable("SELECT * FROM procedurelog WHERE ProcNum=@p0", procNum);
			return t.Rows.Count == 0 ? new Procedure() : FromRow(t.Rows[0]);
		}

		public static void Update(Procedure proc, Procedure oldProc, bool a = false, bool b = false, bool c = false) {
			DataCore.NonQ("UPDATE procedurelog SET ProcStatus=@p0,Note=@p1,ToothNum=@p2,ProvNum=@p3,CodeNum=@p4 WHERE ProcNum=@p5",
				(int)proc.ProcStatus, proc.Note ?? "", proc.ToothNum ?? "", proc.ProvNum, proc.CodeNum, proc.ProcNum);
		}
	}

	public enum ToothPaintingType { None, Extraction }

	public class ProcedureCode {
		public long CodeNum;
		public string ProcCode = "", DefaultNote = "";
		public ToothPaintingType PaintType;
	}

	public static class ProcedureCodes {
		public static ProcedureCode GetProcCode(long codeNum) {
			DataTable t = DataCore.GetTable("SELECT * FROM procedurecode WHERE CodeNum=@p0", codeNum);
			if (t.Rows.Count == 0) return new ProcedureCode();
			return new ProcedureCode { CodeNum = codeNum, ProcCode = t.Rows[0]["ProcCode"].ToString(),
				DefaultNote = t.Rows[0]["DefaultNote"].ToString(), PaintType = (ToothPaintingType)SIn.Long(t.Rows[0]["PaintType"].ToString()) };
		}
	}

	public static class ProcCodeNotes {
		///<summary>The code's default note (this stand-in keeps one note per code).</summary>
		public static string GetNote(long provNum, long codeNum, ProcStat procStatus, bool isGroupNote) {
			return ProcedureCodes.GetProcCode(codeNum).DefaultNote;
		}
	}

	public enum ToothInitialType { Missing, Hidden }

	public static class ToothInitials {
		public static void SetValue(long patNum, string toothNum, ToothInitialType initialType) {
			DataCore.NonQ("INSERT INTO toothinitial (PatNum,ToothNum,InitialType) VALUES (@p0,@p1,@p2)", patNum, toothNum, (int)initialType);
		}
	}

	public static class Computers {
		public static DataTable Cache;
		public static void RefreshCache() { Cache = DataCore.GetTable("SELECT * FROM computerpref"); }
	}

	public class SheetField {
		public string FieldName = "", FieldValue = "";
	}

	///<summary>Prints a sheet's fields; the host's code calls its hook once per field.</summary>
	public class SheetPrinting {
		public List<SheetField> Fields = new List<SheetField>();
	}

	public class Userod {
		public long UserNum, EmployeeNum;
		public string UserName = "", Permissions = "";
	}

	public enum Permissions { RxCreate }

	public static class Security {
		public static Userod CurUser;

		///<summary>True when the current user's Permissions list names the permission; else says so.</summary>
		public static bool IsAuthorized(Permissions perm) {
			if (CurUser != null && Array.IndexOf(CurUser.Permissions.Split(','), perm.ToString()) >= 0) return true;
			MessageBox.Show("Not authorized for\r\n" + perm);
			return false;
		}
	}

	public static class SecurityLogs {
		public static void MakeLogEntry(Permissions perm, long patNum, string logText) {
			DataCore.NonQ("INSERT INTO securitylog (PermType,UserNum,PatNum,LogText,LogDateTime) VALUES (@p0,@p1,@p2,@p3,NOW())",
				perm.ToString(), Security.CurUser?.UserNum ?? 0, patNum, logText);
		}
	}

	public static class Lan {
		///<summary>No translations here: the text comes back as it is.</summary>
		public static string g(object sender, string text) => text;
	}
}

// Namespaces the plug-in's files name in using lines without calling anything in them.
namespace INIFile { internal class Unused { } }
namespace OpenDental.Bridges { internal class Unused { } }
namespace OpenDental.Thinfinity { internal class Unused { } }
namespace ActivityMonitor { public class ActivityMonitor { } }
