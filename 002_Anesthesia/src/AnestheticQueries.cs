/*
 * Read-only lookups for the anesthesia plugin. Each method builds a SELECT over an anesthesia
 * table, passing its numeric or string argument through SOut before concatenating it into the
 * query. Results come back as a DataTable, except for the two location lookups, which return a
 * single value. Most methods first check for a web client and, if so, hand the call and its
 * argument to Meth.GetTable instead of querying; GetLocationNum and GetLocationName have no such
 * branch. GetLocationNum turns a chosen location name into the LocationNum that bindAnesthMedName
 * expects.
 */
using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using OpenDentBusiness;
using System.Reflection;
using DataConnectionBase;

namespace Anesthesia {
	public class AnestheticQueries {
		/// <summary>
		/// Lists the names of medications counted at one location whose IsInhalAgent and Hidden
		/// flags are both 0, sorted by name; for example, locationNum 3 returns only rows whose
		/// LocationNum is 3.
		/// </summary>
		public static DataTable bindAnesthMedName(long locationNum) {
			// On a web client, the current method and its argument are passed to Meth.GetTable and
			// its result is returned, so the local query below does not run.
			if(RemotingClient.RemotingRole==RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod(),locationNum);
			}
			string command="SELECT AnesthMedName FROM anesthmedsinventorycount " +
				"WHERE IsInhalAgent = 0 AND Hidden = 0 " +
				"AND LocationNum = "+SOut.Long(locationNum) + " "+
				"ORDER BY AnesthMedName";
			DataTable table = DataCore.GetTable(command);
			return table;
		}

		/// <summary>
		/// Reads the inventory table rather than the per-location count table, so inhalation agents
		/// are listed with no location or Hidden filter.
		/// </summary>
		public static DataTable bindInhalAgentName() {
			if(RemotingClient.RemotingRole==RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod());
			}
			string command = "SELECT AnesthMedName FROM anesthmedsinventory "+
													  "WHERE IsInhalAgent = 1 " +
													  "ORDER BY AnesthMedName";
			DataTable table = DataCore.GetTable(command);
			return table;
		}

		public static DataTable bindSuppliers() {
			if(RemotingClient.RemotingRole==RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod());
			}
			string command = "SELECT SupplierName FROM anesthmedsupplier ORDER BY SupplierName";
			DataTable table = DataCore.GetTable(command);
			return table;
		}

		public static DataTable bindLocations() {
			if(RemotingClient.RemotingRole==RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod());
			}
			string command = "SELECT LocationName FROM anesthlocation ORDER BY LocationName";
			DataTable table = DataCore.GetTable(command);
			return table;
		}

		public static DataTable bindVSMs() {
			if(RemotingClient.RemotingRole==RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod());
			}
			string command = "SELECT VSMName FROM anesthvsmdata ORDER BY VSMName";
			DataTable table = DataCore.GetTable(command);
			return table;
		}

		/// <summary>
		/// Returns the name columns of a single provider, not a list of providers.
		/// </summary>
		public static DataTable bindProviders() {
			if(RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod());
			}
			string command = "SELECT ProviderNum FROM anesthprovider ORDER BY LocationNum";
			// GetScalar keeps only the first column of the first row, so the provider used is the
			// anesthprovider row with the lowest LocationNum; the second query then fetches that
			// provider's LName and FName.
			long provNum = Convert.ToInt64(DataCore.GetScalar(command));//grab provNum from anesthprovider, bind name
			command = "SELECT LName,FName FROM provider " +
					  "WHERE ProvNum = " + SOut.Long(provNum);
			DataTable dataTableProviders = DataCore.GetTable(command);
			return dataTableProviders;
		}

		public static long GetLocationNum(string locationName) {
			string command = "SELECT LocationNum FROM anesthlocation " +
				"WHERE LocationName='" + SOut.String(locationName) + "'";
			return Convert.ToInt64(DataCore.GetScalar(command));
		}

		/// <summary>
		/// The number is written inside quotes in the WHERE clause, and ToString on the scalar
		/// gives the name of the first matching location.
		/// </summary>
		public static string GetLocationName(long locationNum) {
			string command = "SELECT LocationName FROM anesthlocation " +
				"WHERE LocationNum = '" + SOut.Long(locationNum) + "'";
			string text = DataCore.GetScalar(command).ToString();
			return text;
		}

		public static DataTable GetAnestheticData(long anestheticRecordNum){
			if(RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod(),anestheticRecordNum);
			}
			// Returns every column of every anestheticdata row that belongs to the given record.
			string command = "SELECT *  FROM anestheticdata WHERE AnestheticRecordNum = " + SOut.Long(anestheticRecordNum);
			DataTable dataTableAnesthData = DataCore.GetTable(command);
			return dataTableAnesthData;
		}

		public static DataTable GetAnesthVSData(long anestheticRecordCur){
			if(RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod(),anestheticRecordCur);
			}
			string command = "SELECT *  FROM anesthvsdata WHERE AnestheticRecordNum = " + SOut.Long(anestheticRecordCur);
			DataTable dataTableAnesthVS = DataCore.GetTable(command);
			return dataTableAnesthVS;
		}

    public static DataTable GetPrefs() {
			if(RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod());
			}
			// Preferences live in a single row, so only PrefNum 1 is read.
			string command = "SELECT *  FROM anesthpreference WHERE PrefNum = 1";
			DataTable dataTablePrefs = DataCore.GetTable(command);
			return dataTablePrefs;
		}
	}
}
