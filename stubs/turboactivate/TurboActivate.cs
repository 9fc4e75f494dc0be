// STAND-IN for wyDay TurboActivate, the licence server and its activation program (turboActivate.exe)
// that the Anesthesia plug-in checks. It ALWAYS REFUSES: nothing is activated, genuine or on trial,
// and no feature value or key can be read. Only the members the plug-in calls.
using System;
using System.Windows.Forms;

namespace wyDay.TurboActivate {
	public enum IsGenuineResult { Genuine, GenuineFeaturesChanged, NotGenuine, NotGenuineInVM, InternetError }

	[Flags]
	public enum TA_Flags : uint { TA_SYSTEM = 1, TA_USER = 2, TA_VERIFIED_TRIAL = 0x10 }

	public class TurboActivateException : Exception {
		public TurboActivateException(string message) : base(message) { }
	}

	public class TurboActivate {
		public TurboActivate(string versionGuid, string pdetsFilename) { }

		private static TurboActivateException Refused(string what) => new TurboActivateException(what + ": the product is not activated.");

		public bool IsActivated() => false;
		public IsGenuineResult IsGenuine(uint daysBetweenChecks, uint graceDaysOnInetErr, bool skipOffline, bool offlineShowInetErr) => IsGenuineResult.NotGenuine;
		public string GetFeatureValue(string featureName) { throw Refused("GetFeatureValue(" + featureName + ")"); }
		public string GetPKey() { throw Refused("GetPKey"); }
		public void Activate() { throw Refused("Activate"); }
		public void Deactivate(bool eraseProductKey) { throw Refused("Deactivate"); }
		public void UseTrial(TA_Flags flags) { throw Refused("UseTrial"); }
		public uint TrialDaysRemaining(TA_Flags flags) => 0;

		///<summary>turboActivate.exe, the activation window: it refuses too.</summary>
		[STAThread]
		public static void Main() {
			MessageBox.Show("Activation refused: no licence server is available.", "TurboActivate");
		}
	}
}
