// STAND-IN for wyDay AutomaticUpdater, the update control the Anesthesia plug-in puts on the main
// window. A plain control that NEVER UPDATES: a check only records its date and says that no update
// is available. Only the members the plug-in calls.
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace wyDay.Controls {
	public enum UpdateStepOn { Nothing, Checking, DownloadingUpdate, ExtractingUpdate, UpdateReadyToInstall }

	public class SuccessArgs : EventArgs { }

	public delegate void SuccessHandler(object sender, SuccessArgs e);

	public class AutomaticUpdaterBackend { }

	public class AutomaticUpdater : Control, ISupportInitialize {
		public Form ContainerForm;
		public int DaysBetweenChecks;
		public string GUID, wyUpdateCommandline;
		public string Changes = "";
		public DateTime LastCheckDate;
		public UpdateStepOn UpdateStepOn = UpdateStepOn.Nothing;
		public event SuccessHandler UpdateSuccessful;

		public void BeginInit() { }
		public void EndInit() { }

		///<summary>Checks: there is never an update. Returns false (no check left running).</summary>
		public bool ForceCheckForUpdate() {
			LastCheckDate = DateTime.Now;
			Text = "No update available (checked " + LastCheckDate + ")";
			return false;
		}

		public void InstallNow() { }
	}
}
