/*
 * Builds SQL queries against the anesthesia tables and the provider table and returns the results,
 * mostly as DataTables for binding lists. Most methods first check whether the client runs in web
 * mode. If it does, they hand the call and its arguments to Meth.GetTable instead of reaching the
 * database; GetLocationNum and GetLocationName skip that check and always query directly. Numbers
 * and strings are placed into the SQL text through SOut.
 */
using System;
using System.Data;
using System.Reflection;
using OpenDentBusiness;
using DataConnectionBase;

namespace Anesthesia {
    public class AnestheticQueries {
        public static DataTable bindAnesthMedName(long locationNum) {
            if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
                // In web-client mode the current method and its argument go through Meth, so the
                // SQL below runs only when this branch is not taken.
                return Meth.GetTable(MethodBase.GetCurrentMethod(),locationNum);
            }
            // Lists only visible, non-inhaled medications for one location, read from the
            // per-location count table. For example, locationNum 3 yields the names in rows with
            // LocationNum = 3, Hidden = 0 and IsInhalAgent = 0, sorted by name.
            string command = "SELECT AnesthMedName FROM anesthmedsinventorycount WHERE IsInhalAgent = 0 " +
                "AND Hidden = 0 AND LocationNum = " + SOut.Long(locationNum) + " " +
                "ORDER BY AnesthMedName";
            return DataCore.GetTable(command);
        }
        public static DataTable bindInhalAgentName() {
            if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
                return Meth.GetTable(MethodBase.GetCurrentMethod());
            }
            // Inhaled agents come from the inventory table, not the per-location count table, and
            // are filtered by neither location nor Hidden.
            string command = "SELECT AnesthMedName FROM anesthmedsinventory WHERE IsInhalAgent = 1 " +
                "ORDER BY AnesthMedName";
            return DataCore.GetTable(command);
        }

        public static DataTable bindSuppliers() {
            if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
                return Meth.GetTable(MethodBase.GetCurrentMethod());
            }
            string command = "SELECT SupplierName FROM anesthmedsupplier ORDER BY SupplierName";
            return DataCore.GetTable(command);
        }

        public static DataTable bindLocations() {
            if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
                return Meth.GetTable(MethodBase.GetCurrentMethod());
            }
            string command = "SELECT LocationName FROM anesthlocation ORDER BY LocationName";
            return DataCore.GetTable(command);
        }

        public static DataTable bindProviders() {
            if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
                return Meth.GetTable(MethodBase.GetCurrentMethod());
            }

            string command = "SELECT ProviderNum "+
				"FROM anesthprovider "+
				"ORDER BY LocationNum";

            // Only one provider is used: the scalar query yields a ProviderNum from the
            // LocationNum-ordered list, and that provider's last and first names form the result.
            long provnum = Convert.ToInt64(DataCore.GetScalar(command));

            command = "SELECT LName,FName " +
                "FROM provider " +
				"WHERE ProvNum = " + SOut.Long(provnum);
			return DataCore.GetTable(command);

        }
        public static long GetLocationNum(string locationName) {
            // The name is placed into the SQL through SOut.String and compared to LocationName,
            // and the scalar result is converted to a long.
            string command = "SELECT LocationNum FROM anesthlocation WHERE " +
                "LocationName='" + SOut.String(locationName) + "'";
            return Convert.ToInt64(DataCore.GetScalar(command));
        }
		public static string GetLocationName(long locationNum) {
			string command = "SELECT LocationName FROM anesthlocation WHERE " +
				"LocationNum= " + SOut.Long(locationNum);
			// The scalar result is returned as text via ToString.
			string locationName = DataCore.GetScalar(command).ToString();
			return locationName;
		}
		public static DataTable GetAnestheticData(long anestheticRecordNum) {
			if(RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod(),anestheticRecordNum);
			}
			// Returns every column of the data rows tied to one anesthetic record; GetAnesthVSData
			// does the same for the vital-sign table.
			string command = "SELECT *  " +
				"FROM anestheticdata WHERE AnestheticRecordNum = " + SOut.Long(anestheticRecordNum);
			return DataCore.GetTable(command);
		}
		public static DataTable GetAnesthVSData(long anestheticRecordCur) {
			if (RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod(),anestheticRecordCur);
			}
			string command = "SELECT *  " +
				"FROM anesthvsdata WHERE AnestheticRecordNum = " + SOut.Long(anestheticRecordCur);
			return DataCore.GetTable(command);
		}
		public static DataTable GetPrefs() {
			if(RemotingClient.RemotingRole == RemotingRole.ClientWeb) {
				return Meth.GetTable(MethodBase.GetCurrentMethod());
			}
			string command = "SELECT *  " +
				"FROM anesthpreference WHERE PrefNum = 1";
			DataTable table = DataCore.GetTable(command);
			return table;
		}
	}

}
